// Stand-in for ComponentOne C1Chart 2D for WinForms (C1.Win.C1Chart): enums, styles, axes, chart
// groups, data series and labels, as far as the callers in this repository use them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;

namespace C1.Win.C1Chart
{
    public enum Chart2DTypeEnum { XYPlot, Bar, XY }
    public enum SymbolShapeEnum { None, Box, Dot, Tri, Diamond, Cross }
    public enum AxisIdEnum { X, Y, Y2 }
    public enum FormatEnum { NumericGeneral, NumericManual }
    public enum AttachMethodEnum { Coordinate, DataCoordinate, DataIndex }
    public enum LabelCompassEnum { Auto, North, NorthEast, East, SouthEast, South, SouthWest, West, NorthWest, Center }
    public enum AlignHorzEnum { General, Near, Center, Far }
    public enum BorderStyleEnum { None, Solid, Dash, Dot }

    public class Border
    {
        public BorderStyleEnum BorderStyle { get; set; }
        public Color Color { get; set; } = Color.Black;
        public int Thickness { get; set; } = 1;
    }

    public class Style
    {
        /// <summary>Color.Empty: not painted.</summary>
        public Color BackColor { get; set; }
        public Color ForeColor { get; set; }
        /// <summary>null: the chart's font.</summary>
        public Font Font { get; set; }
        public AlignHorzEnum HorizontalAlignment { get; set; }
        public Border Border { get; } = new Border();
    }

    public class PlotArea
    {
        public Color BackColor { get; set; } = Color.White;
    }

    public class ChartGridStyle
    {
        private double _spacing;
        public bool Visible { get; set; }
        public Color Color { get; set; } = Color.LightGray;
        public bool AutoSpace { get; set; } = true;
        /// <summary>Distance between grid lines; setting it turns AutoSpace off.</summary>
        public double Spacing { get { return _spacing; } set { _spacing = value; AutoSpace = false; } }
    }

    public class Axis
    {
        private readonly C1Chart _chart;
        private Font _font;
        private double _min, _max, _unitMajor, _unitMinor;
        private string _annoFormatString = string.Empty;

        internal Axis(C1Chart chart, AxisIdEnum id) { _chart = chart; Id = id; Visible = id != AxisIdEnum.Y2; }

        public AxisIdEnum Id { get; }
        public Font Font { get { return _font ?? _chart.Font; } set { _font = value; } }
        public Color ForeColor { get; set; } = Color.Black;
        public ChartGridStyle GridMajor { get; } = new ChartGridStyle();
        public ChartGridStyle GridMinor { get; } = new ChartGridStyle { Color = Color.Gainsboro };
        public int TickFactorMajor { get; set; } = 1;
        public int TickFactorMinor { get; set; } = 1;
        public string Text { get; set; } = string.Empty;
        public int Thickness { get; set; } = 1;
        public bool Visible { get; set; }
        public bool AutoMin { get; set; } = true;
        public bool AutoMax { get; set; } = true;
        public bool AutoMajor { get; set; } = true;
        public bool AutoMinor { get; set; } = true;
        public FormatEnum AnnoFormat { get; set; }

        /// <summary>Lower end; while AutoMin it is worked out from the data of the groups on this axis.</summary>
        public double Min { get { return AutoMin ? _chart.AutoRange(this).Min : _min; } set { _min = value; AutoMin = false; } }
        public double Max { get { return AutoMax ? _chart.AutoRange(this).Max : _max; } set { _max = value; AutoMax = false; } }
        public double UnitMajor { get { return AutoMajor ? _chart.AutoRange(this).Unit : _unitMajor; } set { _unitMajor = value; AutoMajor = false; } }
        public double UnitMinor { get { return AutoMinor ? UnitMajor / 2 : _unitMinor; } set { _unitMinor = value; AutoMinor = false; } }

        /// <summary>.NET numeric format of the annotation; setting it selects FormatEnum.NumericManual.</summary>
        public string AnnoFormatString
        {
            get { return _annoFormatString; }
            set { _annoFormatString = value ?? string.Empty; AnnoFormat = FormatEnum.NumericManual; }
        }

        internal string Format(double value)
        {
            var culture = System.Globalization.CultureInfo.CurrentCulture;
            return AnnoFormat == FormatEnum.NumericManual && _annoFormatString.Length > 0
                ? value.ToString(_annoFormatString, culture)
                : Math.Round(value, 10).ToString("G", culture);
        }
    }

