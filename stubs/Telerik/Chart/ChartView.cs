// Stand-in for Telerik UI for WPF, ChartView (assembly Telerik.Windows.Controls.Chart): the cartesian
// and pie charts, their axes, series, series provider and legend settings the views use.
// Compile-only (WPF does not run here): nothing is plotted.
using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;
using Telerik.Windows.Controls.ChartView;

[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")]
[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls.ChartView")]

namespace Telerik.Windows.Controls
{
    /// <summary>A chart with a horizontal and a vertical axis; its content is the series.</summary>
    [ContentProperty(nameof(Series))]
    public class RadCartesianChart : Control
    {
        public CartesianAxis HorizontalAxis { get; set; }
        public CartesianAxis VerticalAxis { get; set; }
        public ObservableCollection<CartesianSeries> Series { get; } = new ObservableCollection<CartesianSeries>();
        /// <summary>The plot area within the control, in pixels.</summary>
        public Rect PlotAreaClip { get; protected set; } = Rect.Empty;
        /// <summary>How far the plot is panned, in pixels.</summary>
        public Point PanOffset { get; set; }
        /// <summary>Makes one series for each item of its source.</summary>
        public ChartSeriesProvider SeriesProvider { get; set; }
    }

    [ContentProperty(nameof(Series))]
    public class RadPieChart : Control
    {
        public ObservableCollection<PieSeries> Series { get; } = new ObservableCollection<PieSeries>();
    }
}

namespace Telerik.Windows.Controls.ChartView
{
    public abstract class CartesianAxis : Control
    {
        public static readonly DependencyProperty TitleProperty =
            DependencyProperty.Register(nameof(Title), typeof(object), typeof(CartesianAxis), new PropertyMetadata(null));

        public static readonly DependencyProperty LabelFormatProperty =
            DependencyProperty.Register(nameof(LabelFormat), typeof(string), typeof(CartesianAxis), new PropertyMetadata(null));

        public object Title { get => GetValue(TitleProperty); set => SetValue(TitleProperty, value); }
        /// <summary>The numeric format of the axis labels, e.g. "n2".</summary>
        public string LabelFormat { get => (string)GetValue(LabelFormatProperty); set => SetValue(LabelFormatProperty, value); }
    }

    public class CategoricalAxis : CartesianAxis { }

    public enum AxisHorizontalLocation { Left, Right }

    public class LinearAxis : CartesianAxis
    {
        private double _actualMajorStep;

        public AxisHorizontalLocation HorizontalLocation { get; set; }

        public event EventHandler ActualMajorStepChanged;

        /// <summary>The step between major ticks that the axis chose for its range.</summary>
        public double ActualMajorStep
        {
            get => _actualMajorStep;
            protected set
            {
                if (_actualMajorStep == value) return;
                _actualMajorStep = value;
                ActualMajorStepChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        public static readonly DependencyProperty MinimumProperty =
            DependencyProperty.Register(nameof(Minimum), typeof(double), typeof(LinearAxis), new PropertyMetadata(double.NegativeInfinity));
        public static readonly DependencyProperty MaximumProperty =
            DependencyProperty.Register(nameof(Maximum), typeof(double), typeof(LinearAxis), new PropertyMetadata(double.PositiveInfinity));

        /// <summary>The fixed lower end of the axis range.</summary>
        public double Minimum { get => (double)GetValue(MinimumProperty); set => SetValue(MinimumProperty, value); }
        /// <summary>The fixed upper end of the axis range.</summary>
        public double Maximum { get => (double)GetValue(MaximumProperty); set => SetValue(MaximumProperty, value); }
    }

    public abstract class ChartSeries : Control
    {
        public static readonly DependencyProperty ItemsSourceProperty =
            DependencyProperty.Register(nameof(ItemsSource), typeof(IEnumerable), typeof(ChartSeries), new PropertyMetadata(null));
        public static readonly DependencyProperty LegendSettingsProperty =
            DependencyProperty.Register(nameof(LegendSettings), typeof(ChartLegendSettings), typeof(ChartSeries), new PropertyMetadata(null));

        public IEnumerable ItemsSource { get => (IEnumerable)GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }
        /// <summary>What the series (or each of its points) shows in a RadLegend.</summary>
        public ChartLegendSettings LegendSettings { get => (ChartLegendSettings)GetValue(LegendSettingsProperty); set => SetValue(LegendSettingsProperty, value); }
    }

    public abstract class CartesianSeries : ChartSeries
    {
        /// <summary>The series' own vertical axis, in place of the chart's.</summary>
        public CartesianAxis VerticalAxis { get; set; }
    }

    public class ScatterPointSeries : CartesianSeries
    {
        public DataPointBinding XValueBinding { get; set; }
        public DataPointBinding YValueBinding { get; set; }
    }

    public class ScatterLineSeries : ScatterPointSeries { }

    public enum ChartSeriesCombineMode { None, Cluster, Stack, Stack100 }

    public abstract class CategoricalSeries : CartesianSeries
    {
        public static readonly DependencyProperty CombineModeProperty =
            DependencyProperty.Register(nameof(CombineMode), typeof(ChartSeriesCombineMode), typeof(CategoricalSeries), new PropertyMetadata(ChartSeriesCombineMode.None));

        public DataPointBinding CategoryBinding { get; set; }
        public DataPointBinding ValueBinding { get; set; }
        public ChartSeriesCombineMode CombineMode { get => (ChartSeriesCombineMode)GetValue(CombineModeProperty); set => SetValue(CombineModeProperty, value); }
    }

    public class BarSeries : CategoricalSeries
    {
        public static readonly DependencyProperty DefaultVisualStyleProperty =
            DependencyProperty.Register(nameof(DefaultVisualStyle), typeof(Style), typeof(BarSeries), new PropertyMetadata(null));

        /// <summary>The style of each bar (a Border); its DataContext is the data point.</summary>
        public Style DefaultVisualStyle { get => (Style)GetValue(DefaultVisualStyleProperty); set => SetValue(DefaultVisualStyleProperty, value); }
    }

    public class LineSeries : CategoricalSeries
    {
        public static readonly DependencyProperty StrokeProperty =
            DependencyProperty.Register(nameof(Stroke), typeof(Brush), typeof(LineSeries), new PropertyMetadata(null));

        public Brush Stroke { get => (Brush)GetValue(StrokeProperty); set => SetValue(StrokeProperty, value); }
    }

    public class PieSeries : ChartSeries
    {
        public DataPointBinding ValueBinding { get; set; }
        /// <summary>The style of each slice (a Path); its DataContext is the data point.</summary>
        public Style DefaultSliceStyle { get; set; }
    }

    /// <summary>Makes one series for each item of Source, as its descriptors tell.</summary>
    public class ChartSeriesProvider : DependencyObject
    {
        public static readonly DependencyProperty SourceProperty =
            DependencyProperty.Register(nameof(Source), typeof(object), typeof(ChartSeriesProvider), new PropertyMetadata(null));

        public object Source { get => GetValue(SourceProperty); set => SetValue(SourceProperty, value); }
        public ObservableCollection<ChartSeriesDescriptor> SeriesDescriptors { get; } = new ObservableCollection<ChartSeriesDescriptor>();
    }

    public class ChartSeriesDescriptor : DependencyObject
    {
        /// <summary>The property of a source item that holds the series' points.</summary>
        public string ItemsSourcePath { get; set; }
        /// <summary>The style of the made series; its DataContext is the source item.</summary>
        public Style Style { get; set; }
    }

    public class CategoricalSeriesDescriptor : ChartSeriesDescriptor
    {
        public string CategoryPath { get; set; }
        public string ValuePath { get; set; }
    }

    /// <summary>Reads one value of a data item; XAML gives it as the property name.</summary>
    [TypeConverter(typeof(DataPointBindingConverter))]
    public abstract class DataPointBinding
    {
        public abstract object GetValue(object instance);
    }

    public class PropertyNameDataPointBinding : DataPointBinding
    {
        public PropertyNameDataPointBinding() { }
        public PropertyNameDataPointBinding(string propertyName) { PropertyName = propertyName; }

        public string PropertyName { get; set; }

        public override object GetValue(object instance) =>
            instance == null ? null : TypeDescriptor.GetProperties(instance)[PropertyName]?.GetValue(instance);
    }

    public class DataPointBindingConverter : TypeConverter
    {
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType) => sourceType == typeof(string) || base.CanConvertFrom(context, sourceType);

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value) =>
            value is string name ? new PropertyNameDataPointBinding(name) : base.ConvertFrom(context, culture, value);
    }

    public abstract class ChartLegendSettings { }

    /// <summary>One legend item for the whole series.</summary>
    public class SeriesLegendSettings : ChartLegendSettings
    {
        public string Title { get; set; }
    }

    /// <summary>One legend item for each data point, titled through TitleBinding.</summary>
    public class DataPointLegendSettings : ChartLegendSettings
    {
        public DataPointBinding TitleBinding { get; set; }
    }
}
