/*
 * Keeps one shared current log file and tells listeners when it changes. A file is loaded in one
 * of two ways: it is created from a file name and streamed through ILogfileStreaming.BeginRead, or
 * an existing object is adopted. Both paths end in LoadingFinished, which calls the caller's
 * callback, stores the result and raises LogfileLoaded. Unloading and upgrading replace the stored
 * file and raise the matching events.
 */
using System;
using TELVORIX.PaveIR.PPM.SDK;

namespace TELVORIX.PaveIR.PPM.Logging {
    public class LogfileManager {
        private static readonly NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Created by the first GetInstance call and returned again on every later call.
        /// </summary>
        private static LogfileManager _Instance;

        /// <summary>
        /// Holds the callback from the most recent load call, and a later load replaces it.
        /// LoadingFinished invokes it before the stored file is updated.
        /// </summary>
        private StreamingFinishedCallback _UserCallback;
        private ILogfile _Logfile;
        public event EventHandler LogfileUnloading;
        public event EventHandler LogfileUnloaded;
        public event EventHandler LogfileLoaded;

        private LogfileManager() {
            logger.Debug("Logfile Manager instantiated.");
        }

        public static LogfileManager GetInstance() {
            if (_Instance == null) {
                _Instance = new LogfileManager();
            }
            return _Instance;
        }

        public ILogfile Logfile{
            get {
                return _Logfile;
            }
        }

        /// <summary>
        /// Returns the result from BeginRead straight away. The stored file is only replaced when
        /// the reader calls LoadingFinished. customEventsHandler is subscribed to the new file's
        /// custom read events.
        /// </summary>
        public LogfileStreamingResult LoadLogfile(string fileName, StreamingFinishedCallback cb, EventHandler customEventsHandler) {
            logger.Trace("BEGIN LoadLogfile({0})", fileName);

            _UserCallback = cb;

            // A null from the factory is reported by throwing LogfileLoadingException, not by
            // returning a result.
            ILogfile l = LogfileFactory.CreateLogfile(fileName);
            if (l == null) {
                logger.Error("The LogfileFactory was not able to create the log file.");
                logger.Trace("END LoadLogfile");
                throw new LogfileLoadingException("Log file creation error.");
            }

            ((ILogfileStreaming)l).CustomReadEventOccured += customEventsHandler;
            LogfileStreamingResult res = ((ILogfileStreaming)l).BeginRead(LoadingFinished);

            logger.Trace("END LoadLogfile");
            return res;
        }

        /// <summary>
        /// Sets _Logfile before calling LoadingFinished. So, unlike the file-name path, the
        /// callback already sees the new file through Logfile.
        /// </summary>
        public void LoadLogfile(ILogfile logContainer, StreamingFinishedCallback cb) {
            logger.Trace("BEGIN LoadLogfile from object");
            if (logContainer == null) {
                throw new ArgumentNullException("Parametername: logContainer");
            }

            _UserCallback = cb;
            _Logfile = logContainer;
            LoadingFinished(new LogfileStreamingResult(logContainer));
            logger.Trace("END LoadLogfile from object");
        }

        public void UnloadLogfile() {
            logger.Trace("BEGIN UnloadLogfile.");
            // With nothing loaded, it returns without raising any events.
            if (_Logfile == null) {
                logger.Trace("END UnloadLogfile.");
                return;
            }

            if (LogfileUnloading != null) {
                LogfileUnloading(this, EventArgs.Empty);
            }

            // Every data row is cast to SampleRow and disposed after LogfileUnloading has been
            // raised, so listeners to that event can still read the data.
            for (int i=0; i<((ILogfileData)_Logfile).Data.Count; i++) {
                ((SampleRow)((ILogfileData)_Logfile).Data[i]).Dispose();
            }

            _Logfile = null;

            logger.Trace("  Firing LogfileUnloaded event.");
            if (LogfileUnloaded != null) {
                // Unlike the other events, LogfileUnloaded is raised here with null arguments.
                LogfileUnloaded(this, null);
            }

            logger.Trace("END UnloadLogfile.");
        }

        /// <summary>
        /// Runs the user callback first. On a null or failed result it clears the stored file and
        /// raises no event. Otherwise it stores result.Logfile and raises LogfileLoaded.
        /// </summary>
        private void LoadingFinished(LogfileStreamingResult result) {
            logger.Trace("BEGIN LoadingFinished.");

            logger.Trace("  Calling user callback");
            if (_UserCallback != null) {
                _UserCallback(result);
            }

            if (result == null || result.IsError) {
                _Logfile = null;
                logger.Trace("END LoadingFinished.");
                return;
            }
            _Logfile = result.Logfile;

            logger.Trace("  Firing LogfileLoaded event.");
            if (LogfileLoaded != null) {
                LogfileLoaded(this, EventArgs.Empty);
            }
            logger.Trace("END LoadingFinished.");
        }
        #region Upgrading

        /// <summary>
        /// Converts a loaded V4 or V5 log into a LogfileV6 named filePath. It returns silently when
        /// nothing is loaded or the file is another version.
        /// </summary>
        public void UpgradeLogfile(string filePath, StreamingFinishedCallback cb) {
            if (_Logfile == null) {
                return;
            }

            if (!(_Logfile is ILogfileV4) && !(_Logfile is ILogfileV5)) {
                return;
            }

            // The comparison is case-sensitive, so a name ending in .PAVEPROJ throws.
            if (System.IO.Path.GetExtension(filePath) != ".paveproj") {
                throw new ArgumentException("Upgrade file name must have extension .paveproj");
            }

            LogfileV6 log = null;
            // V5 is checked first, so an object that implements both interfaces goes through the
            // V5 constructor.
            if (_Logfile is ILogfileV5) {
                log = new LogfileV6(_Logfile as ILogfileV5);
            } else {
                log = new LogfileV6(_Logfile as ILogfileV4);
            }
            log.FileName = filePath;

            // Raises LogfileUnloaded and then LogfileLoaded around the swap. Unlike UnloadLogfile,
            // it does not raise LogfileUnloading or dispose the old rows.
            _Logfile = null;
            if (LogfileUnloaded != null) {
                LogfileUnloaded(this, EventArgs.Empty);
            }

            _Logfile = log;
            if (cb != null) {
                cb(new LogfileStreamingResult(_Logfile));
            }
            if (LogfileLoaded != null) {
                LogfileLoaded(this, EventArgs.Empty);
            }
        }

        public void UpgradeLogfile(StreamingFinishedCallback cb) {
            if (_Logfile == null) {
                return;
            }
            // Keeps the folder and base name and swaps only the extension, e.g. survey.plog
            // becomes survey.paveproj.
            string filePath = System.IO.Path.ChangeExtension(_Logfile.FileName, ".paveproj");
            UpgradeLogfile(filePath, cb);
        }

        #endregion
    }
}
