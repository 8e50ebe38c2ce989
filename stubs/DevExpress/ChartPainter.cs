// Part of the stand-in for DevExpress.XtraCharts: draws a ChartControl (titles, legend, XY diagram
// with axes, grid, bars, lines and points, or pies) with System.Drawing, on screen or into an image.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using DevExpress.Utils;

namespace DevExpress.XtraCharts
{
    internal sealed class ChartPainter
    {
        internal sealed class Hit
        {
            public Series Series;
            public SeriesPoint Point;
            public RectangleF Rect;
            public GraphicsPath Path;
            public bool Contains(Point p) => Path != null ? Path.IsVisible(p) : Rect.Contains(p);
        }

        static readonly Color[] NaturePalette =
        {
            Color.FromArgb(98, 160, 72), Color.FromArgb(214, 145, 55), Color.FromArgb(112, 146, 190), Color.FromArgb(176, 86, 62),
            Color.FromArgb(236, 198, 77), Color.FromArgb(129, 108, 162), Color.FromArgb(71, 125, 118), Color.FromArgb(160, 160, 96)
        };
        static readonly Color[] DefaultPalette =
        {
            Color.FromArgb(67, 114, 196), Color.FromArgb(237, 125, 49), Color.FromArgb(140, 140, 140), Color.FromArgb(255, 192, 0),
            Color.FromArgb(91, 155, 213), Color.FromArgb(112, 173, 71), Color.FromArgb(38, 68, 120), Color.FromArgb(158, 72, 14)
        };

        readonly ChartControl chart;
        readonly Color[] palette;
        readonly List<Hit> hits = new List<Hit>();
        readonly bool recordHits;

        public ChartPainter(ChartControl chart, bool recordHits)
        {
            this.chart = chart;
            this.recordHits = recordHits;
            var name = chart.PaletteName ?? chart.AppearanceName ?? string.Empty;
            // Only a palette or appearance name containing Nature gets colours of its own here.
            // Every other DevExpress palette name, such as Grayscale, gets the default list.
            palette = name.IndexOf("Nature", StringComparison.OrdinalIgnoreCase) >= 0 ? NaturePalette : DefaultPalette;
        }

        Color SeriesColor(Series s, int index) => s.View.Color.IsEmpty ? palette[index % palette.Length] : s.View.Color;

        static TextRenderingHint Hint(DefaultBoolean antialias) =>
            antialias == DefaultBoolean.False ? TextRenderingHint.SingleBitPerPixelGridFit : TextRenderingHint.AntiAliasGridFit;

        public List<Hit> Paint(Graphics g, Rectangle bounds)
        {
            using (var back = new SolidBrush(chart.BackColor.IsEmpty ? Color.White : chart.BackColor)) g.FillRectangle(back, bounds);
            if (chart.BorderOptions.Visibility != DefaultBoolean.False)
                using (var pen = new Pen(chart.BorderOptions.Color)) g.DrawRectangle(pen, bounds.X, bounds.Y, bounds.Width - 1, bounds.Height - 1);
            RectangleF area = Rectangle.Inflate(bounds, -10, -8);
            foreach (var t in chart.Titles.Where(t => t.Visibility != DefaultBoolean.False && !string.IsNullOrEmpty(t.Text)))
                area = DrawTitle(g, t, area);

            var series = chart.Series.Where(s => s.Visible).ToList();
            if (!series.Any(s => s.Points.Any(p => p.Drawable)))
            {
                using (var br = new SolidBrush(chart.EmptyChartText.TextColor))
                using (var sf = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center })
                    g.DrawString(chart.EmptyChartText.Text ?? string.Empty, chart.EmptyChartText.Font, br, area, sf);
                return hits;
            }
            bool pies = series.All(s => s.ViewType == ViewType.Pie);
            area = DrawLegend(g, series, pies, area);
            g.SmoothingMode = SmoothingMode.AntiAlias;
            if (pies) PaintPies(g, series, area);
            else PaintXY(g, series.Where(s => s.ViewType != ViewType.Pie).ToList(), area);
            g.SmoothingMode = SmoothingMode.Default;
            return hits;
        }