    public class Area
    {
        internal Area(C1Chart chart)
        {
            AxisX = new Axis(chart, AxisIdEnum.X);
            AxisY = new Axis(chart, AxisIdEnum.Y);
            AxisY2 = new Axis(chart, AxisIdEnum.Y2);
        }

        public Style Style { get; } = new Style();
        public PlotArea PlotArea { get; } = new PlotArea();
        public Axis AxisX { get; }
        public Axis AxisY { get; }
        public Axis AxisY2 { get; }
        /// <summary>The three axes, indexed by AxisIdEnum.</summary>
        public Axis[] Axes => new[] { AxisX, AxisY, AxisY2 };
    }

    public class Legend
    {
        public bool Visible { get; set; }
        public Style Style { get; } = new Style();
    }

    public class LineStyle
    {
        public Color Color { get; set; }
        public int Thickness { get; set; } = 1;
    }

    public class FillStyle
    {
        /// <summary>Outline of bars; Color.Empty draws none.</summary>
        public Color OutlineColor { get; set; }
    }

    public class SymbolStyle
    {
        public SymbolShapeEnum Shape { get; set; } = SymbolShapeEnum.Box;
        /// <summary>Color.Empty: the series' line colour.</summary>
        public Color Color { get; set; }
        public int Size { get; set; } = 5;
    }

    public class BarProps
    {
        /// <summary>Share (percent) of the space between neighbouring X values that a cluster of bars fills.</summary>
        public int ClusterWidth { get; set; } = 50;
    }

    /// <summary>The X or Y values of a series: copied in, set one by one, or read from a field of the chart's DataSource.</summary>
    public class ChartDataArray
    {
        private readonly ChartDataSeries _series;
        private double[] _values = new double[0];

        internal ChartDataArray(ChartDataSeries series) { _series = series; }

        public string DataField { get; set; } = string.Empty;

        public int Length
        {
            get { return Values().Length; }
            set { Array.Resize(ref _values, Math.Max(0, value)); }
        }

        public object this[int index]
        {
            get { return Values()[index]; }
            set
            {
                if (index >= _values.Length) Array.Resize(ref _values, index + 1);
                _values[index] = Convert.ToDouble(value);
            }
        }

        public void CopyDataIn(object data)
        {
            var items = (data as IEnumerable)?.Cast<object>() ?? Enumerable.Empty<object>();
            _values = items.Select(v => v == null || v is DBNull ? _series.Hole : Convert.ToDouble(v)).ToArray();
            DataField = string.Empty;
        }

        public object CopyDataOut() => Values().Clone();

        /// <summary>The values now: from DataField when it names a column of the chart's data, else those set.</summary>
        internal double[] Values()
        {
            var view = _series.Chart?.DataView();
            if (DataField.Length == 0 || view == null || !view.Table.Columns.Contains(DataField)) return _values;
            int ordinal = view.Table.Columns[DataField].Ordinal;
            var result = new double[view.Count];
            for (int i = 0; i < result.Length; i++)
            {
                object v = view[i][ordinal];
                result[i] = v is DBNull || v == null ? _series.Hole : Convert.ToDouble(v);
            }
            return result;
        }
    }

    public class PointData
    {
        private readonly ChartDataSeries _series;
        internal PointData(ChartDataSeries series) { _series = series; }
        /// <summary>Number of points; setting it sizes both the X and the Y values.</summary>
        public int Length
        {
            get { return Math.Min(_series.X.Length, _series.Y.Length); }
            set { _series.X.Length = value; _series.Y.Length = value; }
        }
    }

    public class ChartDataSeries
    {
        internal readonly ChartData Owner;

        internal ChartDataSeries(ChartData owner, Color color)
        {
            Owner = owner;
            X = new ChartDataArray(this);
            Y = new ChartDataArray(this);
            PointData = new PointData(this);
            LineStyle.Color = color;
        }

        internal C1Chart Chart => Owner.Chart;
        internal double Hole => Owner.Hole;
        public string Label { get; set; } = string.Empty;
        public bool LegendEntry { get; set; } = true;
        public LineStyle LineStyle { get; } = new LineStyle();
        public FillStyle FillStyle { get; } = new FillStyle();
        public SymbolStyle SymbolStyle { get; } = new SymbolStyle();
        public ChartDataArray X { get; }
        public ChartDataArray Y { get; }
        public PointData PointData { get; }

