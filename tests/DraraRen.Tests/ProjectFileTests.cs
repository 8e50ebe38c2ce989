/*
 * Checks project files from end to end. A sample written by ProjectFile.Write is read back whole
 * through ProjectFile.Read and record by record through ProjectFileStream. The stream's appends
 * across sessions and after a failed background write are tested, and so is its handling of bad
 * headers and changed bytes. Each test gets its own temporary path in m_Path, which Dispose
 * deletes, and other paths are built from it with a suffix. The last test feeds
 * SegregationAnalyzer rows with a gap in distance.
 */
using System;
using System.Collections.Generic;
using System.IO;
using DraraRen.SDK;
using DraraRen.SDK.Formatting;
using DraraRen.SDK.Logging;
using DraraRen.SDK.SegregationAnalysis;
using SerTypes;
using Xunit;

public class ProjectFileTests : IDisposable
{
    /// <summary>
    /// Path.GetTempFileName creates an empty file with a unique name, and xUnit builds a new
    /// instance for each test, so no two tests share it.
    /// </summary>
    private readonly string m_Path = Path.GetTempFileName();

    public void Dispose() { File.Delete(m_Path); }

    /// <summary>
    /// The seconds of the timestamp are distance / 100, so Row(100, …) is stamped 08:00:01; a
    /// distance of 6000 or more would make the DateTime constructor throw.
    /// </summary>
    private static ThermalRow Row(int distance, GPSPosition gps)
    {
        return new ThermalRow { Distance = distance, Speed = 250, Spots = new short[] { 1450, -20, 1523 }, GPSPosition = gps,
            TimeStamp = new DateTime(2021, 6, 1, 8, 0, distance / 100, DateTimeKind.Utc) };
    }

    /// <summary>
    /// Overwrites m_Path with a ProjectSettingsV8 project holding one faulty sensor, a row without
    /// a GPS position, a row with one, one weather record and one pave event.
    /// </summary>
    private void WriteSample()
    {
        var settings = new ProjectSettingsV8 { RoadwayID = "B27", NumberOfSensors = 3, ThermalDataProviderUsed = ThermalDataProviders.DigitalSensors,
            SingleSensorInfos = new[] { new SingleIRSensorInfo { SensorID = 2, Name = "left", SensorStatus = SensorStatus.Faulty } } };
        var file = new ProjectFile
        {
            ProjectSettings = settings,
            ThermalData = new List<ThermalRow> { Row(0, null), Row(100, new GPSPositionWithQuality(4850000, 912345) { SatelliteCount = 7 }) },
            WeatherData = new List<WeatherData> { new WeatherData { AirTemperature = 215, Distance = 50 } },
            PaveEventsV2 = new List<PaveEventV2> { new PaveEventV2(PaveEvents.ProjectStarted, "go") },
        };
        ProjectFile.Write(m_Path, file);
    }

    [Fact]
    public void ProjectFileWrittenByWriterReadsBack()
    {
        WriteSample();

        var read = ProjectFile.Read(m_Path);
        var settings = Assert.IsType<ProjectSettingsV8>(read.ProjectSettings);
        Assert.Equal("B27", settings.RoadwayID);
        Assert.Equal(ThermalDataProviders.DigitalSensors, settings.ThermalDataProviderUsed);
        Assert.Equal("left", settings.SingleSensorInfos[0].Name);
        // A sensor written as Faulty is expected to read back as GeneralError.
        Assert.Equal(SensorStatus.GeneralError, settings.SingleSensorInfos[0].SensorStatus);
        Assert.Equal(2, read.ThermalData.Count);
        Assert.Equal(new short[] { 1450, -20, 1523 }, read.ThermalData[1].Spots);
        Assert.Equal(7, ((GPSPositionWithQuality)read.ThermalData[1].GPSPosition).SatelliteCount);
        Assert.Equal((short)215, read.WeatherData[0].AirTemperature);
        Assert.Equal("go", read.PaveEventsV2[0].Text);

        // The same file opens through the project stream, whose header check it now passes.
        var stream = new ProjectFileStream("p", m_Path);
        stream.Open();
        Assert.True(stream.IsOpen);
        Assert.Equal("B27", stream.ReadProjectSettings().RoadwayID);
        // Records come back one by one as thermal rows, then weather data, then pave events, and
        // then null at the end.
        Assert.Equal(0, Assert.IsType<ThermalRow>(stream.Read()).Distance);
        Assert.Equal(100, Assert.IsType<ThermalRow>(stream.Read()).Distance);
        Assert.IsType<WeatherData>(stream.Read());
        Assert.IsType<PaveEventV2>(stream.Read());
        Assert.Null(stream.Read());
    }

    [Fact]
    public void SyncReadOfAMissingOrTruncatedFileReturnsNull()
    {
        Assert.Null(ProjectFile.Read(m_Path + ".missing"));

        WriteSample();
        // With its last 3 bytes cut off, the file is again expected to give null rather than an
        // exception.
        using (var fs = new FileStream(m_Path, FileMode.Open)) fs.SetLength(fs.Length - 3);
        Assert.Null(ProjectFile.Read(m_Path));
    }

