// Stand-in for Telerik UI for WPF, RadMap (Telerik.Windows.Controls.Map): the map control, its mini
// map, its visualization layer, shapes with extended data and their template views, clustering and
// items virtualization, as the callers use them. Compile-only (WPF does not run here): no tiles are drawn.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;

[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls.Map")]

namespace Telerik.Windows.Controls.Map
{
    /// <summary>The map: its items are the layers; the providers give the background.</summary>
    public class RadMap : ItemsControl
    {
        public static readonly DependencyProperty MouseWheelModeProperty = DependencyProperty.Register(nameof(MouseWheelMode),
            typeof(MouseWheelBehavior), typeof(RadMap), new PropertyMetadata(MouseWheelBehavior.ZoomToPoint));

        public static readonly DependencyProperty CenterProperty = DependencyProperty.Register(nameof(Center),
            typeof(Location), typeof(RadMap), new PropertyMetadata(Location.Empty));
        public static readonly DependencyProperty ZoomLevelProperty = DependencyProperty.Register(nameof(ZoomLevel),
            typeof(int), typeof(RadMap), new PropertyMetadata(1));
        public static readonly DependencyProperty MinZoomLevelProperty = DependencyProperty.Register(nameof(MinZoomLevel),
            typeof(int), typeof(RadMap), new PropertyMetadata(1));
        public static readonly DependencyProperty MaxZoomLevelProperty = DependencyProperty.Register(nameof(MaxZoomLevel),
            typeof(int), typeof(RadMap), new PropertyMetadata(20));
        public static readonly DependencyProperty ProviderProperty = DependencyProperty.Register(nameof(Provider),
            typeof(MapProviderBase), typeof(RadMap), new PropertyMetadata(null));
        public static readonly DependencyProperty MiniMapExpanderVisibilityProperty = DependencyProperty.Register(nameof(MiniMapExpanderVisibility),
            typeof(Visibility), typeof(RadMap), new PropertyMetadata(Visibility.Visible));

        public MouseWheelBehavior MouseWheelMode { get => (MouseWheelBehavior)GetValue(MouseWheelModeProperty); set => SetValue(MouseWheelModeProperty, value); }
        public Location Center { get => (Location)GetValue(CenterProperty); set => SetValue(CenterProperty, value); }
        public int ZoomLevel { get => (int)GetValue(ZoomLevelProperty); set => SetValue(ZoomLevelProperty, value); }
        public int MinZoomLevel { get => (int)GetValue(MinZoomLevelProperty); set => SetValue(MinZoomLevelProperty, value); }
        public int MaxZoomLevel { get => (int)GetValue(MaxZoomLevelProperty); set => SetValue(MaxZoomLevelProperty, value); }
        /// <summary>The single provider (the mini map's).</summary>
        public MapProviderBase Provider { get => (MapProviderBase)GetValue(ProviderProperty); set => SetValue(ProviderProperty, value); }
        /// <summary>Whether the built-in mini map and its expander show.</summary>
        public Visibility MiniMapExpanderVisibility { get => (Visibility)GetValue(MiniMapExpanderVisibilityProperty); set => SetValue(MiniMapExpanderVisibilityProperty, value); }
        public ObservableCollection<MapProviderBase> Providers { get; } = new ObservableCollection<MapProviderBase>();
        /// <summary>The area the control shows.</summary>
        public LocationRect LocationRect { get; set; }

        protected override void OnItemsChanged(NotifyCollectionChangedEventArgs e)
        {
            base.OnItemsChanged(e);
            foreach (var layer in Items.OfType<VisualizationLayer>())
                layer.MapControl = this;
        }

        public static readonly DependencyProperty DistanceUnitProperty = DependencyProperty.Register(nameof(DistanceUnit),
            typeof(DistanceUnit), typeof(RadMap), new PropertyMetadata(DistanceUnit.Kilometer));

        /// <summary>The unit of the scale.</summary>
        public DistanceUnit DistanceUnit { get => (DistanceUnit)GetValue(DistanceUnitProperty); set => SetValue(DistanceUnitProperty, value); }
    }

    /// <summary>A small map that follows the view of another map control.</summary>
    public class MiniMap : RadMap
    {
        public static readonly DependencyProperty MapControlProperty = DependencyProperty.Register(nameof(MapControl),
            typeof(RadMap), typeof(MiniMap), new PropertyMetadata(null));

        public RadMap MapControl { get => (RadMap)GetValue(MapControlProperty); set => SetValue(MapControlProperty, value); }
    }

    /// <summary>Places an element of a layer's item template at its geographic location.</summary>
    public class MapLayer
    {
        public static readonly DependencyProperty LocationProperty = DependencyProperty.RegisterAttached("Location",
            typeof(Location), typeof(MapLayer), new PropertyMetadata(Location.Empty));

        public static Location GetLocation(DependencyObject element) => (Location)element.GetValue(LocationProperty);
        public static void SetLocation(DependencyObject element, Location value) => element.SetValue(LocationProperty, value);
    }

    /// <summary>A polyline of an item template, drawn through its points with its shape fill.</summary>
    public class MapPolylineView : FrameworkElement
    {
        public static readonly DependencyProperty PointsProperty = DependencyProperty.Register(nameof(Points),
            typeof(LocationCollection), typeof(MapPolylineView), new PropertyMetadata(null));
        public static readonly DependencyProperty ShapeFillProperty = DependencyProperty.Register(nameof(ShapeFill),
            typeof(MapShapeFill), typeof(MapPolylineView), new PropertyMetadata(null));

        public LocationCollection Points { get => (LocationCollection)GetValue(PointsProperty); set => SetValue(PointsProperty, value); }
        public MapShapeFill ShapeFill { get => (MapShapeFill)GetValue(ShapeFillProperty); set => SetValue(ShapeFillProperty, value); }
    }

    /// <summary>A closed polygon of an item template.</summary>
    public class MapPolygonView : MapPolylineView { }

    public class VisualizationLayer : ItemsControl
    {
        public static readonly DependencyProperty ClusterItemTemplateProperty = DependencyProperty.Register(nameof(ClusterItemTemplate),
            typeof(DataTemplate), typeof(VisualizationLayer), new PropertyMetadata(null));

        public DataTemplate ClusterItemTemplate { get => (DataTemplate)GetValue(ClusterItemTemplateProperty); set => SetValue(ClusterItemTemplateProperty, value); }
        public RadMap MapControl { get; internal set; }

        public Location GetLocationFromInfo(MapObjectInfo info) => info.Location;

        /// <summary>The shapes of this layer whose bounds hold the location.</summary>
        public IEnumerable<object> GetItemsInLocation(Location location) =>
            Items.OfType<MapShapeData>().Where(shape => shape.GeoBounds.Contains(location)).Cast<object>().ToList();

        /// <summary>Places the item anew after its location changed.</summary>
        public void ArrangeItem(object item) => InvalidateArrange();

        protected override void OnItemsChanged(NotifyCollectionChangedEventArgs e)
        {
            base.OnItemsChanged(e);
            if (e.NewItems != null)
                foreach (var provider in e.NewItems.OfType<ExtendedDataProvider>())
                    provider.Layer = this;
        }

        public static readonly DependencyProperty VirtualizationSourceProperty = DependencyProperty.Register(nameof(VirtualizationSource),
            typeof(IMapItemsVirtualizationSource), typeof(VisualizationLayer), new PropertyMetadata(null));
        public static readonly DependencyProperty ShapeFillProperty = DependencyProperty.Register(nameof(ShapeFill),
            typeof(MapShapeFill), typeof(VisualizationLayer), new PropertyMetadata(null));
        public static readonly DependencyProperty ClusteringEnabledProperty = DependencyProperty.Register(nameof(ClusteringEnabled),
            typeof(bool), typeof(VisualizationLayer), new PropertyMetadata(false));
        public static readonly DependencyProperty ClusterGeneratorProperty = DependencyProperty.Register(nameof(ClusterGenerator),
            typeof(IClusterGenerator), typeof(VisualizationLayer), new PropertyMetadata(null));

        /// <summary>With ZoomLevelGridList, asks this source for the items of each visible region in place of ItemsSource.</summary>
        public IMapItemsVirtualizationSource VirtualizationSource { get => (IMapItemsVirtualizationSource)GetValue(VirtualizationSourceProperty); set => SetValue(VirtualizationSourceProperty, value); }
        /// <summary>The map's division for virtualization: one grid from each MinZoom up to the next.</summary>
        public ZoomLevelGridCollection ZoomLevelGridList { get; } = new ZoomLevelGridCollection();
        /// <summary>The fill and stroke of the shape data that has no shape fill of its own.</summary>
        public MapShapeFill ShapeFill { get => (MapShapeFill)GetValue(ShapeFillProperty); set => SetValue(ShapeFillProperty, value); }
        public bool ClusteringEnabled { get => (bool)GetValue(ClusteringEnabledProperty); set => SetValue(ClusteringEnabledProperty, value); }
        public IClusterGenerator ClusterGenerator { get => (IClusterGenerator)GetValue(ClusterGeneratorProperty); set => SetValue(ClusterGeneratorProperty, value); }
    }

    public class MapShapeFill
    {
        public Brush Fill { get; set; }
        public Brush Stroke { get; set; }
        public double StrokeThickness { get; set; }
    }

    public abstract class MapShapeData
    {
        public MapShapeFill ShapeFill { get; set; }
        public ExtendedData ExtendedData { get; set; }
        public abstract LocationRect GeoBounds { get; }
        public Size GeoSize => GeoBounds.GeoSize;

        internal static LocationRect Bounds(IList<Location> points) =>
            points == null || points.Count == 0 ? default(LocationRect)
            : new LocationRect(new Location(points.Max(p => p.Latitude), points.Min(p => p.Longitude)), new Location(points.Min(p => p.Latitude), points.Max(p => p.Longitude)));
    }

    public class PolylineData : MapShapeData
    {
        public LocationCollection Points { get; set; }
        public override LocationRect GeoBounds => Bounds(Points);
    }

    public class PolygonData : MapShapeData
    {
        public LocationCollection Points { get; set; }
        public override LocationRect GeoBounds => Bounds(Points);
    }

    /// <summary>A rectangle from its north-west corner; Width in degrees of longitude, Height in degrees of latitude.</summary>
    public class RectangleData : MapShapeData
    {
        public Location Location { get; set; }
        public double Width { get; set; }
        public double Height { get; set; }
        public override LocationRect GeoBounds => new LocationRect(Location, new Location(Location.Latitude - Height, Location.Longitude + Width));
    }

    /// <summary>The named, typed properties that extended data may hold.</summary>
    public class ExtendedPropertySet
    {
        internal readonly Dictionary<string, (string DisplayName, Type Type, object Default)> Properties = new Dictionary<string, (string, Type, object)>();

        public void RegisterProperty(string name, string displayName, Type type, object defaultValue) => Properties[name] = (displayName, type, defaultValue);
    }

    public class ExtendedData
    {
        private readonly ExtendedPropertySet _set;
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>();

        public ExtendedData(ExtendedPropertySet propertySet) { _set = propertySet; }

        public object GetValue(string name) => _values.TryGetValue(name, out var value) ? value : Registered(name).Default;

        public void SetValue(string name, object value)
        {
            var type = Registered(name).Type;
            if (value != null && !type.IsInstanceOfType(value))
                throw new ArgumentException($"The value of '{name}' must be a {type.Name}.", nameof(value));
            _values[name] = value;
        }

        private (string DisplayName, Type Type, object Default) Registered(string name) =>
            _set.Properties.TryGetValue(name, out var property) ? property : throw new ArgumentException($"'{name}' is not a registered property.", nameof(name));
    }

    /// <summary>Base of view-models shown on a layer: it knows its layer and tells of changes.</summary>
    public class ExtendedDataProvider : INotifyPropertyChanged
    {
        private VisualizationLayer _layer;

        public event PropertyChangedEventHandler PropertyChanged;

        public VisualizationLayer Layer
        {
            get => _layer;
            set { _layer = value; Arrange(); }
        }

        public ExtendedData ExtendedData { get; set; }
        public DataTemplate ToolTipTemplate { get; set; }

        protected virtual void Arrange() { }

        protected void OnPropertyChanged(string propertyName) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }

    public class MapObjectInfo
    {
        public MapObjectInfo(object item, Location location) { Item = item; Location = location; }
        public object Item { get; }
        public Location Location { get; }
    }

    public enum ClusterState { Collapsed, Expanded }

    public class ClusterData
    {
        public Location Location { get; set; }
        public ClusterState ClusterState { get; set; }
        public bool HideExpanded { get; set; }
    }

    public interface IClusterGenerator
    {
        bool IsItemInClusterRegion(ClusterData cluster, MapObjectInfo info, int zoomLevel);
    }

    /// <summary>Puts items that lie within CloseDistance degrees (per zoom level, from 1) of a cluster into it.</summary>
    public class DefaultClusterGenerator : IClusterGenerator
    {
        /// <summary>Forty screen pixels in degrees at each zoom level 1 to 20 (256-pixel tiles).</summary>
        public double[] CloseDistance { get; } = Enumerable.Range(1, 20).Select(zoom => 40 * 360.0 / (256 * Math.Pow(2, zoom))).ToArray();
        public VisualizationLayer Layer { get; set; }

        public virtual bool IsItemInClusterRegion(ClusterData cluster, MapObjectInfo info, int zoomLevel)
        {
            if (zoomLevel < 1 || zoomLevel > CloseDistance.Length)
                return false;
            var location = info.Location;
            return Math.Abs(cluster.Location.Latitude - location.Latitude) < CloseDistance[zoomLevel - 1]
                && Math.Abs(cluster.Location.Longitude - location.Longitude) < CloseDistance[zoomLevel - 1];
        }
    }

    public interface IMapItemsVirtualizationSource
    {
        void MapItemsRequest(object sender, MapItemsRequestEventArgs eventArgs);
    }

    public class MapItemsRequestEventArgs : EventArgs
    {
        public MapItemsRequestEventArgs(LocationRect region, double minZoom) { Region = region; MinZoom = minZoom; }
        public LocationRect Region { get; }
        public double MinZoom { get; }
        /// <summary>The items the source handed back.</summary>
        public IEnumerable<object> Items { get; private set; }

        /// <summary>
        /// This stub only stores the items for the caller to read back, and the layer never shows
        /// them, unlike Telerik, where completing the request hands the items to the layer for its
        /// region.
        /// </summary>
        public void CompleteItemsRequest(IEnumerable<object> items) => Items = items;
    }

    /// <summary>One division of the map for items virtualization, from its minimum zoom level.</summary>
    public class ZoomLevelGrid : DependencyObject
    {
        public int MinZoom { get; set; }
    }

    public class ZoomLevelGridCollection : ObservableCollection<ZoomLevelGrid> { }
}
