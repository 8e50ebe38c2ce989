// Stand-in for ComponentOne Chart for WPF (C1.WPF.C1Chart): the chart, its view (axes, plot areas,
// layers), data series and the panel objects used as trackers, as the reports and views use them.
// Compile-only (WPF does not run here): the chart holds its settings and data but draws nothing.
using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Media;
using System.Windows.Shapes;

[assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF.C1Chart")]

namespace C1.WPF.C1Chart
{
    public enum ChartType { Line, Scatter, Bar }

    public enum RenderMode { None, Connections }

    public enum AxisType { X, Y }

    public enum MeasureOption { X }

    public enum ChartPanelAction { None, MouseMove }

    public enum ChartPanelAttach { DataX, DataXY }

    public class C1Chart : Control, IDisposable
    {
        public static readonly DependencyProperty ViewProperty = DependencyProperty.Register(nameof(View), typeof(ChartView), typeof(C1Chart),
            new PropertyMetadata(null, (d, e) => { if (e.NewValue is ChartView view) view.Chart = (C1Chart)d; }));
        public static readonly DependencyProperty DataProperty =
            DependencyProperty.Register(nameof(Data), typeof(ChartData), typeof(C1Chart), new PropertyMetadata(null));

        private int _updates;

        public C1Chart()
        {
            View = new ChartView();
            Data = new ChartData();
        }

        /// <summary>Raised when a mouse action (zoom, pan) ends.</summary>
        public event EventHandler ActionLeave;

        public ChartView View { get => (ChartView)GetValue(ViewProperty); set => SetValue(ViewProperty, value); }
        public ChartData Data { get => (ChartData)GetValue(DataProperty); set => SetValue(DataProperty, value); }
        public ChartType ChartType { get; set; }
        /// <summary>
        /// Nothing in this stub reads these actions, so zooming and panning with the mouse do
        /// nothing here, whereas the ComponentOne chart carries them out.
        /// </summary>
        public Collection<ChartAction> Actions { get; } = new Collection<ChartAction>();
        public bool IsUpdating => _updates > 0;

        public void BeginUpdate() => _updates++;

        public void EndUpdate()
        {
            if (_updates > 0 && --_updates == 0)
                InvalidateVisual();
        }

        public void Dispose() { Data = null; View = null; }
    }

    public abstract class ChartAction
    {
        public ModifierKeys Modifiers { get; set; }
        public MouseButton MouseButton { get; set; }
    }

    public class ZoomAction : ChartAction { }

    public class TranslateAction : ChartAction { }

    public interface IChartLayer { }

    public class ChartView
    {
        public ChartView()
        {
            AxisX = new Axis { AxisType = AxisType.X };
            AxisY = new Axis { AxisType = AxisType.Y };
        }

        internal C1Chart Chart { get; set; }
        public Axis AxisX { get; }
        public Axis AxisY { get; }
        public AxisCollection Axes { get; } = new AxisCollection();
        public ObservableCollection<PlotArea> PlotAreas { get; } = new ObservableCollection<PlotArea>();
        public ObservableCollection<PlotAreaRowDefinition> PlotAreaRowDefinitions { get; } = new ObservableCollection<PlotAreaRowDefinition>();
        public ObservableCollection<IChartLayer> Layers { get; } = new ObservableCollection<IChartLayer>();
        /// <summary>The main plot area within the chart, in pixels.</summary>
        public Rect PlotRect { get; set; } = Rect.Empty;

        /// <summary>The pixel position of a data point, linear between the axes' actual ranges.</summary>
        public Point PointFromData(Point data)
        {
            // This stub never computes PlotRect from the layout, and it stays empty until code
            // sets it. Until then this returns NaN and DataIndexFromPoint returns -1. The
            // ComponentOne chart takes the plot area from its own layout.
            if (PlotRect.IsEmpty) return new Point(double.NaN, double.NaN);
            return new Point(PlotRect.Left + AxisX.Fraction(data.X) * PlotRect.Width, PlotRect.Bottom - AxisY.Fraction(data.Y) * PlotRect.Height);
        }

        /// <summary>Index of the point of a series nearest to a pixel position (measured along X only), or -1.</summary>
        public int DataIndexFromPoint(Point point, int seriesIndex, MeasureOption measure, out double distance)
        {
            distance = double.NaN;
            var series = Chart?.Data?.Children.ElementAtOrDefault(seriesIndex) as XYDataSeries;
            if (series?.XValues == null || PlotRect.IsEmpty) return -1;
            var result = -1;
            for (var i = 0; i < series.XValues.Count; i++)
            {
                var d = Math.Abs(PointFromData(new Point(series.XValues[i], 0)).X - point.X);
                if (result < 0 || d < distance) { result = i; distance = d; }
            }
            return result;
        }
    }

    public class AxisCollection : ObservableCollection<Axis>
    {
        public Axis this[string name] => this.FirstOrDefault(axis => axis.Name == name);
    }

    public class Axis : Control
    {
        public Axis() { AxisLine = new Line(); }

        public AxisType AxisType { get; set; }
        public object Title { get; set; }
        public int PlotAreaIndex { get; set; }
        public Brush MajorGridStroke { get; set; }
        public double MajorGridStrokeThickness { get; set; }
        public string AnnoFormat { get; set; }
        /// <summary>Fixed ends of the axis; NaN lets the data decide.</summary>
        public double Min { get; set; } = double.NaN;
        public double Max { get; set; } = double.NaN;
        public double MinScale { get; set; }
        public double Origin { get; set; } = double.NaN;
        public double MajorTickHeight { get; set; }
        public double MinorTickHeight { get; set; }
        public bool Reversed { get; set; }
        /// <summary>Label and value pairs shown instead of numbers.</summary>
        public IEnumerable ItemsSource { get; set; }
        public Line AxisLine { get; }
        /// <summary>
        /// When Min or Max is left at NaN, this stub uses 0 and Min plus 1, where the ComponentOne
        /// chart takes the range from the data. For example, with both at NaN, X values from 0 to 1
        /// span the whole PlotRect.
        /// </summary>
        public double ActualMin => double.IsNaN(Min) ? 0 : Min;
        public double ActualMax => double.IsNaN(Max) ? ActualMin + 1 : Max;
        /// <summary>Shown part of the range (1 = all) and where it stands (0 to 1).</summary>
        public double Scale { get; set; } = 1;
        public double Value { get; set; }
        public AxisScrollBar ScrollBar { get; set; }

        internal double Fraction(double value)
        {
            var shownMin = ActualMin + (ActualMax - ActualMin) * (1 - Scale) * Value;
            var f = (value - shownMin) / ((ActualMax - ActualMin) * Scale);
            return Reversed ? 1 - f : f;
        }
    }

    public class AxisRangeChangedEventArgs : EventArgs
    {
        public AxisRangeChangedEventArgs(double scale, double value) { Scale = scale; Value = value; }
        public double Scale { get; }
        public double Value { get; }
    }

    public class AxisScrollBar : ScrollBar
    {
        public event EventHandler<AxisRangeChangedEventArgs> AxisRangeChanged;

        /// <summary>
        /// Nothing in this stub calls this, so AxisRangeChanged is raised only from a subclass and
        /// not when the user moves the bar, as it is in the ComponentOne chart.
        /// </summary>
        protected void OnAxisRangeChanged(double scale, double value) => AxisRangeChanged?.Invoke(this, new AxisRangeChangedEventArgs(scale, value));
    }

    public class PlotArea
    {
        public int Row { get; set; }
        public Brush Stroke { get; set; }
        public Brush Background { get; set; }
    }

    public class PlotAreaRowDefinition
    {
        public GridLength Height { get; set; } = new GridLength(1, GridUnitType.Star);
    }

    public class ChartData
    {
        public ObservableCollection<DataSeries> Children { get; } = new ObservableCollection<DataSeries>();
    }

    public class DataSeries : FrameworkElement
    {
        public DoubleCollection Values { get; set; }
        /// <summary>Name of the Y axis the series is drawn against (empty: the main one).</summary>
        public string AxisY { get; set; }
        public IEnumerable ItemsSource { get; set; }
        public Binding ValueBinding { get; set; }
        public ChartType? ChartType { get; set; }
        public RenderMode RenderMode { get; set; }
        public Brush SymbolStroke { get; set; }
        public Brush SymbolFill { get; set; }
        public Brush ConnectionStroke { get; set; }
        public double ConnectionStrokeThickness { get; set; }

        /// <summary>A value of one of the series' value lists, by the list's property name.</summary>
        public virtual double GetDataValue(string name, int index)
        {
            var values = name == nameof(Values) ? Values : throw new ArgumentException($"The series has no values named '{name}'.", nameof(name));
            return values[index];
        }
    }

    public class XYDataSeries : DataSeries
    {
        public DoubleCollection XValues { get; set; }
        public Binding XValueBinding { get; set; }

        public override double GetDataValue(string name, int index) => name == nameof(XValues) ? XValues[index] : base.GetDataValue(name, index);
    }

    public static class BarColumnOptions
    {
        /// <summary>
        /// This option and OptimizationRadius below are stored on the element but read by nothing
        /// in this stub, while the ComponentOne chart uses them to size bars and to thin out line
        /// points.
        /// </summary>
        public static readonly DependencyProperty SizeProperty =
            DependencyProperty.RegisterAttached("Size", typeof(double), typeof(BarColumnOptions), new PropertyMetadata(double.NaN));

        public static double GetSize(DependencyObject element) => (double)element.GetValue(SizeProperty);
        public static void SetSize(DependencyObject element, double value) => element.SetValue(SizeProperty, value);
    }

    public static class LineAreaOptions
    {
        public static readonly DependencyProperty OptimizationRadiusProperty =
            DependencyProperty.RegisterAttached("OptimizationRadius", typeof(double), typeof(LineAreaOptions), new PropertyMetadata(double.NaN));

        public static double GetOptimizationRadius(DependencyObject element) => (double)element.GetValue(OptimizationRadiusProperty);
        public static void SetOptimizationRadius(DependencyObject element, double value) => element.SetValue(OptimizationRadiusProperty, value);
    }

    /// <summary>A layer of elements placed at data coordinates.</summary>
    public class ChartPanel : Panel, IChartLayer { }

    public class ChartPanelObject : ContentControl
    {
        public static readonly DependencyProperty DataPointProperty = DependencyProperty.Register(nameof(DataPoint), typeof(Point), typeof(ChartPanelObject),
            new PropertyMetadata(default(Point), (d, e) => ((ChartPanelObject)d).DataPointChanged?.Invoke(d, EventArgs.Empty)));

        public event EventHandler DataPointChanged;

        public Point DataPoint { get => (Point)GetValue(DataPointProperty); set => SetValue(DataPointProperty, value); }
        /// <summary>
        /// Action, Attach and AxisY are only stored here, so the object does not follow the mouse
        /// as it does in the ComponentOne chart with MouseMove. DataPointChanged fires only when
        /// code sets DataPoint.
        /// </summary>
        public ChartPanelAction Action { get; set; }
        public ChartPanelAttach Attach { get; set; }
        public string AxisY { get; set; }
    }
}

namespace C1.WPF.C1Chart.Extended
{
    public enum ImageFormat { Png }

    public static class Export
    {
        /// <summary>Writes what the chart shows to the stream in the given format.</summary>
        public static void SaveImage(C1Chart chart, System.IO.Stream stream, ImageFormat format)
        {
            var width = Math.Max(1, (int)Math.Ceiling(chart.ActualWidth));
            var height = Math.Max(1, (int)Math.Ceiling(chart.ActualHeight));
            var bitmap = new System.Windows.Media.Imaging.RenderTargetBitmap(width, height, 96, 96, PixelFormats.Pbgra32);
            bitmap.Render(chart);
            var encoder = new System.Windows.Media.Imaging.PngBitmapEncoder();
            encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(bitmap));
            encoder.Save(stream);
        }
    }
}
