// Stand-in for System.Device.Location.GeoCoordinate of the .NET Framework's System.Device assembly
// (absent in Mono): only the members the TELVORIX parts use, written from their callers.
using System.Globalization;

namespace System.Device.Location
{
    /// <summary>A geographic position in degrees (WGS84) with an optional altitude in metres.</summary>
    public class GeoCoordinate : IEquatable<GeoCoordinate>
    {
        /// <summary>Mean earth radius in metres, used by <see cref="GetDistanceTo"/>.</summary>
        private const double EarthRadius = 6371008.8;

        /// <summary>A position with no known latitude or longitude.</summary>
        public static readonly GeoCoordinate Unknown = new GeoCoordinate();

        private double latitude = double.NaN;
        private double longitude = double.NaN;

        public GeoCoordinate() { Altitude = double.NaN; }

        public GeoCoordinate(double latitude, double longitude) : this(latitude, longitude, double.NaN) { }

        public GeoCoordinate(double latitude, double longitude, double altitude)
        {
            Latitude = latitude;
            Longitude = longitude;
            Altitude = altitude;
        }

        /// <summary>Degrees north, -90 to 90.</summary>
        public double Latitude
        {
            get { return latitude; }
            set
            {
                if (value > 90.0 || value < -90.0) throw new ArgumentOutOfRangeException(nameof(Latitude), "Latitude must be between -90 and 90 degrees.");
                latitude = value;
            }
        }

        /// <summary>Degrees east, -180 to 180.</summary>
        public double Longitude
        {
            get { return longitude; }
            set
            {
                if (value > 180.0 || value < -180.0) throw new ArgumentOutOfRangeException(nameof(Longitude), "Longitude must be between -180 and 180 degrees.");
                longitude = value;
            }
        }

        /// <summary>Metres; NaN when not known.</summary>
        public double Altitude { get; set; }

        public bool IsUnknown { get { return Equals(Unknown); } }

        /// <summary>Great-circle distance in metres (haversine formula on the mean earth radius).</summary>
        public double GetDistanceTo(GeoCoordinate other)
        {
            if (other == null || double.IsNaN(latitude) || double.IsNaN(longitude) || double.IsNaN(other.latitude) || double.IsNaN(other.longitude))
                throw new ArgumentException("Both positions need a latitude and a longitude.");
            double la1 = latitude * Math.PI / 180.0, la2 = other.latitude * Math.PI / 180.0;
            double dLa = la2 - la1, dLo = (other.longitude - longitude) * Math.PI / 180.0;
            double h = Math.Sin(dLa / 2) * Math.Sin(dLa / 2) + Math.Cos(la1) * Math.Cos(la2) * Math.Sin(dLo / 2) * Math.Sin(dLo / 2);
            return 2.0 * EarthRadius * Math.Atan2(Math.Sqrt(h), Math.Sqrt(1.0 - h));
        }

        /// <summary>Two positions are equal when latitude and longitude are (NaN equals NaN, so Unknown equals Unknown).</summary>
        public bool Equals(GeoCoordinate other)
        {
            if (ReferenceEquals(other, null)) return false;
            return latitude.Equals(other.latitude) && longitude.Equals(other.longitude);
        }

        public override bool Equals(object obj) { return Equals(obj as GeoCoordinate); }

        public override int GetHashCode() { return latitude.GetHashCode() ^ longitude.GetHashCode(); }

        public static bool operator ==(GeoCoordinate left, GeoCoordinate right)
        {
            if (ReferenceEquals(left, null)) return ReferenceEquals(right, null);
            return left.Equals(right);
        }

        public static bool operator !=(GeoCoordinate left, GeoCoordinate right) { return !(left == right); }

        public override string ToString()
        {
            if (IsUnknown) return "Unknown";
            return latitude.ToString("G", CultureInfo.InvariantCulture) + ", " + longitude.ToString("G", CultureInfo.InvariantCulture);
        }
    }
}
