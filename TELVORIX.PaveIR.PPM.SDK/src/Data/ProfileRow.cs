/*
 * Holds one recorded row: its thermal spots plus location, time stamp, distance, speed, left and
 * right screed values and TM data. The constructor links every spot back to this row. After
 * construction only TMData can be changed.
 */
using System;
using System.Device.Location;

namespace TELVORIX.PaveIR.PPM.SDK.Data
{
    public class ProfileRow
    {
        #region Fields

        private ThermalSpot[] spots;

        private GeoCoordinate location;
        private double speed;
        private double distance;
        private double varioScreedLeft;
        private double varioScreedRight;
        private DateTime timeStamp;
        private TMData tmData;
        #endregion
        #region Access
        /// <summary>
        /// Returns the same array that was passed to the constructor, so callers share and can
        /// alter its elements.
        /// </summary>
        public ThermalSpot[] Spots
        {
            get
            {
                return spots;
            }
        }

        public GeoCoordinate Location
        {
            get
            {
                return location;
            }
        }
        public double Speed
        {
            get
            {
                return speed;
            }
        }

        public double Distance
        {
            get
            {
                return distance;
            }
        }
        public double VarioScreedLeft
        {
            get
            {
                return varioScreedLeft;
            }
        }
        public double VarioScreedRight
        {
            get
            {
                return varioScreedRight;
            }
        }
        public DateTime TimeStamp
        {
            get
            {
                return timeStamp;
            }
        }

        /// <summary>
        /// The only writable member; it may hold null, since the constructor stores whatever it is
        /// given.
        /// </summary>
        public TMData TMData
        {
            get
            {
                return tmData;
            }
            set
            {
                tmData = value;
            }
        }

        #endregion
        public ProfileRow(ThermalSpot[] spots, GeoCoordinate location, DateTime timeStamp, double distance,
            double speed, double varioScreedLeft, double varioScreedRight, TMData tmData)
        {
            this.spots = spots;
            // A null spots array throws here, because foreach cannot enumerate null; each spot is
            // pointed back to this row.
            foreach (ThermalSpot s in spots)
            {
                s.SetParentRow(this);
            }


            // A null location is replaced with GeoCoordinate.Unknown, so Location never returns
            // null.
            if (location == null)
            {
                this.location = GeoCoordinate.Unknown;
            }
            else
            {
                this.location = location;
            }
            this.speed = speed;
            this.distance = distance;
            this.timeStamp = timeStamp;
            this.varioScreedLeft = varioScreedLeft;
            this.varioScreedRight = varioScreedRight;

            this.tmData = tmData;
        }
    }
}
