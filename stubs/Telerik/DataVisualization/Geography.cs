// Stand-in for Telerik UI for WPF, RadMap geography (Telerik.Windows.Controls.Map): Location,
// LocationCollection, LocationRect and the map-wide enums and settings the callers use.
using System;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Windows;

namespace Telerik.Windows.Controls.Map
{
    public enum MouseWheelBehavior { None, Zoom, ZoomToPoint }

    public enum DistanceUnit { Kilometer, Mile }

    public static class ProtocolHelper
    {
        /// <summary>Whether map services are asked over https.</summary>
        public static bool UseHttpsScheme { get; set; }
    }

    /// <summary>A geographic point (degrees); the default value is empty.</summary>
    public struct Location : IEquatable<Location>
    {
        private readonly bool _set;
        private double _latitude, _longitude;

        public Location(double latitude, double longitude) { _latitude = latitude; _longitude = longitude; _set = true; }

        public static Location Empty => default(Location);
        public bool IsEmpty => !_set;
        public double Latitude { get => _latitude; set => _latitude = value; }
        public double Longitude { get => _longitude; set => _longitude = value; }

        /// <summary>Reads "latitude,longitude" as written with the given culture.</summary>
        public static Location Parse(string source, IFormatProvider provider)
        {
            var parts = source.Split(',');
            if (parts.Length != 2)
                throw new FormatException("A location is written as latitude,longitude.");
            return new Location(double.Parse(parts[0], NumberStyles.Float, provider), double.Parse(parts[1], NumberStyles.Float, provider));
        }

        /// <summary>The location under a point of the map control, linear within its viewport.</summary>
        public static Location GetCoordinates(RadMap map, Point point)
        {
            // This stub maps the point linearly between the viewport's north and south edges and
            // between its west and east edges, and gives Empty for an empty viewport or an unsized
            // control, whereas the Telerik map converts through its Mercator projection, so
            // latitudes away from the viewport's middle differ from what the real control returns.
            var view = map.LocationRect;
            if (view.IsEmpty || map.ActualWidth <= 0 || map.ActualHeight <= 0)
                return Empty;
            return new Location(view.North - point.Y / map.ActualHeight * (view.North - view.South),
                                view.West + point.X / map.ActualWidth * (view.East - view.West));
        }

        /// <summary>The point of the map control that shows this location.</summary>
        public Point GetPoint(RadMap map)
        {
            // As with GetCoordinates, this stub places the location linearly within the viewport
            // and gives a NaN point for an empty or flat viewport, whereas the Telerik map goes
            // through its Mercator projection.
            var view = map.LocationRect;
            if (view.IsEmpty || view.North == view.South || view.East == view.West)
                return new Point(double.NaN, double.NaN);
            return new Point((Longitude - view.West) / (view.East - view.West) * map.ActualWidth,
                             (view.North - Latitude) / (view.North - view.South) * map.ActualHeight);
        }

        public bool Equals(Location other) => _set == other._set && _latitude.Equals(other._latitude) && _longitude.Equals(other._longitude);
        public override bool Equals(object obj) => obj is Location other && Equals(other);
        public override int GetHashCode() => _set ? _latitude.GetHashCode() * 397 ^ _longitude.GetHashCode() : 0;
        public static bool operator ==(Location a, Location b) => a.Equals(b);
        public static bool operator !=(Location a, Location b) => !a.Equals(b);
        public override string ToString() => string.Format(CultureInfo.CurrentCulture, "{0},{1}", _latitude, _longitude);
    }

    public class LocationCollection : ObservableCollection<Location> { }

    /// <summary>A rectangle of latitudes and longitudes; the default value is empty.</summary>
    public struct LocationRect
    {
        private readonly bool _set;

        public LocationRect(Location first, Location second)
        {
            North = Math.Max(first.Latitude, second.Latitude);
            South = Math.Min(first.Latitude, second.Latitude);
            West = Math.Min(first.Longitude, second.Longitude);
            East = Math.Max(first.Longitude, second.Longitude);
            _set = true;
        }

        public bool IsEmpty => !_set;
        public double North { get; }
        public double South { get; }
        public double West { get; }
        public double East { get; }
        public Location Northwest => new Location(North, West);
        public Location Northeast => new Location(North, East);
        public Location Southwest => new Location(South, West);
        public Location Southeast => new Location(South, East);
        public Location Center => new Location((North + South) / 2, (West + East) / 2);
        /// <summary>Width in degrees of longitude, height in degrees of latitude.</summary>
        public Size GeoSize => _set ? new Size(East - West, North - South) : Size.Empty;

        public bool Intersect(LocationRect other) =>
            _set && other._set && West <= other.East && other.West <= East && South <= other.North && other.South <= North;

        public bool Contains(Location location) =>
            _set && !location.IsEmpty && location.Latitude >= South && location.Latitude <= North && location.Longitude >= West && location.Longitude <= East;
    }
}