        /// <summary>Points whose X and Y are both given and not the hole value.</summary>
        internal IEnumerable<(int Index, double X, double Y)> Points()
        {
            double[] x = X.Values(), y = Y.Values();
            for (int i = 0; i < Math.Min(x.Length, y.Length); i++)
                if (IsValue(x[i]) && IsValue(y[i])) yield return (i, x[i], y[i]);
        }

        internal bool IsValue(double v) => v != Hole && !double.IsNaN(v) && !double.IsInfinity(v);
    }

    public class ChartDataSeriesCollection : IEnumerable<ChartDataSeries>
    {
        private static readonly Color[] Palette =
            { Color.RoyalBlue, Color.OrangeRed, Color.SeaGreen, Color.Goldenrod, Color.MediumPurple, Color.Teal, Color.Sienna };
        private readonly List<ChartDataSeries> _items = new List<ChartDataSeries>();
        private readonly ChartData _owner;

        internal ChartDataSeriesCollection(ChartData owner) { _owner = owner; }

        public ChartDataSeries this[int index] => _items[index];
        public int Count => _items.Count;

        public ChartDataSeries AddNewSeries()
        {
            var s = new ChartDataSeries(_owner, Palette[_items.Count % Palette.Length]);
            _items.Add(s);
            return s;
        }

        public void Remove(ChartDataSeries series) => _items.Remove(series);
        public void RemoveAt(int index) => _items.RemoveAt(index);
        public void Clear() => _items.Clear();
        public IEnumerator<ChartDataSeries> GetEnumerator() => _items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class ChartData
    {
        internal readonly C1Chart Chart;

        internal ChartData(C1Chart chart) { Chart = chart; SeriesList = new ChartDataSeriesCollection(this); }

        public ChartDataSeriesCollection SeriesList { get; }
        /// <summary>A value meaning "no point here": such points are not drawn.</summary>
        public double Hole { get; set; } = double.MaxValue;
        public double MinX => Extent(true, false);
        public double MaxX => Extent(true, true);
        public double MinY => Extent(false, false);
        public double MaxY => Extent(false, true);

        private double Extent(bool x, bool max)
        {
            var values = SeriesList.SelectMany(s => s.Points()).Select(p => x ? p.X : p.Y).ToList();
            return values.Count == 0 ? 0 : max ? values.Max() : values.Min();
        }
    }

    public class ChartGroup
    {
        internal ChartGroup(C1Chart chart) { ChartData = new ChartData(chart); }
        public Chart2DTypeEnum ChartType { get; set; }
        public bool Stacked { get; set; }
        public BarProps Bar { get; } = new BarProps();
        public ChartData ChartData { get; }
    }

    public class ChartGroups
    {
        internal ChartGroups(C1Chart chart) { Group0 = new ChartGroup(chart); Group1 = new ChartGroup(chart); }
        /// <summary>False: Group1 is drawn first and Group0 over it; True: the other way round.</summary>
        public bool ReversedDraw { get; set; }
        public ChartGroup Group0 { get; }
        public ChartGroup Group1 { get; }
        public ChartGroup this[int index] => index == 0 ? Group0 : index == 1 ? Group1 : throw new ArgumentOutOfRangeException(nameof(index));
    }

    public class AttachMethodData
    {
        public double X { get; set; }
        public double Y { get; set; }
        public int GroupIndex { get; set; }
        public int SeriesIndex { get; set; }
        public int PointIndex { get; set; }
    }

    public class Label
    {
        public AttachMethodEnum AttachMethod { get; set; }
        public AttachMethodData AttachMethodData { get; } = new AttachMethodData();
        public LabelCompassEnum Compass { get; set; } = LabelCompassEnum.East;
        public int Offset { get; set; }
        public Style Style { get; } = new Style();
        public string Text { get; set; } = string.Empty;
        public bool Visible { get; set; }
    }

    public class LabelsCollection : IEnumerable<Label>
    {
        private readonly List<Label> _items = new List<Label>();
        public Label this[int index] => _items[index];
        public int Count => _items.Count;
        public Label AddNewLabel() { var l = new Label(); _items.Add(l); return l; }
        public void Remove(Label label) => _items.Remove(label);
        public void Clear() => _items.Clear();
        public IEnumerator<Label> GetEnumerator() => _items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class ChartLabels
    {
        public LabelsCollection LabelsCollection { get; } = new LabelsCollection();
        public Style DefaultLabelStyle { get; } = new Style();
    }
}
