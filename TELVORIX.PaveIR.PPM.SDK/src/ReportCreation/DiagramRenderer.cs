using System;
using System.Collections.Generic;
using System.Drawing;
using TELVORIX.PaveIR.PPM.SDK;


namespace TELVORIX.PaveIR.PPM.SDK.ReportCreation
{
    /// <summary>
    /// A simple diagram renderer for PPM internal use.
    /// </summary>
    internal class DiagramRenderer
    {
        private const float MAX_VERTICAL_TICKS_PER_AXIS_UNIT = 50;   // Number of vertical ticks that would fit into one distance unit of the axis.
        private const float MAX_HORIZONTAL_TICKS_PER_AXIS_UNIT = 20; // That many ticks will at most be drawn into one distance unit of the axis.
        private const float LEGEND_MARKER_LENGTH = 0.02f; // Length of the legend's marker line.
        private const float LEGEND_DISTANCE_AFTER_MARKER = 0.007f; // Distance between the marker and the name
        private const float LEGEND_DISTANCE_AFTER_TEXT = LEGEND_MARKER_LENGTH; // Distance between names in the legend
        private const float TITLE_HEIGHT = 0.025f; // Height of title block at the top.
        private const float LEGEND_HEIGHT = 0.025f; // Height of the legend block, i.e. how much vertical space it will occupy.

        private float _legendCurrentXOffset; // Current horizontal offset of the next legend entry we're going to draw.
        private float _legendLineOffset; // Center of every text line in the legend.

        /// <summary>
        /// Creates a new DiagramRenderer instance, associated with the specified PageRenderer.
        /// This class will not work properly on its own, it is intended to be used as part of PageRenderer.RenderDiagram()
        /// </summary>
        /// <param name="page">The owning PageRenderer that will advertise Render() calls as class extensions.</param>
        public DiagramRenderer(PageRenderer page)
        {
            _page = page;
        }

        private PageRenderer _page;