    [Fact]
    public void AppendsOfLaterSessionsContinueTheChecksumChain()
    {
        // Two sessions open the same file, append two rows and close; the reader must then see the
        // second session's rows 10 and 15 after 0 and 5.
        for (int session = 0; session < 2; session++)
        {
            var stream = new ProjectFileStream("p", m_Path);
            // The empty temp file is removed before the first Open, so that session starts from no
            // file and is the only one that writes the settings.
            if (session == 0) File.Delete(m_Path);
            stream.Open();
            if (session == 0) stream.WriteProjectSettings(new ProjectSettingsV7 { JobID = "J1" });
            stream.Append(new object[] { Row(session * 10, null), Row(session * 10 + 5, null) }, 0, 2);
            stream.Close();
        }
        var reader = new ProjectFileStream("p", m_Path);
        reader.Open();
        Assert.Equal("J1", ((ProjectSettingsV7)reader.ReadProjectSettings()).JobID);
        var distances = new List<int>();
        object obj;
        while ((obj = reader.Read()) != null) distances.Add(((ThermalRow)obj).Distance);
        Assert.Equal(new[] { 0, 5, 10, 15 }, distances);
    }

    [Fact]
    public void UnknownHeaderVersionIsRefused()
    {
        // The file holds only a 12-byte header whose version the stream does not accept; Open is
        // expected to throw and leave the stream closed.
        File.WriteAllBytes(m_Path, System.Text.Encoding.ASCII.GetBytes("PaveProjXY02"));
        var stream = new ProjectFileStream("p", m_Path);
        Assert.Throws<OpenException>(() => stream.Open());
        Assert.False(stream.IsOpen);
    }

    [Fact]
    public void HeaderVersionWithoutFormatterIsRefused()
    {
        var bytes = new byte[100000];
        System.Text.Encoding.ASCII.GetBytes("PaveProj0001").CopyTo(bytes, 0);
        // The header sits at the start of 100000 bytes that are otherwise zero, and Open is still
        // expected to refuse the file.
        File.WriteAllBytes(m_Path, bytes);
        var stream = new ProjectFileStream("p", m_Path);
        Assert.Throws<OpenException>(() => stream.Open());
        Assert.False(stream.IsOpen);
    }

    [Fact]
    public void ChangedRecordBytesAreReportedAsCorrupt()
    {
        WriteSample();
        using (var fs = new FileStream(m_Path, FileMode.Open))
        {
            fs.Position = 100000 + 5 + 8; // inside the first row's distance
            // Open is expected to succeed with the changed byte; only the Read that decodes the
            // first row throws.
            fs.WriteByte(0x7F);
        }
        var stream = new ProjectFileStream("p", m_Path);
        stream.Open();
        Assert.Throws<SerializationException>(() => stream.Read());
    }

    [Fact]
    public void AsyncWriteToAMissingFolderReportsTheFailure()
    {
        var file = new ProjectFile { ProjectSettings = new ProjectSettingsV8(), ThermalData = new List<ThermalRow> { Row(0, null) } };
        var done = new System.Threading.ManualResetEvent(false);
        Exception error = null;
        // The folder m_Path + ".missing" does not exist. The callback ignores progress reports and
        // signals once a status carries an error or completes; a completion without an error
        // leaves error null and fails the type check below.
        ProjectFile.Write(Path.Combine(m_Path + ".missing", "p.paveproj"), file, status =>
        {
            if (status.ExecutionError == null && !status.IsCompleted) return;
            error = status.ExecutionError;
            done.Set();
        });
        Assert.True(done.WaitOne(5000));
        Assert.IsType<DirectoryNotFoundException>(error);
    }

    [Fact]
    public void AppendsAfterAFailedWriteReachTheFile()
    {
        string folder = m_Path + ".dir", moved = m_Path + ".moved", path = Path.Combine(folder, "p.paveproj");
        Directory.CreateDirectory(folder);
        try
        {
            var stream = new ProjectFileStream("p", path);
            stream.Open();
            stream.WriteProjectSettings(new ProjectSettingsV7());
            Directory.Move(folder, moved);
            stream.Append(Row(0, null));
            System.Threading.Thread.Sleep(stream.WriteInterval * 2); // the write fails: the folder is gone
            Directory.Move(moved, folder);
            // With the folder back, the second append must bring both rows to disk, including the
            // one whose write failed; the loop below opens a fresh reader every 100 ms, at most 50
            // times, until it reads two rows.
            stream.Append(Row(5, null));
            var distances = new List<int>();
            for (int wait = 0; wait < 50 && distances.Count < 2; wait++)
            {
                System.Threading.Thread.Sleep(100);
                var reader = new ProjectFileStream("p", path);
                reader.Open();
                distances.Clear();
                object obj;
                while ((obj = reader.Read()) != null) distances.Add(((ThermalRow)obj).Distance);
            }
            Assert.Equal(new[] { 0, 5 }, distances);
            stream.Close();
        }
        finally
        {
            if (Directory.Exists(moved)) Directory.Move(moved, folder);
            Directory.Delete(folder, true);
        }
    }

    [Fact]
    public void SegmentsAfterAGapLongerThanASegmentAreAllEvaluated()
    {
        var settings = new ProjectSettingsV7 { SegmentLength = 100, RowSpace = 25, NumberOfSensors = 3 };
        var analyzer = new SegregationAnalyzer();
        var distances = new List<int> { 0, 25, 50, 75 };
        // Rows 0 to 75 fill one segment; then the distance jumps to 500, more than a segment
        // further, and runs every 25 up to 1000, which gives 21 more rows.
        for (int d = 500; d <= 1000; d += 25) distances.Add(d);
        foreach (int d in distances)
            analyzer.AddThermalRow(new ThermalRow { Distance = d, Spots = new short[] { 1400, 1410, 1420 } }, settings, new PaverStop[0], 0, 0m);
        // Segments [0-75], [500], [525-575], [600-675], [700-775], [800-875], [900-975] are
        // closed and all but the last are evaluated.
        Assert.Equal(6, analyzer.Results.Count);
    }
}
