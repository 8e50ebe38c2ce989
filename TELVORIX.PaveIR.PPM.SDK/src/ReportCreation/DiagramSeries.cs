using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;

namespace TELVORIX.PaveIR.PPM.SDK.ReportCreation
{
    public class DiagramSeries
    {
        private List<PointF> points = new List<PointF>();

        private Color color = Color.Black;

        private SeriesType type;

        // name of series, shown in the legend next to the specified color
        public string Name { get; set; }

        // the value pairs of X and Y datasource
        public List<PointF> DataPoints { get { return points; } }

        // Color of the curve and legend text
        public Color Color { get { return color; } set { color = value; } }

        // Type of line-connection
        public SeriesType Type { get { return type; } set { type = value; } }


        /// <summary>
        /// Returns the smallest and largest Y only; X values are ignored. Throws on an empty
        /// series.
        /// </summary>
        public Tuple<float, float> GetMinAndMaxValues()
        {
            if (DataPoints.Count == 0)
                throw new Exception("No DataPoints in series");

            float min = float.MaxValue;
            float max = float.MinValue;
            foreach (PointF p in DataPoints)
            {
                min = Math.Min(p.Y, min);
                max = Math.Max(p.Y, max);
            }
            return new Tuple<float, float>(min, max);
        }
    }
}
