using System;
using TELVORIX.PaveIR.PPM.SDK;
using NLog;

namespace TELVORIX.PaveIR.PPM.Logging
{
    /// <summary>
    /// Called once when reading or writing finishes, whether it succeeded or not.
    /// </summary>
    public delegate void StreamingFinishedCallback(LogfileStreamingResult result);

    public enum Serializers
    {
        Unknown = 0,

        DraraRenBinaryFormatter = 1,

        SerTypesSerializer = 2
    }

    
    /// <summary>
    /// Defines a simple interface for reading and writing logfiles
    /// </summary>
    public interface ILogfileStreaming
    {
        event EventHandler CustomReadEventOccured;

        /// <summary>
        /// Asynchronously reads logfiledata
        /// </summary>
        /// <returns>Returns object which holds loading result</returns>
        LogfileStreamingResult BeginRead(StreamingFinishedCallback cb);

        /// <summary>
        /// Asynchronously writes logfiledata
        /// </summary>
        /// <returns>Returns object which holds loading result</returns>
        LogfileStreamingResult BeginWrite(StreamingFinishedCallback cb);
    }
}
