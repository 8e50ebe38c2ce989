using System;
using System.Collections.Generic;
using System.Drawing;
using System.Diagnostics.Contracts;
using System.Reflection;

namespace LORDATIX
{
	/// <summary>
	/// Helpers for naming colours and judging contrast. The cache below is a plain Dictionary with
	/// no locking, so concurrent calls to GetKnownColor are not synchronised.
	/// </summary>
	public static class ColorUtils
	{
		/// <summary>
		/// Gets the known color.
		/// </summary>
		/// <param name="aiRGB">The color in RGB order.</param>
		/// <returns>Color</returns>
		public static Color GetKnownColor(int aiRGB)
		{
			// Attempt to see if we have already encountered this color.
			if (!ColorCache.TryGetValue(aiRGB, out Color color))
			{
				/*
				 * The author of this function intended to use Color.FromArgb(aiRGB) to convert the passed-in 
				 * color to a Color instance. However, it apparently is not possible to perform the conversion
				 * in a single call and return a Color that contains a valid KnownColor name. And, since the 
				 * situation demands that a Color containing a valid KnownColor name be returned, brute-force 
				 * techniques must be employed using reflection.
				 */

				foreach (PropertyInfo property in typeof(Color).GetProperties(BindingFlags.Public | BindingFlags.Static))
				{
					// Color.FromName returns a Color that carries the known name, which
					// Color.FromArgb cannot give; the cached value therefore keeps its name.
					Color knownColor = Color.FromName(property.Name);
					int knownColorArgb = knownColor.ToArgb();

					// ToArgb includes alpha, so aiRGB must hold 0xFF in the top byte to match an
					// opaque known colour; 0x00FF0000 matches nothing, while
					// unchecked((int)0xFFFF0000) matches Red.
					if (knownColorArgb == aiRGB)
					{
						color = knownColor;
						// Only matched colours are cached, so an unmatched value repeats the
						// reflection scan on every call.
						ColorCache.Add(aiRGB, color);
						break;
					}
				}

				// No property matched, so the result is an unnamed colour built from the raw
				// value.
				if (color.IsEmpty)
					color = Color.FromArgb(aiRGB);
			}

			return color;
		}

		/// <summary>
		/// Finds the color that likely will have the highest contrast with the specified color.
		/// </summary>
		/// <param name="aiColor">Color</param>
		/// <returns>Color</returns>
		public static Color FindBestContrastColor(Color aiColor)
		{
			// Stays null only until the first candidate, black (0,0,0), is stored.
			ColorInfo closestColor = null;

			int aiRed = aiColor.R;
			int aiGreen = aiColor.G;
			int aiBlue = aiColor.B;
			double brightness = GetColorBrightness(aiColor);

			// Iterate through all possible RGB combinations. This will currently result in 16,777,216 iterations.
			for (int redIndex = 0; redIndex <= 255; redIndex++)
			{
				for (int greenIndex = 0; greenIndex <= 255; greenIndex++)
				{
					for (int blueIndex = 0; blueIndex <= 255; blueIndex++)
					{
						// Manhattan distance in RGB, from 0 up to 765 (255 * 3).
						int colorDifference = Math.Abs(redIndex - aiRed) + Math.Abs(greenIndex - aiGreen) + Math.Abs(blueIndex - aiBlue);
						double brightnessDifference = Math.Abs(GetColorBrightness(redIndex, greenIndex, blueIndex) - brightness);

						// The first candidate is always black, and it becomes the baseline that
						// every later colour must beat.
						if (closestColor == null)
						{
							closestColor = new ColorInfo(Color.FromArgb(redIndex, greenIndex, blueIndex), brightnessDifference, colorDifference);
						}
						else
						{
							/*
							 * Check to see if the color is a better candidate. Because we are trying to find a color with the highest
							 * contrast it will be a better candidate if it 1) has a greater difference in brightness from the base
							 * color, and 2) it has a greater overall difference in color from the base color.
							 */
							if (brightnessDifference > closestColor.BrightnessDifference && colorDifference > closestColor.ColorDifference)
							{
								// A candidate replaces the current one only when both differences
								// are strictly greater, so ties keep the earlier colour. Blue
								// varies fastest in the loops, so earlier means lower red, then
								// green, then blue.
								closestColor = new ColorInfo(Color.FromArgb(redIndex, greenIndex, blueIndex), brightnessDifference, colorDifference);
							}
						}
					}
				}
			}

			// Just in case the function doesn't find the oppositye color.
			if (closestColor == null)
				return Color.Black;

			// The alpha of aiColor is ignored; the result is always opaque.
			return closestColor.Color;
		}