        /// <summary>
        /// Renders the specified diagram at the specified location using the owning PageRenderer as target.
        /// This method is supposed to be called internally by PageRenderer.RenderDiagram(). Do not call directly.
        /// </summary>
        /// <param name="diagram">The diagram that should rendered.</param>
        /// <param name="bounds">The bounding box of this diagram on the page.</param>
        public void Render(Diagram diagram, RectangleF bounds)
        {
            // Define rectangle of actual graphics area inside the diagram, i.e. subtract space for titles, ticks, etc.
            float graphicsBottom = bounds.Bottom - diagram.XAxisHeight;  // Align graphics bottom with the X axis, but leave a little space for the header.
            // All coordinates are in the page's relative units, the same units as the tick and
            // legend constants.
            float graphicsLeft = bounds.Left + diagram.Axis1Width; // Start right behind the left axis.
            float graphicsRight = bounds.Right - diagram.Axis2Width;	// Stop before the right axis starts.
            float graphicsMinY = bounds.Top + TITLE_HEIGHT;
            // The legend band only takes space when the legend is shown; otherwise the plot area
            // starts right under the title.
            float graphicsHeight = diagram.IsLegendVisible ? LEGEND_HEIGHT : 0;
            float graphicsTop = graphicsMinY + graphicsHeight;  // The bounding box of the printable content starts below the legend.

            float graphicWidth = graphicsRight - graphicsLeft;
            float graphicHeight = graphicsBottom - graphicsTop;

            // Legend entries are laid out left to right along this line, and drawLegendEntry
            // advances the offset after each named series.
            _legendLineOffset = graphicsMinY + graphicsHeight / 2; // Center of the legend's line
            _legendCurrentXOffset = graphicsLeft; // Legend entries start at the left

            RectangleF graphics = new RectangleF(); // Area for actual diagram lines
            graphics.X = graphicsLeft;
            graphics.Y = graphicsTop;
            graphics.Width = graphicWidth;
            graphics.Height = graphicHeight;

            // Draw overall title string
            _page.DrawString(diagram.Title, diagram.TitleFont, new PointF((graphicsLeft + graphicsRight) / 2, bounds.Top), Anchor.TopCenter, 0);

            // Draw X axis line
            _page.DrawLine(Pens.Black, new PointF(graphicsLeft, graphicsBottom), new PointF(graphicsRight, graphicsBottom));

            // Draw Y axis line
            _page.DrawLine(Pens.Black, new PointF(graphicsLeft, graphicsBottom), new PointF(graphicsLeft, graphicsTop));

            // Draw X axis title
            _page.DrawString(diagram.XAxisTitle, diagram.AxisTitleFont, new PointF((graphicsLeft + graphicsRight) / 2, bounds.Bottom * 2 / 3 + graphicsBottom / 3), Anchor.Center, 0);

            // Calculate and draw X ticks
            float[] ticks = getAxisSteps(diagram.XAxisMin, diagram.XAxisMax, graphicWidth, diagram.AxisTickFont, false);
            foreach (float tick in ticks)
            {
                double tickVal = tick;
                // Maps the value linearly onto the plot width. With XAxisMin 0, XAxisMax 100 and
                // width 0.8, a tick at 50 lands 0.4 to the right of graphicsLeft.
                float tickPos = (float)((tickVal - diagram.XAxisMin) / (diagram.XAxisMax - diagram.XAxisMin)) * graphicWidth + graphicsLeft;
                string tickText = tickVal.ToString("0.#");
                _page.DrawString(tickText, diagram.AxisTickFont, new PointF(tickPos, graphicsBottom), Anchor.TopCenter, 0);
            }

            // If there are any normal values, draw Y Axis 1, draw series, and fill legend
            if (diagram.Axis1Series.Count > 0)
            {
                // If outside values are not set, automatically fill them
                if (diagram.Axis1Max <= diagram.Axis1Min)
                {
                    // Starting from inverted extremes lets the first real value replace both
                    // bounds. This writes the computed range back into the diagram, so later
                    // renders reuse it instead of recomputing.
                    diagram.Axis1Max = Single.MinValue;
                    diagram.Axis1Min = Single.MaxValue;
                    foreach (DiagramSeries series in diagram.Axis1Series)
                    {
                        // Empty series are skipped here. If every series is empty, Max stays below
                        // Min and the tick and point mapping work on an inverted range.
                        if (series.DataPoints.Count > 0)
                        {
                            Tuple<float, float> minMax = series.GetMinAndMaxValues();
                            diagram.Axis1Max = Math.Max(diagram.Axis1Max, minMax.Item2);
                            diagram.Axis1Min = Math.Min(diagram.Axis1Min, minMax.Item1);
                        }
                    }
                }

                // Draw Y Axis 1 title
                _page.DrawString(diagram.Axis1Title, diagram.AxisTitleFont, new PointF(bounds.Left * 4 / 5 + graphicsLeft * 1 / 5, (graphicsTop + graphicsBottom) / 2), Anchor.Center, 270);

                // Calculate and draw Y ticks
                ticks = getAxisSteps(diagram.Axis1Min, diagram.Axis1Max, graphicHeight, diagram.AxisTickFont, true);
                foreach (float tick in ticks)
                {
                    double tickVal = tick;
                    // Y grows downward on the page, so the value is subtracted from the bottom
                    // edge to put higher values higher up.
                    float tickPos = graphicsBottom - (float)((tickVal - diagram.Axis1Min) / (diagram.Axis1Max - diagram.Axis1Min)) * graphicHeight;
                    string tickText = tickVal.ToString("0.#");
                    _page.DrawString(tickText, diagram.AxisTickFont, new PointF(graphicsLeft - 0.005f, tickPos), Anchor.CenterRight, 0);
                }

                // Draw any series
                foreach (DiagramSeries series in diagram.Axis1Series)
                {
                    drawDiagramSeries(series, diagram.XAxisMin, diagram.XAxisMax, diagram.Axis1Min, diagram.Axis1Max, graphics);
                    // Legend: Only draw into legend if series is named
                    if (diagram.IsLegendVisible)
                    {
                        drawLegendEntry(series, diagram.AxisTitleFont);
                    }
                }
            }

            // If there are any normal values, draw Y Axis 2, no series, no legend entries
            if (diagram.Axis2Series.Count > 0)
            {
                // If outside values are not set, automatically fill them
                if (diagram.Axis2Max <= diagram.Axis2Min)
                {
                    // Unlike the Axis 1 pass, empty series are not skipped here.
                    diagram.Axis2Max = Single.MinValue;
                    diagram.Axis2Min = Single.MaxValue;
                    foreach (DiagramSeries series in diagram.Axis2Series)
                    {
                        Tuple<float, float> minMax = series.GetMinAndMaxValues();
                        diagram.Axis2Max = Math.Max(diagram.Axis2Max, minMax.Item2);
                        diagram.Axis2Min = Math.Min(diagram.Axis2Min, minMax.Item1);
                    }
                }

                // Draw Y Axis 2 title
                _page.DrawString(diagram.Axis2Title, diagram.AxisTitleFont, new PointF(bounds.Right, (graphicsTop + graphicsBottom) / 2), Anchor.CenterRight, 90);

                // Calculate and draw Y ticks
                ticks = getAxisSteps(diagram.Axis2Min, diagram.Axis2Max, graphicHeight, diagram.AxisTickFont, true);
                foreach (float tick in ticks)
                {
                    double tickVal = tick;
                    float tickPos = graphicsBottom - (float)((tickVal - diagram.Axis2Min) / (diagram.Axis2Max - diagram.Axis2Min)) * graphicHeight;
                    string tickText = tickVal.ToString("0.#");
                    _page.DrawString(tickText, diagram.AxisTickFont, new PointF(graphicsRight, tickPos), Anchor.CenterLeft, 0);
                }

                // Legend for Axis 2 series are not drawn, because one diagram only has a single Y2 axis. The title should already explain the series names.
            }
        }

