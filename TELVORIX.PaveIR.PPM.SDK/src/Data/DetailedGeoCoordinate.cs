/*
 * Adds a satellite count and a signal-quality value, set once in the constructor, to a geographic
 * coordinate.
 */
using System.Device.Location;

namespace TELVORIX.PaveIR.PPM.SDK.Data
{
    public class DetailedGeoCoordinate : GeoCoordinate
    {
        private int numberOfSatellites;
        private double quality;

        public int NumberOfSatellites
        {
            get { return numberOfSatellites; }
        }

        public double SignalQuality
        {
            get { return quality; }
        }

        /// <summary>
        /// The first three values go unchanged to the base coordinate.
        /// </summary>
        public DetailedGeoCoordinate(double lat, double lng, double alt, int satCount, double quality)
            :base(lat, lng, alt)
        {
            this.numberOfSatellites = satCount;
            this.quality = quality;
        }
    }
}
