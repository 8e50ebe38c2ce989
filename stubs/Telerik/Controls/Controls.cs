// Stand-in for Telerik UI for WPF, assembly Telerik.Windows.Controls: the base event args, RadButton,
// RadBusyIndicator, RadLegend and the image export the views call. Compile-only (WPF does not run here).
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;
using System.Windows.Media.Imaging;

[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")]
[assembly: XmlnsPrefix("http://schemas.telerik.com/2008/xaml/presentation", "telerik")]

namespace Telerik.Windows
{
    public class RadRoutedEventArgs : RoutedEventArgs
    {
        public RadRoutedEventArgs() { }
        public RadRoutedEventArgs(RoutedEvent routedEvent, object source) : base(routedEvent, source) { }
    }
}

namespace Telerik.Windows.Controls
{
    public class RadButton : Button { }

    public class RadBusyIndicator : ContentControl
    {
        public static readonly DependencyProperty IsBusyProperty =
            DependencyProperty.Register(nameof(IsBusy), typeof(bool), typeof(RadBusyIndicator), new PropertyMetadata(false));
        public static readonly DependencyProperty BusyContentProperty =
            DependencyProperty.Register(nameof(BusyContent), typeof(object), typeof(RadBusyIndicator), new PropertyMetadata(null));

        public bool IsBusy { get => (bool)GetValue(IsBusyProperty); set => SetValue(IsBusyProperty, value); }
        public object BusyContent { get => GetValue(BusyContentProperty); set => SetValue(BusyContentProperty, value); }
        /// <summary>Name of the busy animation (the views give it as text).</summary>
        public string AnimationStyle { get; set; }
    }

    /// <summary>Lists the legend items a chart gives (bound to the chart's LegendItems).</summary>
    public class RadLegend : Control
    {
        public static readonly DependencyProperty ItemsProperty =
            DependencyProperty.Register(nameof(Items), typeof(System.Collections.IEnumerable), typeof(RadLegend), new PropertyMetadata(null));

        public System.Collections.IEnumerable Items { get => (System.Collections.IEnumerable)GetValue(ItemsProperty); set => SetValue(ItemsProperty, value); }
    }
}

namespace Telerik.Windows.Media.Imaging
{
    /// <summary>Saves what an element shows as an image, encoded by the given encoder.</summary>
    public static class ExportExtensions
    {
        public static void ExportToImage(this FrameworkElement element, Stream stream, BitmapEncoder encoder)
        {
            var width = (int)System.Math.Ceiling(element.ActualWidth);
            var height = (int)System.Math.Ceiling(element.ActualHeight);
            var bitmap = new RenderTargetBitmap(System.Math.Max(width, 1), System.Math.Max(height, 1), 96, 96, PixelFormats.Pbgra32);
            bitmap.Render(element);
            encoder.Frames.Add(BitmapFrame.Create(bitmap));
            encoder.Save(stream);
        }

        public static void ExportToImage(this FrameworkElement element, string fileName, BitmapEncoder encoder)
        {
            using (var stream = File.Create(fileName))
                element.ExportToImage(stream, encoder);
        }
    }
}
