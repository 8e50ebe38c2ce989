using System;
using System.Collections.Generic;


namespace TELVORIX.PaveIR.PPM.SDK.Data
{
    public class ProfileMarker
    {
        /// <summary>
        /// Sorts markers by StartDistance only, so markers with equal starts keep no defined order
        /// between them.
        /// </summary>
        public static IComparer<ProfileMarker> getComparer() { return new OrderComparer(); }
        private class OrderComparer : IComparer<ProfileMarker>
        {
            #region IComparer<ProfileMarker> Members

            public int Compare(ProfileMarker x, ProfileMarker y)
            {
                return x.StartDistance.CompareTo(y.StartDistance);
            }

            #endregion
        }

        private ProfileMarkerType markerType;
        /// <summary>
        /// type of the marker as given in the constructor
        /// </summary>
        public ProfileMarkerType MarkerType { get { return this.markerType; } }

        private int firstSensorIndex;
        /// <summary>
        /// index of sensorevent before the first affected row of the marker
        /// </summary>
        public int FirstSensorIndex { get { return firstSensorIndex; } }

        private int lastSensorIndex;
        /// <summary>
        /// index of sensorevent after the last affected row of the marker
        /// </summary>
        public int LastSensorIndex { get { return lastSensorIndex; } }

        private double startDistance;
        /// <summary>
        /// distance where the marker starts / distance of first row of marker
        /// </summary>
        public double StartDistance { get { return startDistance; } }

        private double endDistance;
        /// <summary>
        /// distance where the marker ends / distance of last row of marker
        /// </summary>
        public double EndDistance { get { return endDistance; } }

        /// <summary>
        /// index used to seperate markers of same type. Index out of range (e.g. -1) means: no own numbering necessary
        /// </summary>
        public int Index{ get; set; }

        /// <summary>
        /// markercomment. not needed to be set
        /// </summary>
        public String Comment { get; set; }

        /// <summary>
        /// Stores the values as given, without checking that start is at most end or that the
        /// sensor indices are ordered.
        /// </summary>
        public ProfileMarker(ProfileMarkerType type, double startDistance, double endDistance, int firstSensor, int lastSensor)
        {
            markerType = type;
            this.startDistance = startDistance;
            this.endDistance = endDistance;
            this.firstSensorIndex = firstSensor;
            this.lastSensorIndex = lastSensor;
        }

    }

}
