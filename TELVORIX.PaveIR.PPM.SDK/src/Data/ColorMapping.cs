using System;
using System.Drawing;

namespace TELVORIX.PaveIR.PPM.SDK.Data
{
    public class ColorMapping
    {
        private Color[] colorMap;

        // store colormap with colors as ARGB
        private int[] colorMapARGB;
        // store colormap with grayscaled colors as ARGB
        private int[] colorMapARGBGrayScale;

        private double minTemperature;
        private double maxTemperature;
        private Color colorBelowMin;
        private int colorValueBelowMin;

        public double MaxTemperature
        {
            get { return maxTemperature; }
        }

        public double MinTemperature
        {
            get { return minTemperature; }
        }

        // values cache for colors, improves performance
        int COLOR_BLACK = Color.Black.ToArgb();
        int COLOR_GRAY = Color.FromArgb(120, 120, 120).ToArgb();
        int COLOR_WHITE = Color.White.ToArgb();

        /// <summary>
        /// Builds a lookup table with one entry per tenth of a degree between the floored minimum
        /// and ceiled maximum temperature.
        /// </summary>
        public ColorMapping(ColorScheme colorScheme, double minTemperature, double maxTemperature)
        {
            this.minTemperature = minTemperature;
            this.maxTemperature = maxTemperature;
            this.colorBelowMin = colorScheme.ColorBelowMin;
            this.colorValueBelowMin = colorBelowMin.ToArgb();
            // With min above max no table is built, and any temperature lands in the below-min or
            // above-max branch.
            if (minTemperature > maxTemperature)
                return;
            // span temperature-interval
            int nodeCount = (int)(10 * (Math.Ceiling(maxTemperature) - Math.Floor(minTemperature)));

            colorMap = new Color[nodeCount + 1];
            colorMapARGB = new int[nodeCount + 1];
            colorMapARGBGrayScale = new int[nodeCount + 1];

            if (nodeCount == 0)
                return;

            // build color table for table
            for (short i = 0; i < nodeCount + 1; i++)
            {
                // Position of this entry on a 0 to 1000 scale, matching node positions in percent
                // multiplied by 10.
                short percent = (short)((i * 1000) / nodeCount);

                // over all nodes, chose the interval we are now in and interpolate between these values
                for (int node = 0; node < colorScheme.ColorNodes.Length - 1; node++)
                {
                    Color first = colorScheme.ColorNodes[node].Item2;
                    Color second = colorScheme.ColorNodes[node + 1].Item2;
                    int nodeLocation1 = colorScheme.ColorNodes[node].Item1 * 10;
                    int nodeLocation2 = colorScheme.ColorNodes[node + 1].Item1 * 10;


                    // find out in which area we currently are, and interpolate the colors depending on that location    
                    if (percent >= nodeLocation1 && percent <= nodeLocation2)
                    {
                        int nodeDistance = nodeLocation2 - nodeLocation1;
                        if (nodeDistance != 0)
                        {
                            int nodeLocation = percent - nodeLocation1;
                            // Integer division, so the blend moves in whole percent steps between
                            // two nodes.
                            int locationPercent = (nodeLocation * 100) / (nodeDistance);

                            Color c = interpolateColor(first, second, locationPercent);
                            colorMap[i] = c;
                            colorMapARGB[i] = c.ToArgb();
                            // convert to grayscale and cache the value
                            int grayScaled = (int)(c.R * 0.3 + c.G * 0.59 + c.B * 0.11);
                            colorMapARGBGrayScale[i] = Color.FromArgb(grayScaled, grayScaled, grayScaled).ToArgb();
                            break;
                        }
                    }

                }
            }
        }

        // get the color for the supperted values, convert it dependant on the specified drawing mode
        // wrong values (NaN or at most -100) are displayed as Black
        // values below range get the scheme's below-minimum color, values above range are White
        public Color getColorForValue(double temp, bool grayScale = false)
        {
            if (Double.IsNaN(temp))
                return Color.Black;

            if (temp <= -100)
                return Color.Black;

            if (temp < minTemperature)
            {
                return colorBelowMin;
            }
            else if (temp > maxTemperature)
            {
                return Color.White;
            }

            // Tenths of a degree above the minimum; the index is counted from the floored
            // minimum, where the table starts.
            int colorIndex = (int)((temp - Math.Floor(minTemperature)) * 10);
            Color color = colorMap[colorIndex];
            if (grayScale)
            {
                int gscale = (int)(color.R * .3 + color.G * .59 + color.B * .11);
                return Color.FromArgb(gscale, gscale, gscale);
            }
            else
                return color;
        }

        // acces for the color-cache, get the saved color-value, convert it dependant on the specified drawing mode
        // wrong values (NaN or at most -100) are displayed as Black
        // values below range get the scheme's below-minimum color, values above range are White
        public int getColorValueForTemperature(double temp, bool grayScale = false)
        {
            if (Double.IsNaN(temp))
                return COLOR_BLACK;

            if (temp <= -100)
                return COLOR_BLACK;

            if (temp < minTemperature)
            {
                return colorValueBelowMin;
            }
            else if (temp > maxTemperature)
            {
                return COLOR_WHITE;
            }

            // Same index rule as getColorForValue, read from the cached ARGB tables instead of
            // building a Color.
            int colorIndex = (int)((temp - Math.Floor(minTemperature)) * 10);
            if (grayScale)
                return colorMapARGBGrayScale[colorIndex];
            else
                return colorMapARGB[colorIndex];
        }

        // interpolate between two colors, using a percent-value what amount of each color should be in the result
        // e.g. interpolateColor(red, green, 20) gives (80% red, 20% green)
        private Color interpolateColor(Color first, Color second, int percent)
        {
            // Weights add up to 100, so a percent from 0 to 100 keeps each channel in 0 to 255.
            int newR = (first.R * (100 - percent) + second.R * (percent)) / 100;
            int newG = (first.G * (100 - percent) + second.G * (percent)) / 100;
            int newB = (first.B * (100 - percent) + second.B * (percent)) / 100;
            return Color.FromArgb(newR, newG, newB);
        }
    }
}
