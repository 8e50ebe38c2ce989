/*
 * Wraps a distance array and a speed array for speed analysis. The constructor stores both
 * references as given, without copying them or checking that their lengths match, so the caller
 * and every reader share the same arrays.
 */
using System;

namespace TELVORIX.PaveIR.PPM.SDK.Modules.Data
{
    public class SpeedData
    {
        #region constructor
        /// <summary>
        /// A null array is accepted here and only shows up when a reader uses it.
        /// </summary>
        public SpeedData(Double[] distances, Double[] speeds)
        {
            _distances = distances;
            _speeds = speeds;
        }
        #endregion

        #region fields
        private double[] _distances;
        private double[] _speeds;
        #endregion

        #region access
        /// <summary>
        /// meters as offset from project start
        /// </summary>
        public Double[] Distances
        {
            get
            {
                return _distances;
            }
        }

        /// <summary>
        /// meters per seconds
        /// </summary>
        public Double[] Speeds
        {
            get
            {
                return _speeds;
            }
        }
        #endregion
    }
}
