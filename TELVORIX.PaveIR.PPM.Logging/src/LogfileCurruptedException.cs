using System;

namespace TELVORIX.PaveIR.PPM.Logging
{
    /// <summary>
    /// Thrown when a log file's contents cannot be used: the reader rejected the file, a header or
    /// station block could not be read, or the project file was changed outside DraraRen.
    /// </summary>
    public class LogfileCurruptedException : Exception
    {
        public LogfileCurruptedException(string message)
            : base(message)
        {
        }
    }
}
