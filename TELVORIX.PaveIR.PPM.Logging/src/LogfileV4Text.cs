/*
 * Reads a log file exported as text into the same in-memory form the binary reader produces. Read
 * loads every line, passes each "Key;Value" pair before "[DATA]" to ApplyHeaderValue, then finds
 * columns by header name and turns each data line into a SampleRow. It tracks the temperature
 * range, reports progress, and always ends by invoking the loading-finished callback, whether
 * parsing succeeded or failed. ParseNumber and ParseDate try the current culture first and the
 * invariant culture second.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using TELVORIX.PaveIR.PPM.SDK;

namespace TELVORIX.PaveIR.PPM.Logging
{
    /// <summary>
    /// A log converted to text: "[HEADER]", one "Key;Value" line per header field (the keys that
    /// LogFileExporter writes), then "[DATA]", a column line and one ";" separated line per
    /// thermal row. Columns are found by name: Time, Distance [m], Latitude, Longitude and
    /// Scanner[1..n] [°C]; other columns (Altitude, Sensor[id], weather) are not read. Values
    /// are taken in the current culture, else in the invariant culture.
    /// </summary>
    [System.Diagnostics.DebuggerDisplay("LogfileV4Text (file version = {Version})")]
    public class LogfileV4Text : LogfileV4Bin
    {
        private readonly NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        public LogfileV4Text()
        {
            // Default version; a "Version" header line replaces it.
            Version = new Version(4, 0);
        }

        protected override void Read(object state)
        {
            logger.Trace("BEGIN Load LogfileV4Text (Thread)");
            LogfileStreamingResult result = state as LogfileStreamingResult;
            try
            {
                string[] lines = File.ReadAllLines(FileName);
                // Reset before the header is read, so a "DistanceCorrectionFactor" line overrides
                // this default of 1.0.
                DistanceCorrectionFactor = 1.0;
                // Starts at 1 because the first line is the "[HEADER]" marker.
                int i = 1;
                for (; i < lines.Length && !lines[i].StartsWith("[DATA]", StringComparison.Ordinal); i++)
                {
                    int separator = lines[i].IndexOf(';');
                    // Lines without a separator, or with an empty key, are skipped.
                    if (separator > 0)
                        ApplyHeaderValue(lines[i].Substring(0, separator), lines[i].Substring(separator + 1).Trim());
                }
                // Requires both the "[DATA]" marker and the column line after it.
                if (i + 1 >= lines.Length)
                    throw new LogfileCurruptedException("The log file has no [DATA] section.") { Source = "LogfileV4Text" };

                string[] columns = lines[i + 1].Split(';');
                // Columns are matched by exact, ordinal string equality; a missing name gives -1.
                int time = Array.IndexOf(columns, "Time"), distance = Array.IndexOf(columns, "Distance");
                int latitude = Array.IndexOf(columns, "Latitude"), longitude = Array.IndexOf(columns, "Longitude");
                List<int> scanners = new List<int>();
                for (int c = 0; c < columns.Length; c++)
                {
                    // Scanner columns are kept in the order they appear, and that order sets the
                    // spot order in each row.
                    if (columns[c].StartsWith("Scanner[", StringComparison.Ordinal))
                        scanners.Add(c);
                }

                List<ISampleRow> rows = new List<ISampleRow>();
                // These starting values stay in place if no reading is above -100.
                MinTemperature = 10000f;
                MaxTemperature = -1000f;
                for (int r = i + 2; r < lines.Length; r++)
                {
                    // Blank lines are skipped and do not use up a row index.
                    if (lines[r].Trim().Length == 0)
                        continue;
                    string[] values = lines[r].Split(';');
                    float[] spots = new float[scanners.Count];
                    for (int s = 0; s < spots.Length; s++)
                    {
                        spots[s] = (float)ParseNumber(values[scanners[s]]);
                        // Readings at or below -100 °C are invalid sensor values, as in the binary logs.
                        if (spots[s] > -100)
                        {
                            MinTemperature = Math.Min(MinTemperature, spots[s]);
                            MaxTemperature = Math.Max(MaxTemperature, spots[s]);
                        }
                    }
                    // Row indices start at 1, as in the other readers.
                    SampleRow row = new SampleRow(rows.Count + 1);
                    row.CreateSampleSpots(spots);
                    row.SetDistance(ParseNumber(values[distance]));
                    // GPS is set only when both coordinate columns exist.
                    if (latitude >= 0 && longitude >= 0)
                        row.SetGPS(ParseNumber(values[longitude]), ParseNumber(values[latitude]));
                    DateTime timeStamp = ParseDate(values[time]);
                    row.SetTimeStamp(timeStamp);
                    // The local timestamp is marked as UTC without any conversion.
                    row.SetUtcDateTime(DateTime.SpecifyKind(timeStamp, DateTimeKind.Utc));
                    // After the loop, this holds the timestamp of the last parsed row.
                    m_LastThermalRowTimeStamp = row.UtcDateTime;
                    rows.Add(row);
                    result.SetProgressPercentage((int)((double)r / lines.Length * 100));
                }
                // A non-zero "NumberOfSensors" from the header takes precedence over the scanner
                // column count.
                if (NumberOfSensors == 0)
                    NumberOfSensors = scanners.Count;

                Data = rows;
                logger.Debug("{0} data rows parsed.", rows.Count);
                result.SetProgressPercentage(100);
                result.SetIsFinished(true);
            }
            catch (Exception e)
            {
                // Any parse failure discards all rows and passes the exception to the result.
                logger.Error(e, "Could not read logfile");
                result.SetError(e);
            }

            // Runs after both success and failure, so the caller is always notified.
            if (_LoadingFinishedCallback != null)
                _LoadingFinishedCallback(result);
            logger.Trace("END Load LogfileV4Text");
        }

        /// <summary>
        /// Takes one header line; unknown keys are skipped.
        /// </summary>
        protected virtual void ApplyHeaderValue(string key, string value)
        {
            // Keys must match exactly; if a key appears twice, the later line wins.
            switch (key)
            {
                case "Comment": Comment = value; break;
                case "CreationDate": CreationDate = ParseDate(value); break;
                case "DistanceCorrectionFactor": DistanceCorrectionFactor = ParseNumber(value); break;
                case "LayerThickness": LayerThickness = ParseNumber(value); break;
                case "Lift": Lift = (int)ParseNumber(value); break;
                case "MeasureHeight": MeasureHeight = ParseNumber(value); break;
                case "NumberOfSensors": NumberOfSensors = (int)ParseNumber(value); break;
                case "OperatorName": OperatorName = value; break;
                case "PavingWidth": PavingWidth = ParseNumber(value); break;
                case "RoadwayID": RoadwayID = value; break;
                case "RollingRadius": RollingRadius = ParseNumber(value); break;
                case "SampleRate": SampleRate = ParseNumber(value); break;
                case "SegmentLength": SegmentLength = ParseNumber(value); break;
                case "SensorDistance": SensorDistance = ParseNumber(value); break;
                case "StartLocation": StartLocation = value; break;
                case "StartStation": StartStation = ParseNumber(value); break;
                case "StartStationOffset": StartStationOffset = ParseNumber(value); break;
                case "StartTime": StartTime = ParseDate(value); break;
                // Accepts "True" or "False" in any letter case; any other text throws, and Read's
                // catch handles it.
                case "StationsAscending": StationsAscending = bool.Parse(value); break;
                case "StationDistance": StationDistance = ParseNumber(value); break;
                case "Version": Version = new Version(value); break;
            }
        }

        private static double ParseNumber(string text)
        {
            double value;
            // NumberStyles.Float does not allow group separators, so "12.5" fails under a culture
            // that uses ',' for decimals and "." for grouping, then parses as 12.5 in the
            // invariant culture.
            if (double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, out value))
                return value;
            // Throws if the text is invalid in both cultures.
            return double.Parse(text, NumberStyles.Float, CultureInfo.InvariantCulture);
        }

        private static DateTime ParseDate(string text)
        {
            DateTime value;
            // Same fallback order as ParseNumber; the invariant parse throws on text that neither
            // culture accepts.
            if (DateTime.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, out value))
                return value;
            return DateTime.Parse(text, CultureInfo.InvariantCulture);
        }
    }
}
