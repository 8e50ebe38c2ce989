// Stand-in for Telerik UI for WPF, RadMap (Telerik.Windows.Controls.Map): the map control, its
// visualization layer, shapes with extended data, clustering and items virtualization, as the callers
// use them. Compile-only (WPF does not run here): no tiles are drawn.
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

        public MouseWheelBehavior MouseWheelMode { get => (MouseWheelBehavior)GetValue(MouseWheelModeProperty); set => SetValue(MouseWheelModeProperty, value); }
        public ObservableCollection<MapProviderBase> Providers { get; } = new ObservableCollection<MapProviderBase>();
        /// <summary>The area the control shows.</summary>
        public LocationRect LocationRect { get; set; }

        protected override void OnItemsChanged(NotifyCollectionChangedEventArgs e)
        {
            base.OnItemsChanged(e);
            foreach (var layer in Items.OfType<VisualizationLayer>())
                layer.MapControl = this;
        }
    }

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

        public void CompleteItemsRequest(IEnumerable<object> items) => Items = items;
    }
}
