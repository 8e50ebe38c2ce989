using System;

namespace LORDATIX
{
	/// <summary>A point with double coordinates; NaN coordinates mark "no point".</summary>
	[Serializable]
	public struct PointD
	{
		public PointD(double afX, double afY)
		{
			this.X = afX;
			this.Y = afY;
		}

		public double X { get; set; }

		public double Y { get; set; }

		/// <summary>True when both coordinates are finite numbers.</summary>
		public bool IsValid => !double.IsNaN(this.X) && !double.IsNaN(this.Y) && !double.IsInfinity(this.X) && !double.IsInfinity(this.Y);

		public static PointD Invalid => new PointD(double.NaN, double.NaN);

		public override string ToString() => $"{{X={this.X}, Y={this.Y}}}";
	}

	/// <summary>A size with double width and height.</summary>
	[Serializable]
	public struct SizeD
	{
		public SizeD(double afWidth, double afHeight)
		{
			this.Width = afWidth;
			this.Height = afHeight;
		}

		public double Width { get; set; }

		public double Height { get; set; }

		public bool IsEmpty => this.Width == 0.0 && this.Height == 0.0;
	}

	/// <summary>An axis-aligned rectangle given by its edges (Y grows upwards: Bottom &lt; Top).</summary>
	[Serializable]
	public struct RectangleD
	{
		public double Left { get; set; }

		public double Right { get; set; }

		public double Top { get; set; }

		public double Bottom { get; set; }
	}

	/// <summary>Whether a piece of work is ready.</summary>
	public class Status
	{
		public bool Ready { get; set; }
	}
}

namespace LORDATIX.Geometry.Drawing
{
	// Named by an import in Norrilia.Common.C LegendItem.cs; the namespace holds nothing the code uses.
	internal static class NamespacePlaceholder { }
}