		/// <summary>
		/// Determines whether the specified color combination has good contrast based on tried and true logarithms that are widely used
		/// in the programming world.
		/// </summary>
		/// <param name="aoColor1">The color1.</param>
		/// <param name="aoColor2">The color2.</param>
		/// <returns>
		///   <c>true</c> if the specified color1 is good contrast; otherwise, <c>false</c>.
		/// </returns>
		public static bool IsGoodContrast(Color aoColor1, Color aoColor2)
		{
			// Default return.
			bool isGoodContrast = false;

			// Calculate the difference between the two colors
			int colorDifference = Math.Abs(Convert.ToInt32(aoColor1.R) - Convert.ToInt32(aoColor2.R)) +
								  Math.Abs(Convert.ToInt32(aoColor1.G) - Convert.ToInt32(aoColor2.G)) +
								  Math.Abs(Convert.ToInt32(aoColor1.B) - Convert.ToInt32(aoColor2.B));

			// Both thresholds must be passed. The RGB sum difference has to exceed 500 out of 765;
			// for black against white it is 765.
			if (colorDifference > 500)
			{
				// Calculate the difference in brightness between the two colors.
				double brightnessDifference = Math.Abs(GetColorBrightness(aoColor1) - GetColorBrightness(aoColor2));

				// Brightness ranges from 0 to 255, so black against white gives 255, which passes.
				if (brightnessDifference > 125)
				{
					isGoodContrast = true;
				}
			}

			return isGoodContrast;
		}

		/// <summary>
		/// Gets the color brightness.
		/// </summary>
		/// <param name="aiColor">Color</param>
		/// <returns>Brightness value.</returns>
		private static double GetColorBrightness(Color aiColor)
		{
			// Calculate the brightness using Percieved Brightness calculation. All values must be out of 255.
			return 0.001 * ((aiColor.R * 299) + (aiColor.G * 587) + (aiColor.B * 114));
		}

		/// <summary>
		/// Gets the color brightness.
		/// </summary>
		/// <param name="aiRed">Red between 0 and 255.</param>
		/// <param name="aiGreen">Green between 0 and 255.</param>
		/// <param name="aiBlue">Blue between 0 and 255.</param>
		/// <returns>Brightness value.</returns>
		private static double GetColorBrightness(int aiRed, int aiGreen, int aiBlue)
		{
			// Calculate the brightness using Percieved Brightness calculation. All values must be out of 255.
			return 0.001 * ((aiRed * 299) + (aiGreen * 587) + (aiBlue * 114));
		}

		/// <summary>
		/// A private collection of 24-bit colors of the form RGB to their associated Color.
		/// </summary>
		private static readonly Dictionary<int, Color> ColorCache = new Dictionary<int, Color>();

		/// <summary>
		/// This class holds some working color information.
		/// </summary>
		private sealed class ColorInfo
		{
			#region Data Members

			/// <summary>
			/// The color.
			/// </summary>
			internal Color Color { get; }

			/// <summary>
			/// The brightness difference.
			/// </summary>
			internal double BrightnessDifference { get; }

			/// <summary>
			/// The color difference.
			/// </summary>
			internal int ColorDifference { get; }

			#endregion

			#region Constructor

			/// <summary>
			/// Initializes a new instance of the <see cref="ColorInfo" /> class.
			/// </summary>
			/// <param name="aiColor">The color.</param>
			/// <param name="afBrightnessDifference">The brightness difference.</param>
			/// <param name="aiColorDifference">The color difference.</param>
			internal ColorInfo(Color aiColor, double afBrightnessDifference, int aiColorDifference)
			{
				// Immutable snapshot of one candidate together with its two scores.
				this.Color = aiColor;
				this.BrightnessDifference = afBrightnessDifference;
				this.ColorDifference = aiColorDifference;
			}

			#endregion
		}
	}
}
