// Stand-in for DotSpatial.Positioning: latitude/longitude positions, the great-circle distance
// between two of them (haversine on a sphere of the earth's mean radius) and distances in units.
using System;

namespace DotSpatial.Positioning
{
    public enum DistanceUnit { Meters, Kilometers, Feet, StatuteMiles }

    public struct Latitude
    {
        public Latitude(double decimalDegrees) { DecimalDegrees = decimalDegrees; }
        public double DecimalDegrees { get; }
    }

    public struct Longitude
    {
        public Longitude(double decimalDegrees) { DecimalDegrees = decimalDegrees; }
        public double DecimalDegrees { get; }
    }

    public struct Position
    {
        /// <summary>Mean earth radius (IUGG), in metres.</summary>
        private const double EarthRadius = 6371008.8;

        public Position(Latitude latitude, Longitude longitude) { Latitude = latitude; Longitude = longitude; }

        public Latitude Latitude { get; }
        public Longitude Longitude { get; }

        public Distance DistanceTo(Position destination) => DistanceTo(this, destination);

        public static Distance DistanceTo(Position start, Position end)
        {
            double Rad(double degrees) => degrees * Math.PI / 180;
            var dLat = Rad(end.Latitude.DecimalDegrees - start.Latitude.DecimalDegrees);
            var dLon = Rad(end.Longitude.DecimalDegrees - start.Longitude.DecimalDegrees);
            var h = Math.Pow(Math.Sin(dLat / 2), 2)
                    + Math.Cos(Rad(start.Latitude.DecimalDegrees)) * Math.Cos(Rad(end.Latitude.DecimalDegrees)) * Math.Pow(Math.Sin(dLon / 2), 2);
            return new Distance(2 * EarthRadius * Math.Asin(Math.Min(1, Math.Sqrt(h))), DistanceUnit.Meters);
        }
    }

    /// <summary>A length in a unit; the default value is zero metres.</summary>
    public struct Distance : IFormattable
    {
        public Distance(double value, DistanceUnit units) { Value = value; Units = units; }

        public double Value { get; }
        public DistanceUnit Units { get; }

        private static double MetersPer(DistanceUnit unit)
        {
            switch (unit)
            {
                case DistanceUnit.Meters: return 1;
                case DistanceUnit.Kilometers: return 1000;
                case DistanceUnit.Feet: return 0.3048;
                case DistanceUnit.StatuteMiles: return 1609.344;
                default: throw new ArgumentOutOfRangeException(nameof(unit));
            }
        }

        public Distance ToUnitType(DistanceUnit unit) => new Distance(Value * MetersPer(Units) / MetersPer(unit), unit);
        public Distance ToMeters() => ToUnitType(DistanceUnit.Meters);
        public Distance ToKilometers() => ToUnitType(DistanceUnit.Kilometers);
        public Distance ToFeet() => ToUnitType(DistanceUnit.Feet);
        public Distance ToStatuteMiles() => ToUnitType(DistanceUnit.StatuteMiles);

        /// <summary>The sum, in the unit of the first.</summary>
        public static Distance operator +(Distance a, Distance b) => new Distance(a.Value + b.ToUnitType(a.Units).Value, a.Units);

        /// <summary>The number alone, formatted; the caller adds the unit's name.</summary>
        public string ToString(string format, IFormatProvider formatProvider) => Value.ToString(format, formatProvider);
        public override string ToString() => Value.ToString();
    }
}
