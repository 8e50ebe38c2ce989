/*
 * Represents one IR reading, with its zero-based index within the owning SampleRow and a back
 * reference to that row. A static OpenAngle is shared by every spot.
 */
using System;
using System.Diagnostics;
using TELVORIX.PaveIR.PPM.SDK;

namespace TELVORIX.PaveIR.PPM.Logging
{
    /// <summary>
    /// Represents a sample spot float values
    /// </summary>
    [DebuggerDisplay("IR value = {_IRValue}")]
    public class SampleSpot : ISampleSpot, ICloneable, IDisposable
    {
        /// <summary>
        /// One value for all spots: it starts at 5.71 and is replaced from the log header by
        /// LogfileV5Bin.Read.
        /// </summary>
        private static double _OpenAngle = 5.71;
        private float _IRValue;
        private SampleRow _SampleRow;
        private int _Index;

        internal SampleSpot(SampleRow row, float irValue, int index)
        {
            _SampleRow = row;
            _IRValue = irValue;
            _Index = index;
        }

        public static double OpenAngle
        {
            get { return _OpenAngle; }
            set { _OpenAngle = value; }
        }

        #region ISampleSpot Members

        public ISampleRow SampleRow
        {
            get { return _SampleRow; }
        }

        public float IRValue
        {
            get { return _IRValue; }
        }

        public int Index { get { return _Index; } }

        #endregion

        #region ICloneable Members

        public object Clone()
        {
            // The clone points to the same row as the original.
            return new SampleSpot(_SampleRow, _IRValue, _Index);
        }

        #endregion

        #region IDisposable Members

        public void Dispose()
        {
            // After disposal, SampleRow returns null.
            _SampleRow = null;
        }

        #endregion
    }
}
