using System;

namespace TELVORIX.PaveIR.PPM.SDK.Data
{
    /// <summary>
    /// Represents a paver stop.
    /// </summary>
    public class PaverStop
    {
        private double distance;

        private TimeSpan duration;

        /// <summary>
        /// Gets the duration of the detected paver stop.
        /// </summary>
        public TimeSpan Duration
        {
            get { return duration; }
        }

        /// <summary>
        /// Gets the distance where the paver stops.
        /// </summary>
        public double Distance
        {
            get { return distance; }
        }

        /// <summary>
        /// Constructs a new paver stop with the specified parameters.
        /// </summary>
        /// <param name="distance">the distance at which the paver stops</param>
        /// <param name="duration">how long did the paver stop</param>
        public PaverStop(double distance, TimeSpan duration)
        {
            // Values are stored as given and never change afterwards; no range check is made on
            // distance or duration.
            this.distance = distance;
            this.duration = duration;
        }

    }
}