        RectangleF DrawTitle(Graphics g, ChartTitle t, RectangleF area)
        {
            using (var sf = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Near, Trimming = StringTrimming.EllipsisWord })
            {
                if (!t.WordWrap) sf.FormatFlags |= StringFormatFlags.NoWrap;
                var size = g.MeasureString(t.Text, t.Font, new SizeF(area.Width, 10000), sf);
                float height = size.Height;
                if (t.MaxLineCount > 0) height = Math.Min(height, t.MaxLineCount * t.Font.GetHeight(g) + 1);
                height = Math.Min(height, area.Height / 2);
                // Only Bottom is told apart here, so a title docked Left or Right is drawn across
                // the top. DevExpress draws such a title along that side.
                bool bottom = t.Dock == ChartTitleDockStyle.Bottom;
                var r = new RectangleF(area.X, bottom ? area.Bottom - height : area.Y, area.Width, height);
                g.TextRenderingHint = Hint(t.EnableAntialiasing);
                using (var br = new SolidBrush(t.TextColor)) g.DrawString(t.Text, t.Font, br, r, sf);
                return new RectangleF(area.X, bottom ? area.Y : area.Y + height + 4, area.Width, area.Height - height - 4);
            }
        }

        RectangleF DrawLegend(Graphics g, List<Series> series, bool pies, RectangleF area)
        {
            if (chart.Legend.Visibility == DefaultBoolean.False) return area;
            var entries = new List<KeyValuePair<string, Color>>();
            if (pies)
            {
                foreach (var s in series.Where(s => s.ShowInLegend))
                    entries.AddRange(s.Points.Where(p => p.Drawable && p.Value > 0).Select((p, i) => new KeyValuePair<string, Color>(p.Argument, PointColor(p, i))));
            }
            else
            {
                for (int i = 0; i < series.Count; i++)
                {
                    string text = series[i].LegendText ?? series[i].Name;
                    if (series[i].ShowInLegend && !string.IsNullOrEmpty(text)) entries.Add(new KeyValuePair<string, Color>(text, SeriesColor(series[i], i)));
                }
            }
            if (entries.Count == 0) return area;
            var font = chart.Legend.Font;
            float row = Math.Max(font.GetHeight(g), 12) + 4;
            float width = Math.Min(area.Width / 3, entries.Max(e => g.MeasureString(e.Key, font).Width) + 30);
            // The legend here always sits at the top right, beside the plot. DevExpress can align
            // its legend elsewhere, and this painter does not follow that.
            var box = new RectangleF(area.Right - width, area.Y, width, Math.Min(area.Height, row * entries.Count + 6));
            g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit;
            g.FillRectangle(Brushes.White, box);
            g.DrawRectangle(Pens.LightGray, box.X, box.Y, box.Width, box.Height);
            using (var br = new SolidBrush(chart.Legend.TextColor))
            using (var sf = new StringFormat { LineAlignment = StringAlignment.Center, Trimming = StringTrimming.EllipsisCharacter, FormatFlags = StringFormatFlags.NoWrap })
            {
                float y = box.Y + 3;
                foreach (var e in entries)
                {
                    if (y + row > box.Bottom + 1) break;
                    using (var sw = new SolidBrush(e.Value)) g.FillRectangle(sw, box.X + 6, y + (row - 10) / 2, 10, 10);
                    g.DrawString(e.Key, font, br, new RectangleF(box.X + 22, y, box.Width - 26, row), sf);
                    y += row;
                }
            }
            return new RectangleF(area.X, area.Y, area.Width - width - 8, area.Height);
        }

        Color PointColor(SeriesPoint p, int index) => p.Color.IsEmpty ? palette[index % palette.Length] : p.Color;

        /// <summary>Applies a pattern such as "{V:f2}", "{A}", "{VP:P0}" or "{S}"; an empty pattern gives the value with the given format.</summary>
        internal static string Format(string pattern, double value, string argument, double percent, string seriesName, string defaultFormat)
        {
            if (string.IsNullOrEmpty(pattern)) return value.ToString(defaultFormat, CultureInfo.CurrentCulture);
            // Only the A, V, VP and S placeholders are replaced here. Others that DevExpress
            // defines, such as {V1}, {OV} or {HV}, do not match the pattern and stay in the text
            // unchanged.
            return Regex.Replace(pattern, @"\{(VP|V|A|S)(?::([^}]*))?\}", m =>
            {
                string fmt = m.Groups[2].Value;
                switch (m.Groups[1].Value)
                {
                    case "A": return argument;
                    case "S": return seriesName;
                    case "VP": return percent.ToString(fmt.Length > 0 ? fmt : "P0", CultureInfo.CurrentCulture);
                    default: return value.ToString(fmt.Length > 0 ? fmt : defaultFormat, CultureInfo.CurrentCulture);
                }
            });
        }

        /// <summary>A round step (1, 2, 2.5 or 5 times a power of ten) near the given one.</summary>
        static double NiceStep(double raw)
        {
            if (!(raw > 0) || double.IsInfinity(raw)) return 1;
            double p = Math.Pow(10, Math.Floor(Math.Log10(raw))), f = raw / p;
            return (f <= 1 ? 1 : f <= 2 ? 2 : f <= 2.5 ? 2.5 : f <= 5 ? 5 : 10) * p;
        }

        static int Decimals(double step)
        {
            for (int d = 0; d < 8; d++)
            {
                double scaled = step * Math.Pow(10, d);
                if (Math.Abs(scaled - Math.Round(scaled)) < 1e-6 * Math.Max(1, scaled)) return d;
            }
            return 8;
        }

        /// <summary>Works out an axis' range (kept in MinValueInternal/MaxValueInternal) and, while AutoGrid is on, its grid spacing.</summary>
        static void ComputeRange(AxisBase axis, double lo, double hi, float lengthPx)
        {
            var wr = axis.WholeRange;
            if (wr.AlwaysShowZeroLevel) { lo = Math.Min(lo, 0); hi = Math.Max(hi, 0); }
            if (hi - lo <= 0) { double d = hi != 0 ? Math.Abs(hi) * 0.1 : 1; lo -= d; hi += d; }
            double margin = wr.AutoSideMargins ? (hi - lo) * 0.05 : wr.SideMarginsValue;
            double min = lo - (lo == 0 && wr.AlwaysShowZeroLevel ? 0 : margin);
            double max = hi + (hi == 0 && wr.AlwaysShowZeroLevel ? 0 : margin);
            if (wr.min != null) min = Convert.ToDouble(wr.min, CultureInfo.InvariantCulture);
            if (wr.max != null) max = Convert.ToDouble(wr.max, CultureInfo.InvariantCulture);
            if (max <= min) max = min + 1;
            wr.MinValueInternal = min;
            wr.MaxValueInternal = max;
            if (axis.NumericScaleOptions.AutoGrid || !(axis.NumericScaleOptions.GridSpacing > 0))
                axis.NumericScaleOptions.GridSpacing = NiceStep((max - min) / Math.Max(2, lengthPx / 70));
        }

        static List<double> Ticks(AxisBase axis)
        {
            double min = axis.WholeRange.MinValueInternal, max = axis.WholeRange.MaxValueInternal, step = axis.NumericScaleOptions.GridSpacing;
            while ((max - min) / step > 200) step *= 2;
            var list = new List<double>();
            for (double v = Math.Ceiling(min / step - 1e-9) * step; v <= max + step * 1e-9; v += step)
                list.Add(Math.Abs(v) < step * 1e-9 ? 0 : v);
            return list;
        }

        void PaintXY(Graphics g, List<Series> series, RectangleF area)
        {
            var diagram = (XYDiagram)chart.Diagram;
            var ax = diagram.AxisX;
            var ay = diagram.AxisY;
            var all = series.SelectMany(s => s.Points.Where(p => p.Drawable)).ToList();
            bool qualitative = series.Any(s => s.ArgumentScaleType == ScaleType.Qualitative) || all.Any(p => double.IsNaN(p.NumericalArgument));
            var categories = qualitative ? all.Select(p => p.Argument).Distinct().ToList() : null;
            Func<SeriesPoint, double> argOf = qualitative ? (Func<SeriesPoint, double>)(p => categories.IndexOf(p.Argument)) : p => p.NumericalArgument;
            var bars = series.Where(s => s.ViewType == ViewType.Bar).ToList();

            // Width of one bar slot in argument units: the smallest gap between bar arguments.
            double slot = 1;
            if (!qualitative && bars.Count > 0)
            {
                var args = bars.SelectMany(s => s.Points.Where(p => p.Drawable)).Select(argOf).Distinct().OrderBy(a => a).ToList();
                var gaps = args.Zip(args.Skip(1), (a, b) => b - a).Where(d => d > 0).ToList();
                slot = gaps.Count > 0 ? gaps.Min() : args.Count > 0 && args[0] != 0 ? Math.Abs(args[0]) * 0.2 : 1;
            }
            double xlo = all.Min(argOf), xhi = all.Max(argOf);
            if (bars.Count > 0 || qualitative) { xlo -= slot / 2; xhi += slot / 2; }
            double ylo = all.Min(p => p.Value), yhi = all.Max(p => p.Value);
            if (bars.Count > 0) { ylo = Math.Min(ylo, 0); yhi = Math.Max(yhi, 0); }

            ComputeRange(ax, xlo, xhi, area.Width);
            if (qualitative && ax.WholeRange.Auto) { ax.WholeRange.MinValueInternal = -0.5; ax.WholeRange.MaxValueInternal = categories.Count - 0.5; }
            ComputeRange(ay, ylo, yhi, area.Height);

            var xTicks = qualitative ? Enumerable.Range(0, categories.Count).Select(i => (double)i).ToList() : Ticks(ax);
            var yTicks = Ticks(ay);
            string xFmt = "F" + Decimals(ax.NumericScaleOptions.GridSpacing), yFmt = "F" + Decimals(ay.NumericScaleOptions.GridSpacing);
            Func<double, string> xText = v => qualitative ? categories[(int)v] : Format(ax.Label.TextPattern, v, string.Empty, 0, string.Empty, xFmt);
            Func<double, string> yText = v => Format(ay.Label.TextPattern, v, string.Empty, 0, string.Empty, yFmt);

            // Room for the axis titles and labels.
            float yTitle = ay.Title.Visibility == DefaultBoolean.True && ay.Title.Text.Length > 0 ? ay.Title.Font.GetHeight(g) + 6 : 0;
            float xTitle = ax.Title.Visibility == DefaultBoolean.True && ax.Title.Text.Length > 0 ? ax.Title.Font.GetHeight(g) + 6 : 0;
            float yLabelW = ay.Label.Visible ? yTicks.Select(v => g.MeasureString(yText(v), ay.Label.Font).Width).DefaultIfEmpty(0).Max() + 6 : 0;
            float xLabelH = ax.Label.Visible ? ax.Label.Font.GetHeight(g) + 6 : 0;
            var plot = new RectangleF(area.X + yTitle + yLabelW, area.Y + 6, area.Width - yTitle - yLabelW - 12, area.Height - xLabelH - xTitle - 6);
            if (plot.Width < 10 || plot.Height < 10) return;

            double xmin = ax.WholeRange.MinValueInternal, xmax = ax.WholeRange.MaxValueInternal;
            double ymin = ay.WholeRange.MinValueInternal, ymax = ay.WholeRange.MaxValueInternal;
            Func<double, float> px = x => (float)(plot.Left + (x - xmin) / (xmax - xmin) * plot.Width);
            Func<double, float> py = y => (float)(plot.Bottom - (y - ymin) / (ymax - ymin) * plot.Height);

            // Pane, grid lines and axes.
            var pane = diagram.DefaultPane;
            using (var paneBrush = new SolidBrush(pane.BackColor.IsEmpty ? Color.White : pane.BackColor)) g.FillRectangle(paneBrush, plot);
            using (var xGrid = new Pen(ax.GridLines.Color))
            using (var yGrid = new Pen(ay.GridLines.Color))
            {
                if (ax.GridLines.Visible) foreach (var v in xTicks) g.DrawLine(xGrid, px(v), plot.Top, px(v), plot.Bottom);
                if (ay.GridLines.Visible) foreach (var v in yTicks) g.DrawLine(yGrid, plot.Left, py(v), plot.Right, py(v));
            }
            using (var xPen = new Pen(ax.Color)) if (ax.Visible) g.DrawLine(xPen, plot.Left, plot.Bottom, plot.Right, plot.Bottom);
            using (var yPen = new Pen(ay.Color)) if (ay.Visible) g.DrawLine(yPen, plot.Left, plot.Top, plot.Left, plot.Bottom);

            // Axis labels and titles.
            using (var near = new StringFormat { Alignment = StringAlignment.Far, LineAlignment = StringAlignment.Center, FormatFlags = StringFormatFlags.NoWrap })
            using (var center = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Near, FormatFlags = StringFormatFlags.NoWrap })
            {
                if (ay.Label.Visible)
                {
                    g.TextRenderingHint = Hint(ay.Label.EnableAntialiasing);
                    using (var br = new SolidBrush(ay.Label.TextColor))
                        foreach (var v in yTicks) g.DrawString(yText(v), ay.Label.Font, br, plot.Left - 4, py(v), near);
                }
                if (ax.Label.Visible)
                {
                    g.TextRenderingHint = Hint(ax.Label.EnableAntialiasing);
                    using (var br = new SolidBrush(ax.Label.TextColor))
                        foreach (var v in xTicks) g.DrawString(xText(v), ax.Label.Font, br, px(v), plot.Bottom + 3, center);
                }
                if (xTitle > 0)
                {
                    g.TextRenderingHint = Hint(ax.Title.EnableAntialiasing);
                    using (var br = new SolidBrush(ax.Title.TextColor))
                        g.DrawString(ax.Title.Text, ax.Title.Font, br, plot.Left + plot.Width / 2, plot.Bottom + xLabelH + 2, center);
                }
                if (yTitle > 0)
                {
                    g.TextRenderingHint = Hint(ay.Title.EnableAntialiasing);
                    var state = g.Save();
                    g.TranslateTransform(area.X, plot.Top + plot.Height / 2);
                    g.RotateTransform(-90);
                    using (var br = new SolidBrush(ay.Title.TextColor)) g.DrawString(ay.Title.Text, ay.Title.Font, br, 0, 0, center);
                    g.Restore(state);
                }
            }

            // Series: bars side by side in each slot, then lines and points.
            var clip = g.Clip;
            g.SetClip(RectangleF.Inflate(plot, 1, 1));
            float slotPx = (float)(slot / (xmax - xmin) * plot.Width);
            double baseValue = Math.Max(ymin, Math.Min(0, ymax));
            for (int i = 0; i < series.Count; i++)
            {
                var s = series[i];
                var color = SeriesColor(s, i);
                var points = s.Points.Where(p => p.Drawable).ToList();
                if (s.ViewType == ViewType.Bar)
                {
                    int b = bars.IndexOf(s);
                    float width = Math.Max(1, slotPx * (float)((BarSeriesView)s.View).BarWidth / bars.Count);
                    using (var fill = new SolidBrush(color))
                    using (var edge = new Pen(ControlPaintDark(color)))
                        foreach (var p in points)
                        {
                            float x = px(argOf(p)) + (b - (bars.Count - 1) / 2f) * width - width / 2;
                            float y1 = py(p.Value), y0 = py(baseValue);
                            var r = new RectangleF(x, Math.Min(y0, y1), width, Math.Max(1, Math.Abs(y0 - y1)));
                            g.FillRectangle(fill, r);
                            g.DrawRectangle(edge, r.X, r.Y, r.Width, r.Height);
                            AddHit(s, p, r);
                        }
                }
                else
                {
                    var line = s.View as LineSeriesView;
                    if (line != null && points.Count > 1)
                        using (var pen = new Pen(color, line.LineThickness))
                            g.DrawLines(pen, points.Select(p => new PointF(px(argOf(p)), py(p.Value))).ToArray());
                    bool markers = line == null || line.MarkerVisibility == DefaultBoolean.True;
                    int size = ((PointSeriesView)s.View).MarkerSize;
                    using (var fill = new SolidBrush(color))
                        foreach (var p in points)
                        {
                            var r = new RectangleF(px(argOf(p)) - size / 2f, py(p.Value) - size / 2f, size, size);
                            if (markers) { g.FillEllipse(fill, r); g.DrawEllipse(Pens.White, r); }
                            AddHit(s, p, RectangleF.Inflate(r, 3, 3));
                        }
                }
            }
            g.Clip = clip;

            // Point labels above each point or bar.
            foreach (var s in series.Where(s => s.LabelsVisibility == DefaultBoolean.True))
            {
                g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit;
                using (var br = new SolidBrush(s.Label.TextColor))
                using (var sf = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Far })
                    foreach (var p in s.Points.Where(p => p.Drawable && plot.Left <= px(argOf(p)) + 1 && px(argOf(p)) <= plot.Right + 1))
                    {
                        float y = py(s.ViewType == ViewType.Bar ? Math.Max(p.Value, baseValue) : p.Value) - 3;
                        g.DrawString(Format(s.Label.TextPattern, p.Value, p.Argument, 0, s.Name, "G4"), s.Label.Font, br, px(argOf(p)), y, sf);
                    }
            }
        }

        static Color ControlPaintDark(Color c) => Color.FromArgb(c.A, c.R * 3 / 4, c.G * 3 / 4, c.B * 3 / 4);

        void AddHit(Series s, SeriesPoint p, RectangleF r) { if (recordHits) hits.Add(new Hit { Series = s, Point = p, Rect = r }); }

        void PaintPies(Graphics g, List<Series> series, RectangleF area)
        {
            float cell = area.Width / series.Count;
            for (int n = 0; n < series.Count; n++)
            {
                var s = series[n];
                var cellRect = new RectangleF(area.X + n * cell, area.Y, cell, area.Height);
                if (series.Count > 1 && !string.IsNullOrEmpty(s.Name))
                {
                    using (var sf = new StringFormat { Alignment = StringAlignment.Center })
                        g.DrawString(s.Name, s.Label.Font, Brushes.Black, new RectangleF(cellRect.X, cellRect.Y, cellRect.Width, 20), sf);
                    cellRect = new RectangleF(cellRect.X, cellRect.Y + 20, cellRect.Width, cellRect.Height - 20);
                }
                float d = Math.Min(cellRect.Width, cellRect.Height) - 10;
                if (d < 10) continue;
                var pie = new RectangleF(cellRect.X + (cellRect.Width - d) / 2, cellRect.Y + (cellRect.Height - d) / 2, d, d);
                var points = s.Points.Where(p => p.Drawable && p.Value > 0).ToList();
                double total = points.Sum(p => p.Value);
                float start = -90;
                bool labels = s.LabelsVisibility != DefaultBoolean.False;
                for (int i = 0; i < points.Count; i++)
                {
                    var p = points[i];
                    float sweep = (float)(p.Value / total * 360);
                    var color = PointColor(p, i);
                    using (var br = new SolidBrush(color)) g.FillPie(br, pie.X, pie.Y, pie.Width, pie.Height, start, sweep);
                    using (var pen = new Pen(Color.White, 1.5f)) g.DrawPie(pen, pie.X, pie.Y, pie.Width, pie.Height, start, sweep);
                    if (recordHits)
                    {
                        var path = new GraphicsPath();
                        path.AddPie(pie.X, pie.Y, pie.Width, pie.Height, start, Math.Max(sweep, 0.1f));
                        hits.Add(new Hit { Series = s, Point = p, Path = path });
                    }
                    // Slice labels here always go inside the slice, a third of the diameter from
                    // the centre, and are left off slices narrower than 8 degrees. DevExpress pie
                    // labels can also be placed outside or in two columns.
                    if (labels && sweep >= 8)
                    {
                        double mid = (start + sweep / 2) * Math.PI / 180;
                        var at = new PointF(pie.X + d / 2 + (float)(Math.Cos(mid) * d * 0.33), pie.Y + d / 2 + (float)(Math.Sin(mid) * d * 0.33));
                        string text = Format(s.Label.TextPattern.Length > 0 ? s.Label.TextPattern : "{VP:P0}", p.Value, p.Argument, p.Value / total, s.Name, "G4");
                        var textColor = color.GetBrightness() < 0.5f ? Color.White : Color.Black;
                        g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit;
                        using (var br = new SolidBrush(textColor))
                        using (var sf = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center })
                            g.DrawString(text, s.Label.Font, br, at, sf);
                    }
                    start += sweep;
                }
            }
        }
    }
}
