/*
 * Event arguments that carry a read-only distance correction factor to a subscriber. The
 * subscriber answers through UseDistanceCorrection and signals completion with Handled, which
 * LogfileV5Bin.Read polls before going on.
 */
using System;

namespace TELVORIX.PaveIR.PPM.Logging.CustomStreamingEventArgs
{
    public class DistanceCorrectionEventArgs : EventArgs
    {
        public DistanceCorrectionEventArgs(double factor)
        {
            _DistanceCorrection = factor;
        }

        private double _DistanceCorrection;
        private bool _UseDistanceCorrection;
        private bool _Handled;

        
        public bool Handled
        {
            get { return _Handled; }
            set { _Handled = value; }
        }

        public bool UseDistanceCorrection
        {
            get { return _UseDistanceCorrection; }
            set { _UseDistanceCorrection = value; }
        }

        public double DistanceCorrection
        {
            get { return _DistanceCorrection; }
        }

    }
}