        /// <summary>
        /// Fills the next area in the legend
        /// </summary>
        private void drawLegendEntry(DiagramSeries series, Font font)
        {
            // Unnamed series get no legend entry and do not advance the legend offset.
            if (series.Name == null) return;

            // Draw marker
            _page.DrawLine(new Pen(series.Color), new PointF(_legendCurrentXOffset, _legendLineOffset), new PointF(_legendCurrentXOffset + LEGEND_MARKER_LENGTH, _legendLineOffset));
            _legendCurrentXOffset += LEGEND_MARKER_LENGTH + LEGEND_DISTANCE_AFTER_MARKER;

            // Draw name
            _page.DrawString(series.Name, font, new PointF(_legendCurrentXOffset, _legendLineOffset), Anchor.CenterLeft, 0);
            // The next entry starts after the measured text width plus a gap equal to one marker
            // length.
            _legendCurrentXOffset += _page.MeasureStringRelative(series.Name, font).Width + LEGEND_DISTANCE_AFTER_TEXT;
        }
        /// <summary>
        /// Renders a single diagram series onto the page, i.e. draws the diagram.
        /// </summary>
        /// <param name="series">The series which should be rendered.</param>
        /// <param name="xMin">Lower boundary of the axis to which then to-be-drawn diagram belongs. E.g. 0 watts</param>
        /// <param name="xMax">The upper border which the x axis is set to. E.g. 1000 watts</param>
        /// <param name="valMin">Minimum numerical value of the diagram's Y axis.</param>
        /// <param name="valMax">Maximum numerical value of the diagram's Y axis.</param>
        /// <param name="bounds">The area of the page to which the diagram should be rendered.</param>
        private void drawDiagramSeries(DiagramSeries series, float xMin, float xMax, float valMin, float valMax, RectangleF bounds)
        {
            // In x-direction, normalize to 0..1, mulitply with distance and move to origin (bounds)
            // In y-direction, normalize to 0..-1 (invert), ...

            float xRange = xMax - xMin;
            float valRange = valMax - valMin;

            // Calculate width for bar chart.
            float width = 0;
            // Each bar takes half of an equal share of the plot width. Ten points on a width of
            // 0.8 give bars 0.04 wide.
            if (series.DataPoints.Count > 0) width = bounds.Width / (2 * series.DataPoints.Count);

            // Used primarily for line diagrams
            PointF prevPoint = new PointF();

            for (int i = 0; i < series.DataPoints.Count; i++)
            {
                // Convert position on x-axis
                PointF dataPoint = series.DataPoints[i];
                float x = (dataPoint.X - xMin) / xRange * bounds.Width + bounds.Left;

                // Convert position on y-axis
                float y = bounds.Bottom - (((float)series.DataPoints[i].Y - valMin) / valRange * bounds.Height);

                // Final location
                PointF location = new PointF(x, y);

                switch (series.Type)
                {
                    case SeriesType.Graph:
                        // For line graphs, draw a line from the previous point to the current one
                        if (i > 0)
                        {
                            System.Drawing.Pen seriesPen = new System.Drawing.Pen(series.Color, 0.5f);
                            // The bounds are passed along, so the line is limited to the plot
                            // area.
                            _page.DrawLine(seriesPen, prevPoint, location, bounds);
                        }
                        break;
                    case SeriesType.Bar:
                        // For bar diagrams, draw a rectangle of the given width
                        float left = x - width / 2;
                        // Bars grow from the plot bottom up to the value, centred on the x
                        // position.
                        RectangleF barBounds = new RectangleF(left, y, width, bounds.Bottom - y);
                        _page.FillRect(series.Color, barBounds);
                        break;
                    case SeriesType.VLine:
                        _page.DrawLine(new Pen(series.Color), new PointF(x, bounds.Bottom), location, bounds);
                        break;
                }

                // Updated for every type so the next graph segment starts from this point.
                prevPoint = location;
            }
        }

