/*
 * Basic logfile identity: the file name and the format version.
 */
using System;

namespace TELVORIX.PaveIR.PPM.SDK
{
    public interface ILogfile
    {
        string FileName
        {
            get;
        }

        Version Version { get; }
    }
}
