/*
 * Records whether the sensor at a fixed index is shown; visibility starts as true and is the only
 * part that can change. Clone builds a separate instance that copies both the index and the
 * current visibility, so toggling the copy leaves the original as it was.
 */
using System;

namespace TELVORIX.PaveIR.PPM.SDK
{
    [System.Diagnostics.DebuggerDisplay("Visible = {Visible}")]
    public class DisplayedSensor : ICloneable
    {
        #region Fields
        private int _Index;
        private bool _Visible = true;
        #endregion

        #region Access
        public int Index { get { return _Index; } }

        public bool Visible { get { return _Visible; } set { _Visible = value; } }
        #endregion

        public DisplayedSensor(int index)
        {
            _Index = index;
        }

        #region ICloneable Members

        public object Clone()
        {
            return new DisplayedSensor(this._Index) { Visible = this._Visible };
        }

        #endregion
    }
}
