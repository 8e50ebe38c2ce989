using System;
using System.Drawing;
using System.Globalization;
using C1.Win.C1Chart;

namespace LORDATIX.UI.Win
{
	/// <summary>
	/// The program's 2D chart: a C1Chart with the program's standard look, inch sizing for reports and
	/// helpers that round axis ranges and choose the annotation decimals.
	/// </summary>
	public class ChartEx : C1Chart
	{
		#region Set up

		/// <summary>Starts a new chart: default area, axes and groups, with major grid lines, a white area and the legend.</summary>
		public void Initialize()
		{
			this.Reset();
			this.ChartArea.Style.BackColor = Color.White;
			this.ChartArea.AxisX.GridMajor.Visible = true;
			this.ChartArea.AxisY.GridMajor.Visible = true;
			this.Legend.Visible = true;
		}

		/// <summary>As Initialize(), first dropping the data when abClearData; a template given is kept as the chart's template.</summary>
		public void Initialize(bool abClearData, object aoTemplate)
		{
			if (abClearData) this.ClearData();
			this.Initialize();
			if (aoTemplate != null) this.ChartTemplate = aoTemplate;
		}

		/// <summary>Drops the data source, every series and every label.</summary>
		public void ClearData()
		{
			this.DataSource = null;
			this.ChartGroups.Group0.ChartData.SeriesList.Clear();
			this.ChartGroups.Group1.ChartData.SeriesList.Clear();
			this.ChartLabels.LabelsCollection.Clear();
			this.Invalidate();
		}

		public void SuspendPainting() => this.BeginUpdate();

		public void ResumePainting() => this.EndUpdate();

		/// <summary>Lays the chart out anew from its current settings (the next paint places every element).</summary>
		public void ArrangeElements() => this.Invalidate();

		/// <summary>Sets the size in inches at the screen's resolution.</summary>
		public void SetSize(double adWidthInches, double adHeightInches)
		{
			using (Graphics g = this.CreateGraphics())
				this.Size = new Size(Convert.ToInt32(adWidthInches * g.DpiX), Convert.ToInt32(adHeightInches * g.DpiY));
		}

		#endregion

		#region Axes

		/// <summary>
		/// Sets the axis to whole major units around the data: with unit 10, 23 to 87 becomes 20 to 90.
		/// </summary>
		public static void SetAxisRange(Axis aoAxis, double adMin, double adMax)
		{
			if (aoAxis == null) throw new ArgumentNullException(nameof(aoAxis));
			double ldUnit = aoAxis.UnitMajor;
			if (!(ldUnit > 0) || double.IsInfinity(ldUnit))
			{
				aoAxis.Min = adMin;
				aoAxis.Max = adMax;
				return;
			}
			double ldMin = ldUnit * Math.Floor(adMin / ldUnit);
			double ldMax = ldUnit * Math.Ceiling(adMax / ldUnit);
			if (ldMax <= ldMin) ldMax = ldMin + ldUnit;
			aoAxis.Min = ldMin;
			aoAxis.Max = ldMax;
		}

		/// <summary>Gives the axis annotation as many decimals as its major unit needs (unit 0.05: two).</summary>
		public static void FormatAxisAnnotation(Axis aoAxis)
		{
			if (aoAxis == null) throw new ArgumentNullException(nameof(aoAxis));
			SetDecimals(aoAxis, aoAxis.UnitMajor);
		}

		/// <summary>Gives the axis annotation as many decimals as a tenth of the data range needs (range 0.5: two).</summary>
		public static void FormatAxisAnnotation(Axis aoAxis, double adRange)
		{
			if (aoAxis == null) throw new ArgumentNullException(nameof(aoAxis));
			SetDecimals(aoAxis, adRange / 10.0);
		}

		public void FormatAxisAnnotation(AxisIdEnum aeAxis) => FormatAxisAnnotation(this.ChartArea.Axes[(int)aeAxis]);

		private static void SetDecimals(Axis aoAxis, double adStep)
		{
			adStep = Math.Abs(adStep);
			int liDecimals;
			if (double.IsNaN(adStep) || adStep >= 1) liDecimals = 0;
			else if (adStep >= 0.1) liDecimals = 1;
			else if (adStep >= 0.01) liDecimals = 2;
			else if (adStep >= 0.001) liDecimals = 3;
			else if (adStep >= 0.0001) liDecimals = 4;
			else liDecimals = 5;
			aoAxis.AnnoFormatString = "F" + liDecimals.ToString(CultureInfo.InvariantCulture);
		}

		#endregion
	}
}
