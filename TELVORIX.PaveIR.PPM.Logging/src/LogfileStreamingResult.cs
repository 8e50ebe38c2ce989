/*
 * Carries the state of one log file read: the file, a progress value, a finished flag and any
 * error. Code in the same assembly updates it through the internal setters, while other code can
 * only read it.
 */
using System;
using System.Linq;
using TELVORIX.PaveIR.PPM.SDK;

namespace TELVORIX.PaveIR.PPM.Logging {
    [System.Diagnostics.DebuggerDisplay("{_ProgressPercentage}% finished")]
    public class LogfileStreamingResult {
        /// <summary>
        /// Stored exactly as set; the ProgressPercentage getter clamps it on read.
        /// </summary>
        private int _ProgressPercentage = 0;
        private bool _IsFinished = false;
        private Exception _Error = null;

        private ILogfile _Logfile = null;

        public LogfileStreamingResult(ILogfile logfile) {
            _Logfile = logfile;
        }

        #region Accessing Properties

        public ILogfile Logfile {
            get { return _Logfile; }
        }

        /// <summary>
        /// True exactly when an error has been set. LogfileManager drops the stored file in that
        /// case.
        /// </summary>
        public bool IsError {
            get {
                if (_Error != null) return true;
                else return false;
            }
        }

        public Exception Error {
            get { return _Error; }
        }

        public bool IsFinished {
            get { return _IsFinished; }
        }

        public int ProgressPercentage {
            // Clamps to 0..100, so a stored 120 reads as 100 and -5 reads as 0.
            get { return Math.Max(0, Math.Min(100, _ProgressPercentage)); }
        }

        #endregion

        #region setting properties

        internal void SetProgressPercentage(int percentage) {
            _ProgressPercentage = percentage;
        }

        internal void SetIsFinished(bool isFinished) {
            _IsFinished = isFinished;
        }

        internal void SetError(Exception ex) {
            _Error = ex;
        }

        #endregion

    }
}
