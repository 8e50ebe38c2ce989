/*
 * Writes PaveIR project logs to temporary files and reads them back through the logfile factory,
 * which picks the reader class from the file's content. Run turns the callback-based BeginRead and
 * BeginWrite into blocking calls, and Write builds on it to save a log with two sensors. The tests
 * cover a V7 round trip that accepts distance correction through the custom read event, corrected
 * weather distances, reader choice for V6, V8 and unknown files, JSON export, a converted V5 text
 * log and a binary log reported as corrupted. Every temporary file is deleted in a finally block.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using TELVORIX.PaveIR.PPM.Logging;
using TELVORIX.PaveIR.PPM.Logging.CustomStreamingEventArgs;
using TELVORIX.PaveIR.PPM.SDK;
using Xunit;

public class LogfileTests
{
    /// <summary>
    /// The start delegate receives the finish callback, which stores the result and releases the
    /// wait.
    /// </summary>
    private static LogfileStreamingResult Run(Func<StreamingFinishedCallback, LogfileStreamingResult> start)
    {
        LogfileStreamingResult done = null;
        using (var signal = new ManualResetEventSlim())
        {
            start(r => { done = r; signal.Set(); });
            // If the callback never fires within 60 seconds, the test fails instead of hanging.
            Assert.True(signal.Wait(TimeSpan.FromSeconds(60)));
        }
        // done is read only after the signal, so it holds the result the callback set.
        return done;
    }

    private static string Write(LogfileV6 log, string path)
    {
        log.FileName = path;
        log.NumberOfSensors = 2;
        // A log without rows still gets an empty list, so it can be written.
        log.Data = log.Data ?? new List<ISampleRow>();
        LogfileStreamingResult result = Run(cb => log.BeginWrite(cb));
        // The error text becomes the failure message.
        Assert.False(result.IsError, result.Error?.ToString());
        return path;
    }

    /// <summary>
    /// A GUID name keeps parallel tests apart, and nothing exists at the path until it is written.
    /// </summary>
    private static string TempFile(string extension) => Path.Combine(Path.GetTempPath(), Guid.NewGuid() + extension);

    [Fact]
    public void ProjectFileWrittenByLogfileV7ReadsBackThroughFactory()
    {
        var log = new LogfileV7
        {
            Comment = "c", OperatorName = "Ann", RoadwayID = "B12", StartLocation = "North gate",
            StartTime = new DateTime(2021, 5, 14, 8, 0, 0), LayerThickness = 5, SensorDistance = 0.25,
            DistanceCorrectionFactor = 1.05, PaverID = "P7", CrewID = "C3", TimeZoneBias = 60,
            GeneratedBy = "ERoutesDownloader", GPSAntennaOffsetFromOuterLeftSensorX = 1.5,
            ThermalDataProviderUsed = DraraRen.SDK.ThermalDataProviders.DigitalSensors,
        };
        log.Data = new List<ISampleRow>();
        // Each row i gets spots {150.5, 149 − i}, distance i × 0.5 and longitude 11.5 + i ×
        // 0.00001, so row 3 has {150.5, 147}, 1.0 and 11.50002.
        for (int i = 0; i < 3; i++)
        {
            var row = new SampleRow(i + 1);
            row.CreateSampleSpots(new[] { 150.5f, 149f - i });
            row.SetDistance(i * 0.5);
            row.SetGPS(11.5 + i * 0.00001, 48.1);
            row.SetUtcDateTime(log.StartTime.AddSeconds(i));
            log.Data.Add(row);
        }
        string path = Write(log, TempFile(".paveproj"));
        try
        {
            ILogfile file = LogfileFactory.CreateLogfile(path);
            var v7 = Assert.IsType<LogfileV7>(file);
            double offered = 0;
            ((ILogfileStreaming)file).CustomReadEventOccured += (s, e) =>
            {
                var question = (DistanceCorrectionEventArgs)e;
                offered = question.DistanceCorrection;
                question.UseDistanceCorrection = true;
                question.Handled = true;
            };
            LogfileStreamingResult result = Run(cb => ((ILogfileStreaming)file).BeginRead(cb));

            Assert.False(result.IsError, result.Error?.ToString());
            Assert.Same(file, result.Logfile);
            Assert.Equal(1.05, offered);
            List<ISampleRow> rows = ((ILogfileData)file).Data;
            Assert.Equal(3, rows.Count);
            var last = (SampleRow)rows[2];
            // Accepting the correction multiplies the stored 1.0 by 1.05.
            Assert.Equal(1.0 * 1.05, last.Distance, 6);
            Assert.Equal(48.1, last.GPSLatitude, 6);
            Assert.Equal(11.50002, last.GPSLongitude, 6);
            Assert.Equal(new[] { 150.5f, 147f }, Array.ConvertAll(last.Spots, s => s.IRValue));
            // The lowest spot in all rows is the second sensor of the third row, 147.
            Assert.Equal(147f, v7.MinTemperature);
            Assert.Equal("Ann", v7.OperatorName);
            Assert.Equal(5, v7.LayerThickness, 6);
            Assert.Equal(new Version(7, 0), v7.Version);
            Assert.Equal("P7", v7.PaverID);
            Assert.Equal(DraraRen.SDK.ThermalDataProviders.DigitalSensors, v7.ThermalDataProviderUsed);
            // SensorDistance written as 0.25 comes back as SpotSpace, and NumberOfSensors is the 2
            // set by Write.
            Assert.Equal(0.25, v7.ReadProjectSettings().SpotSpace);
            Assert.Equal(2, v7.ReadProjectSettings().NumberOfSensors);
            Assert.Equal("C3", v7.CrewID);
            Assert.Equal(60, v7.TimeZoneBias);
            Assert.Equal("ERoutesDownloader", v7.GeneratedBy);
            Assert.Equal(1.5, v7.GPSAntennaOffsetFromOuterLeftSensorX);
        }
        finally
        {
            File.Delete(path);
        }
    }

    [Fact]
    public void ReadingWithDistanceCorrectionKeepsTheStoredWeatherDistance()
    {
        // A log with no rows but one weather snapshot at distance 10000.
        var log = new LogfileV7 { DistanceCorrectionFactor = 1.05 };
        log.WeatherSnapshots_Original.Add(new SerTypes.WeatherData { Distance = 10000, TimeStamp = new DateTime(2021, 5, 14, 8, 0, 0, DateTimeKind.Utc) });
        string path = Write(log, TempFile(".paveproj"));
        try
        {
            var file = (LogfileV7)LogfileFactory.CreateLogfile(path);
            // The handler only marks the event handled.
            file.CustomReadEventOccured += (s, e) => { ((DistanceCorrectionEventArgs)e).Handled = true; };
            LogfileStreamingResult result = Run(cb => file.BeginRead(cb));

            Assert.False(result.IsError, result.Error?.ToString());
            // The corrected snapshot list shows 10000 × 1.05 = 10500, while the original list
            // keeps the stored 10000.
            Assert.Equal(10500, Assert.Single(file.WeatherSnapshots).Distance);
            Assert.Equal(10000, Assert.Single(file.WeatherSnapshots_Original).Distance);
        }
        finally
        {
            File.Delete(path);
        }
    }

    [Fact]
    public void FactoryPicksTheReaderByContent()
    {
        // Both files share one extension, so the factory must tell V6 from V8 by content.
        string v6 = Write(new LogfileV6(), TempFile(".paveproj"));
        string v8 = Write(new LogfileV8(), TempFile(".paveproj"));
        string other = TempFile(".log");
        File.WriteAllText(other, "Machine Id;1\n");
        try
        {
            Assert.IsType<LogfileV6>(LogfileFactory.CreateLogfile(v6));
            Assert.IsType<LogfileV8>(LogfileFactory.CreateLogfile(v8));
            // A text file with an unrecognised first line yields no reader.
            Assert.Null(LogfileFactory.CreateLogfile(other));
            // A path that was never created also yields null.
            Assert.Null(LogfileFactory.CreateLogfile(TempFile(".log")));
        }
        finally
        {
            File.Delete(v6);
            File.Delete(v8);
            File.Delete(other);
        }
    }

    [Fact]
    public void JsonExportWritesBooleansAsJsonLiterals()
    {
        var log = new LogfileV8 { StationsAscending = true };
        var row = new SampleRow(1);
        row.CreateSampleSpots(new[] { 150f, 149f });
        row.SetGPS(11.5, 48.1);
        row.GPSPosition = new SerTypes.GPSPositionWithQuality { SatelliteCount = 8, SignalQuality = 10 };
        log.Data = new List<ISampleRow> { row };
        string path = Write(log, TempFile(".paveproj"));
        try
        {
            // JSON is exported from the written log.
            string json = log.toJson();
            // Booleans must appear as bare true/false, each followed by a comma; isMetric and
            // useDistanceCorrection are not set here.
            Assert.Contains("\"isMetric\":true,", json);
            Assert.Contains("\"useDistanceCorrection\":false,", json);
            Assert.Contains("\"stationsAscending\":true,", json);
        }
        finally
        {
            File.Delete(path);
        }
    }

    [Fact]
    public void ConvertedTextLogIsRead()
    {
        // The sample file is read from the data folder next to the test assembly.
        ILogfile file = LogfileFactory.CreateLogfile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "converted-v5.log"));
        var log = Assert.IsType<LogfileV5Text>(file);
        LogfileStreamingResult result = Run(cb => log.BeginRead(cb));

        Assert.False(result.IsError, result.Error?.ToString());
        Assert.Equal(3, log.Data.Count);
        Assert.Equal(0.25, log.Data[1].Distance);
        Assert.Equal(48.10001, log.Data[1].GPSLatitude);
        Assert.Equal(11.50002, log.Data[1].GPSLongitude);
        // The second row has three sensors, and the middle one reads -200.
        Assert.Equal(new[] { 152f, -200f, 148f }, Array.ConvertAll(log.Data[1].Spots, s => s.IRValue));
        Assert.Equal(new DateTime(2021, 5, 14, 8, 0, 2), log.Data[1].UtcDateTime);
        // -200 °C marks a failed sensor and stays out of the temperature range.
        Assert.Equal(147f, log.MinTemperature);
        // 154 is the largest valid reading in the file.
        Assert.Equal(154f, log.MaxTemperature);
        Assert.Equal("Ann", log.OperatorName);
        Assert.Equal(5, log.LayerThickness);
        Assert.Equal(new DateTime(2021, 5, 14, 8, 0, 0), log.StartTime);
        Assert.True(log.StationsAscending);
        Assert.Equal(new Version(5, 0), log.Version);
        // Exactly one sensor, the one at index 1, is flagged off the mat.
        Assert.Equal(1, Assert.Single(log.SensorsOffMat).Index);
    }

    [Fact]
    public void BinaryLogIsRefusedWithTheReadersError()
    {
        string path = TempFile(".log");
        // The binary header line selects the binary reader, but the two bytes that follow cannot
        // be read as log data.
        File.WriteAllText(path, "[BINLOGFILE]\r\n\u0001\u0002");
        try
        {
            ILogfile file = LogfileFactory.CreateLogfile(path);
            Assert.IsType<LogfileV4Bin>(file);
            LogfileStreamingResult result = Run(cb => ((ILogfileStreaming)file).BeginRead(cb));

            // The failure arrives through the callback result, not as a thrown exception.
            Assert.True(result.IsError);
            Assert.IsType<LogfileCurruptedException>(result.Error);
        }
        finally
        {
            File.Delete(path);
        }
    }
}
