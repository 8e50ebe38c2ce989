using System;
using System.Device.Location;
using TELVORIX.PaveIR.PPM.SDK;

namespace TELVORIX.PaveIR.PPM.SDK.Data
{
    /// <summary>
    /// Provides a representation of a thermal spot with its properties like location and temperature
    /// </summary>
    public class ThermalSpot : ICloneable
    {
        /// <summary>
        /// the measured temperature of the thermal spot
        /// </summary>
        private double temperature;

        /// <summary>
        /// the gps location where the spot was measured at
        /// </summary>
        private GeoCoordinate location;

        /// <summary>
        /// the sensor index
        /// </summary>
        private int sensorIndex;

        /// <summary>
        /// The profile row wich corresponds to this thermal spot
        /// </summary>
        private ProfileRow parentRow;

        /// <summary>
        /// Gets the measured temperature of the thermal spot
        /// </summary>
        public double Temperature
        {
            get { return temperature; }
        }

        /// <summary>
        /// Gets the gps location where the spot was measured at
        /// </summary>
        public GeoCoordinate Location
        {
            get { return location; }
        }

        /// <summary>
        /// Gets the sensorIndex
        /// </summary>
        public int SensorIndex
        {
            get { return sensorIndex; }
        }

        /// <summary>
        /// Gets the profile row wich corresponds to this thermal spot
        /// </summary>
        public ProfileRow ParentRow
        {
            get { return this.parentRow; }
        }

        /// <summary>
        /// Constructs a new thermal spot with the specified parameters
        /// </summary>
        /// <param name="sensorIndex">index of the sensor</param>
        /// <param name="temperature">temperature of the measurement</param>
        /// <param name="location">GPS-location the measurement was taken at</param>
        public ThermalSpot(int sensorIndex, double temperature, GeoCoordinate location = null)
        {
            // The parent row starts unset and stays null until SetParentRow is called.
            this.sensorIndex = sensorIndex;
            this.temperature = temperature;
            if (location == null)
            {
                // A missing location is stored as GeoCoordinate.Unknown, so Location is never null
                // and callers can test IsUnknown instead of checking for null.
                this.location = GeoCoordinate.Unknown;
            }
            else
            {
                this.location = location;
            }
        }
        /// <summary>
        /// set the parent profile row which the measured temperatur
        /// belongs to.
        /// </summary>
        /// <param name="row">the parent row</param>
        public void SetParentRow(ProfileRow row)
        {
            // The row is not told about this spot; keeping both sides consistent is up to the
            // caller.
            this.parentRow = row;
        }
        /// <summary>
        /// Creates a copy of the specified thermal spot
        /// </summary>
        /// <returns></returns>
        public object Clone()
        {
            // The copy shares the same GeoCoordinate and the same parent row as the source; only
            // the spot object itself is new.
            return new ThermalSpot(this.sensorIndex, this.temperature, this.location) { parentRow = this.parentRow };
        }

    }
}
