/*
 * Event arguments holding only a settable Handled flag, which a subscriber sets once it has
 * processed the event.
 */
using System;

namespace TELVORIX.PaveIR.PPM.Logging.CustomStreamingEventArgs
{
    public class ImplausibleDataEventArgs : EventArgs
    {
        #region Member

        private bool _Handled;

        #endregion

        #region Properties

        public bool Handled
        {
            get { return _Handled; }
            set { _Handled = value; }
        }

        #endregion
    }
}
