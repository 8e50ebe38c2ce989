using System;

namespace TELVORIX.PaveIR.PPM.Logging
{
    /// <summary>
    /// Thrown when a log file could not be created, loaded or modified at all.
    /// </summary>
    public class LogfileLoadingException : Exception
    {
        public LogfileLoadingException(string message)
            : base(message)
        {
        }
    }
}
