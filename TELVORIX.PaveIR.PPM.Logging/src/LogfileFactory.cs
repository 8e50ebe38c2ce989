using System;
using System.IO;
using System.Text;
using TELVORIX.PaveIR.PPM.SDK;

namespace TELVORIX.PaveIR.PPM.Logging
{
    /// <summary>
    /// Picks the reader for a log file by its content: a project file ("PaveProj0002"; V6, V7 or
    /// V8 by the type of its settings), a binary PaveDataLogger log ("[BINLOGFILE]"; V4 or V5 by
    /// the file version in its header) or a converted text log ("[HEADER]"; V4 or V5 by its
    /// Version line). The file is only identified here; reading starts with BeginRead.
    /// </summary>
    public static class LogfileFactory
    {
        private static readonly NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Returns an unread log file, which also implements ILogfileStreaming, with FileName
        /// set; null when the file cannot be opened or is of no known kind.
        /// </summary>
        public static ILogfile CreateLogfile(string fileName)
        {
            string start;
            try
            {
                using (StreamReader sr = new StreamReader(fileName))
                {
                    char[] buffer = new char[16];
                    start = new string(buffer, 0, sr.ReadBlock(buffer, 0, buffer.Length));
                }
            }
            catch (Exception e)
            {
                logger.Error(e, "Could not open log file " + fileName);
                return null;
            }

            if (start.StartsWith("PaveProj", StringComparison.Ordinal))
            {
                LogfileV6 log = new LogfileV6() { FileName = fileName };
                try
                {
                    SerTypes.ProjectSettings settings = log.ReadProjectSettings();
                    if (settings is SerTypes.ProjectSettingsV8)
                        log = new LogfileV8() { FileName = fileName };
                    else if (settings is SerTypes.ProjectSettingsV7)
                        log = new LogfileV7() { FileName = fileName };
                }
                catch (Exception e)
                {
                    // The V6 reader meets the same settings again in Read and reports its own error.
                    logger.Warn(e, "Could not read project settings of " + fileName);
                }
                return log;
            }

            if (start.StartsWith("[BINLOGFILE]", StringComparison.Ordinal))
            {
                int version = HeaderProbe.ReadFileVersion(fileName);
                LogfileV4Bin log = (version >= 5) ? new LogfileV5Bin() : new LogfileV4Bin();
                log.FileName = fileName;
                log.Version = new Version(Math.Max(version, 4), 0);
                return log;
            }

            if (start.StartsWith("[HEADER]", StringComparison.Ordinal))
            {
                LogfileV4Text log = (ReadTextVersion(fileName) >= 5) ? new LogfileV5Text() : new LogfileV4Text();
                log.FileName = fileName;
                return log;
            }

            logger.Error("Unknown log file format: " + fileName);
            return null;
        }

        /// <summary>
        /// Major version from the "Version;x.y" line of a text log's header; 4 when there is none.
        /// </summary>
        private static int ReadTextVersion(string fileName)
        {
            foreach (string line in File.ReadLines(fileName))
            {
                if (line.StartsWith("[DATA]", StringComparison.Ordinal))
                    break;
                Version version;
                if (line.StartsWith("Version;", StringComparison.Ordinal) && Version.TryParse(line.Substring(8).Trim(), out version))
                    return version.Major;
            }
            return 4;
        }

        /// <summary>
        /// Opens a binary log through the PaveDataLogger library only to read its file version.
        /// </summary>
        private sealed class HeaderProbe : LogfileV4Bin
        {
            /// <summary>
            /// File version from the header; 0 when the library cannot open or read the file.
            /// </summary>
            internal static int ReadFileVersion(string fileName)
            {
                int version = 0;
                try
                {
                    byte type = 0, units = 0;
                    int fileVersion = 0, number = 0;
                    short range = 0;
                    float value = 0;
                    StringBuilder text = new StringBuilder(160);
                    if (PDLO_Init(false, new StringBuilder(fileName), (UInt16)fileName.Length) == 0
                        && PDLO_GetHeader(ref type, ref fileVersion, ref number, ref number, ref number, ref number, ref number, ref number,
                                          text, text, text, text, text, text, text, ref number, ref units,
                                          ref value, ref value, ref value, ref range, ref range, ref value, ref value, ref value, ref value,
                                          ref number, ref number) == 0)
                    {
                        version = fileVersion;
                    }
                    PDLO_Exit();
                }
                catch (Exception e)
                {
                    logger.Warn(e, "Could not read the binary log header of " + fileName);
                }
                return version;
            }
        }
    }
}
