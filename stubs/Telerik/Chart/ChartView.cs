// Stand-in for Telerik UI for WPF, ChartView (assembly Telerik.Windows.Controls.Chart): the cartesian
// and pie charts, the linear axis, the scatter-line series and legend settings the views use.
// Compile-only (WPF does not run here): nothing is plotted.
using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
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
    }

    public class RadPieChart : Control { }
}

namespace Telerik.Windows.Controls.ChartView
{
    public abstract class CartesianAxis : Control
    {
        public static readonly DependencyProperty TitleProperty =
            DependencyProperty.Register(nameof(Title), typeof(object), typeof(CartesianAxis), new PropertyMetadata(null));

        public object Title { get => GetValue(TitleProperty); set => SetValue(TitleProperty, value); }
    }

    public class LinearAxis : CartesianAxis
    {
        private double _actualMajorStep;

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
    }

    public abstract class CartesianSeries : Control
    {
        public static readonly DependencyProperty ItemsSourceProperty =
            DependencyProperty.Register(nameof(ItemsSource), typeof(IEnumerable), typeof(CartesianSeries), new PropertyMetadata(null));

        public IEnumerable ItemsSource { get => (IEnumerable)GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }
    }

    public class ScatterLineSeries : CartesianSeries
    {
        public DataPointBinding XValueBinding { get; set; }
        public DataPointBinding YValueBinding { get; set; }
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

    public class SeriesLegendSettings
    {
        public string Title { get; set; }
    }
}