        /// <summary>
        /// Calculates a series of optimal, evenly-spaced axis values for the given bounds and axis.
        /// </summary>
        /// <param name="min">Lower boundary of the axis, i.e. value of lowest possible coordinate.</param>
        /// <param name="max">Upper boundary of the axis, i.e. value of the highest possible coordinate.</param>
        /// <param name="availableSpace">The size, i.e. width or height, of the actual diagram (not axis)</param>
        /// <param name="vertical">True if the values refer to an axis that would be drawn vertically, false otherwise</param>
        /// <returns>A series of evenly spaced thicks for the given axis.</returns>
        private float[] getAxisSteps(float min, float max, float availableSpace, Font font, bool vertical)
        {
            float range = max - min; // Total magnitude of the range of the axis to be drawn.
            float rangeOnScreen = vertical ? MAX_VERTICAL_TICKS_PER_AXIS_UNIT : MAX_HORIZONTAL_TICKS_PER_AXIS_UNIT; // Max. tick count per axis unit * available space = max. tick count in total

            // Estimate how many ticks there would have to be, to have so many ticks per axis unit
            float targetTickCount = rangeOnScreen * availableSpace;
            // Example: a range of 100 over an available space of 0.5 with 20 ticks per unit gives
            // a target of 10 ticks, so the estimated distance is 10.
            float estimatedTickDist = range / targetTickCount; // Estimated distance in axis units between each tick - this is just an estimation, because we don't know if target_tick_count will actually be the tick count to fit into the window.

            // Calculate log10 of estimated tick distance
            double log10 = Math.Floor(Math.Log10(estimatedTickDist));
            float power10 = (float)Math.Pow(10, log10); // This should actually be cheap, as '10' should be a pre-calculated floating point constant rather than doing real calculation

            // Some calculations: How many times does estimated_tick_dist fit into 10^log10?
            float numberOfPower = estimatedTickDist / power10;
            // The step is rounded up to 2, 5 or 10 times the power of ten. For an estimate of 3.2,
            // power10 is 1, so the step becomes 5.
            if (numberOfPower < 2)
            {
                numberOfPower = 2;
            }
            else if (numberOfPower < 5)
            {
                numberOfPower = 5;
            }
            else
            {
                numberOfPower = 10;
            }

            // Calculated lower bound of interval in axis units.
            float lowerBound = numberOfPower * power10;

            // Calculate start position of ticks
            float minIntervalStep = (float)Math.Ceiling(min / lowerBound) * lowerBound;

            // Create ticks list
            List<float> ticks = new List<float>();
            float current = minIntervalStep;
            // max itself is never included. A zero or negative range gives an empty or invalid
            // step, so this relies on max > min.
            while (current < max)
            {
                ticks.Add(current);
                current += lowerBound;
            }
            return ticks.ToArray();
        }
    }
}
