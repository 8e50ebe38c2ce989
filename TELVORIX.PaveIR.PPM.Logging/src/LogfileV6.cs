/*
 * Reads and writes version 6 pave project files, which hold a fixed ASCII header, a zero-padded
 * block of project settings that ends at c_ProjectSettingsMaxSize, and then a stream of serialized
 * records. Read calls ReadProjectSettings and then ApplyProjectSettings before it walks the
 * records, because the distance correction decided there is used when each thermal row, weather
 * snapshot and single IR spot is converted. Weather and spot records are kept twice: the original
 * as read, and a copy whose distance is scaled. Write saves the originals, so a later reload does
 * not scale them twice. MinTemperature and MaxTemperature are reset in ApplyProjectSettings and
 * then widened by ConvertToSampleRow for every row. The Excel export methods add the version 6
 * header fields, one table per single IR sensor and a weather table to what the base class writes.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading;
using TELVORIX.PaveIR.PPM.Logging.CustomStreamingEventArgs;
using TELVORIX.PaveIR.PPM.SDK;
using NLog;
using DraraRen.SDK;
using DraraRen.SDK.Formatting;

namespace TELVORIX.PaveIR.PPM.Logging
{
    /// <summary>
    /// Adds to LogfileV5Bin the version 6 project format with its device and paver IDs, project
    /// GUID, data provider settings, pave events, weather snapshots and single IR spots, and it can
    /// be built from a V4 or V5 logfile to convert that into this format.
    /// </summary>
    [DebuggerDisplay("LogfileV6 (file version = {Version})")]
    public class LogfileV6 : LogfileV5Bin, ILogfileV6
    {
        /// <summary>
        /// Class-level NLog logger that traces the read, write and GPS scan steps.
        /// </summary>
        private readonly NLog.Logger logger = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Both IDs start empty. They are set from the stored settings, written back by
        /// PopulateProjectSettingsToBeWritten and listed by ExportHeaderToExcel.
        /// </summary>
        private string m_PaverID = string.Empty, m_DeviceID = string.Empty;
        /// <summary>
        /// The read, write and GPS scan paths build a formatter only when this value equals
        /// SerTypesSerializer.
        /// </summary>
        private Serializers m_FileSerializer = Serializers.SerTypesSerializer;
        /// <summary>
        /// Byte offset at which the record stream begins. Write pads the header text plus the
        /// serialized settings with zeros up to this offset, and Read and DetermineGPSCoordinates
        /// seek straight to it. If the settings grow past it, the zero-fill array size is negative,
        /// and Write reports the exception through result.SetError.
        /// </summary>
        private const int c_ProjectSettingsMaxSize = 100000;

        #region ILogfileV6 Member

        /// <summary>
        /// Creates an empty version 6.0 project with a new GUID and empty lists, so that Read and
        /// the exports can add to the lists and count them without null checks.
        /// </summary>
        public LogfileV6()
        {
            Version = new Version(6, 0);
            SegmentLength = 45.72D; // [m] == 150ft
            this.DeviceID = string.Empty;
            this.PaverID = string.Empty;
            // A new GUID is made for every instance. ApplyProjectSettings replaces it with the
            // GUID stored in the file when a project is read.
            this.UniqueID = Guid.NewGuid();
            // Read adds to these lists, so they must exist before Read runs.
            m_PaveEvents = new List<PaveEvent>();
            m_WeatherSnapshots = new List<SerTypes.WeatherData>();
            m_SingleIRSpots = new List<SerTypes.SingleIRSpot>();
            // The _Original lists hold records exactly as deserialized, with no distance scaling,
            // and they are what Write saves.
            m_WeatherSnapshots_Original = new List<SerTypes.WeatherData>();
            m_SingleIRSpots_Original = new List<SerTypes.SingleIRSpot>();
        }

        /// <summary>
        /// Converts an older logfile by copying its settings and its row list. The file name gets
        /// the .paveproj extension, so Write creates a new project file instead of opening the
        /// source file; for example "road.log" becomes "road.paveproj".
        /// </summary>
        public LogfileV6(ILogfileV4 baseLog)
            : this()
        {
            Comment = baseLog.Comment;
            CreationDate = baseLog.CreationDate;
            Data = baseLog.Data;
            DistanceCorrectionFactor = baseLog.DistanceCorrectionFactor;
            FileName = Path.ChangeExtension(baseLog.FileName, ".paveproj");
            LayerThickness = baseLog.LayerThickness;
            Lift = baseLog.Lift;
            MaxTemperature = baseLog.MaxTemperature;
            MeasureHeight = baseLog.MeasureHeight;
            MinTemperature = baseLog.MinTemperature;
            NumberOfSensors = baseLog.NumberOfSensors;
            OperatorName = baseLog.OperatorName;
            PavingWidth = baseLog.PavingWidth;
            RoadwayID = baseLog.RoadwayID;
            RollingRadius = baseLog.RollingRadius;
            SampleRate = baseLog.SampleRate;
            SensorDistance = baseLog.SensorDistance;
            StartLocation = baseLog.StartLocation;
            StartStation = baseLog.StartStation;
            StartStationOffset = baseLog.StartStationOffset;
            StartTime = baseLog.StartTime;
            StationDistance = baseLog.StationDistance;
            StationsAscending = baseLog.StationsAscending;
            // Version 6 data is always handled as metric, whatever units the source logfile used.
            base._IsMetric = true;
            // _UseDistanceCorrection is not part of ILogfileV4, so it is read from each of the
            // four concrete logfile types. Any other implementation leaves the value that the
            // default constructor produced.
            if (baseLog is LogfileV4Bin)
                _UseDistanceCorrection = ((LogfileV4Bin)baseLog)._UseDistanceCorrection;

            else if (baseLog is LogfileV4Text)
                _UseDistanceCorrection = ((LogfileV4Text)baseLog)._UseDistanceCorrection;

            else if (baseLog is LogfileV5Bin)
                _UseDistanceCorrection = ((LogfileV5Bin)baseLog)._UseDistanceCorrection;

            else if (baseLog is LogfileV5Text)
                _UseDistanceCorrection = ((LogfileV5Text)baseLog)._UseDistanceCorrection;
        }

        /// <summary>
        /// Runs the V4 conversion first and then copies the list of sensors marked as off the mat,
        /// which only ILogfileV5 has.
        /// </summary>
        public LogfileV6(ILogfileV5 baseLog)
            : this((ILogfileV4)baseLog)
        {
            this.SensorsOffMat = baseLog.SensorsOffMat;
        }

        /// <summary>
        /// Records exactly as read from the file. Write serializes these lists and not the scaled
        /// copies.
        /// </summary>
        public List<SerTypes.SingleIRSpot> SingleIRSpots_Original
        {
            get { return m_SingleIRSpots_Original; }
            set { m_SingleIRSpots_Original = value; }
        }

        /// <summary>
        /// Weather snapshots as deserialized, with the stored distance left unscaled.
        /// </summary>
        public List<SerTypes.WeatherData> WeatherSnapshots_Original
        {
            get { return m_WeatherSnapshots_Original; }
            set { m_WeatherSnapshots_Original = value; }
        }

        /// <summary>
        /// Serializer used to read and write the project file.
        /// </summary>
        internal Serializers FileSerializer
        {
            // Read together with the serializer check in ReadProjectSettings,
            // DetermineGPSCoordinates, Read and Write.
            get { return m_FileSerializer; }
            set { m_FileSerializer = value; }
        }

        /// <summary>
        /// Turns one deserialized ThermalRow into a SampleRow. The stored fixed-point values are
        /// divided by 100 for distance and speed, and the distance is multiplied by
        /// DistanceCorrectionFactor when _UseDistanceCorrection is set. As side effects it updates
        /// m_LastThermalRowTimeStamp and widens MinTemperature and MaxTemperature.
        /// </summary>
        protected SampleRow ConvertToSampleRow(SerTypes.ThermalRow draraRenThermalRow, int rowIndex)
        {
            SampleRow row = new SampleRow(rowIndex);

            // The spots are built from the raw stored values. Write stores IRValue multiplied by
            // 10.
            row.CreateSampleSpots(draraRenThermalRow.Spots);
            // For example a stored distance of 12345 becomes 123.45; with factor 1.02 and
            // correction on it becomes 125.919. _UseDistanceCorrection is decided in
            // ApplyProjectSettings, which has to run before any row is converted.
            if (_UseDistanceCorrection)
                row.SetDistance(((double)draraRenThermalRow.Distance / 100.0) * DistanceCorrectionFactor);
            else
                row.SetDistance((double)draraRenThermalRow.Distance / 100.0);

            // A row without a position skips SetGPS, and its GPSPosition is not assigned.
            if (draraRenThermalRow.GPSPosition != null)
            {
                // The precise subclass carries the coordinates in degrees as doubles. Otherwise
                // the integer fields hold degrees times 100000, so 4812345 becomes 48.12345.
                if (draraRenThermalRow.GPSPosition is SerTypes.GPSPositionPrecise)
                    row.SetGPS(((SerTypes.GPSPositionPrecise)draraRenThermalRow.GPSPosition).GPSLongitudePrecise,
                               ((SerTypes.GPSPositionPrecise)draraRenThermalRow.GPSPosition).GPSLatitudePrecise);
                else
                    row.SetGPS((double)draraRenThermalRow.GPSPosition.GPSLongitude / 100000.0,
                               (double)draraRenThermalRow.GPSPosition.GPSLatitude / 100000.0);

                // The raw position object is kept so that Write can copy its satellite count and
                // signal quality back into the saved row.
                row.GPSPosition = draraRenThermalRow.GPSPosition;
            }
            // Speed is stored in hundredths, so 1250 becomes 12.5.
            row.SetSpeed((double)draraRenThermalRow.Speed / 100.0);
            row.SetTimeStamp(draraRenThermalRow.TimeStamp);
            row.SetUtcDateTime(draraRenThermalRow.TimeStamp); //Seems to be UTC All the time. 
            // Tracks the time stamp of the most recent row converted.
            m_LastThermalRowTimeStamp = draraRenThermalRow.TimeStamp;


            //min, max stuff 
            for (int i = 0; i < row.Spots.Length; i++)
            {
                // A spot at or below -100 is left out of the range, so -150 is ignored and -99.9
                // is counted. The sentinels set in ApplyProjectSettings make sure the first valid
                // spot replaces both limits.
                if (!(row.Spots[i].IRValue <= -100)) //> -99.99°C sind zulässig. andere sind bomben-sensoren.
                {
                    MinTemperature = Math.Min(MinTemperature, row.Spots[i].IRValue);
                    MaxTemperature = Math.Max(MaxTemperature, row.Spots[i].IRValue);
                }
            }

            return row;
        }

        /// <summary>
        /// Converts a stored pave event into the application's PaveEvent. Per .NET rules,
        /// ToUniversalTime leaves a Utc value unchanged and treats Local or Unspecified values as
        /// local time, and the kind is then forced to Utc.
        /// </summary>
        protected PaveEvent ConvertToPPMPaveEvent(SerTypes.PaveEventV2 paveEventV2)
        {
            PaveEvent ret = new PaveEvent()
            {
                EventNr = paveEventV2.EventNr,
                Text = paveEventV2.Text,
                TimeStamp = DateTime.SpecifyKind(paveEventV2.TimeStamp.ToUniversalTime(), DateTimeKind.Utc), /* ToUniversalTime() ensures timestamps in app data are converted */
            };
            return ret;
        }

        /// <summary>
        /// Apply project settings.
        /// </summary>
        /// <param name="draraRenSettings">210sa dynamic drararen project settings</param>
        public virtual void ApplyProjectSettings(SerTypes.ProjectSettings draraRenSettings)
        {
            // Copies the deserialized settings into this logfile. The stored units differ from the
            // in-memory ones for layer thickness, rolling radius and segment length, and
            // PopulateProjectSettingsToBeWritten reverses each scaling.
            CreationDate = draraRenSettings.CreationDate;
            StartTime = draraRenSettings.StartTime;
            OperatorName = draraRenSettings.OperatorName;
            RoadwayID = draraRenSettings.RoadwayID;
            StartLocation = draraRenSettings.StartLocation;
            Comment = draraRenSettings.Comment;
            Lift = draraRenSettings.Lift;
            base._IsMetric = true; //210sa drararen saves all data metric

            // Layer thickness and rolling radius are stored divided by 100 and are multiplied back
            // here, so a stored 0.05 becomes 5.0. Write divides by 100 again.
            LayerThickness = draraRenSettings.LayerThickness * 100.0;
            PavingWidth = draraRenSettings.PavingWidth;
            // SampleRate is taken from RowSpace, which Write fills with (int)SampleRate, so a rate
            // of 12.7 comes back as 12.
            SampleRate = draraRenSettings.RowSpace;
            RollingRadius = draraRenSettings.RollingRadius * 100.0;
            SensorDistance = draraRenSettings.SpotSpace;
            MeasureHeight = draraRenSettings.BeamLength;
            NumberOfSensors = draraRenSettings.NumberOfSensors;
            DeviceID = draraRenSettings.DeviceID;
            DistanceCorrectionFactor = draraRenSettings.DistanceCorrectionFactor;
            // Sentinels for the min/max loop in ConvertToSampleRow. If no spot in the file is
            // above -100, they stay at -1000 and +1000.
            MaxTemperature = -1000;
            MinTemperature = +1000;
            MotionDataProviderUsed = draraRenSettings.MotionDataProviderUsed;
            PaverID = draraRenSettings.PaverID;
            // Segment length is stored as whole hundredths, so 4572 becomes 45.72.
            SegmentLength = (double)draraRenSettings.SegmentLength / 100.0;
            ShouldIgnoreSensors = draraRenSettings.ShouldIgnoreSensors;
            StartStation = draraRenSettings.StartStation;
            StartStationOffset = draraRenSettings.StartStationOffset;
            StationDistance = draraRenSettings.StationDistance;
            StationsAscending = draraRenSettings.StationsAscending;
            ThermalDataProviderUsed = draraRenSettings.ThermalDataProviderUsed;
            UniqueID = draraRenSettings.UniqueID;
            UseMINDSUpload = draraRenSettings.UseMINDSUpload;

            // A factor of zero or less is replaced by 1.0. Without this, the scaling in Read would
            // zero or flip distances and the division in Write would divide by zero.
            if (DistanceCorrectionFactor <= 0)
                DistanceCorrectionFactor = 1.0; // nicht simmuliert.         

            // The stored array has one flag per sensor index. For example [false, true, true] adds
            // SensorOffMat entries for sensors 1 and 2.
            this.SensorsOffMat = new List<ISensorOffMat>();
            for (int i = 0; i < draraRenSettings.SensorsOffMat.Length; i++)
            {
                if (draraRenSettings.SensorsOffMat[i])
                    this.SensorsOffMat.Add(new SensorOffMat(i));
            }

            // This may block until user input is received.
            if (DistanceCorrectionFactor != 1.0
                && CustomReadEventOccured != null)
            {
                // This is reached only when the factor is not 1.0 and a handler is subscribed;
                // with no subscriber, _UseDistanceCorrection keeps its previous value. The handler
                // has to set e.Handled, possibly from another thread, because this reading thread
                // polls every 100 ms until that happens.
                logger.Debug("  DistanceCorrectionFactor is {0}. Firing CustomReadEventOccured.", DistanceCorrectionFactor);                
                DistanceCorrectionEventArgs e = new DistanceCorrectionEventArgs(DistanceCorrectionFactor);
                CustomReadEventOccured(this, e);
                while (!e.Handled)
                    Thread.Sleep(100);

                // This choice controls whether ConvertToSampleRow multiplies row distances by the
                // factor and whether Write divides them again.
                _UseDistanceCorrection = e.UseDistanceCorrection;
            }
        }

        /// <summary>
        /// Builds the settings object that Write serializes into the header block. It is the
        /// reverse of ApplyProjectSettings, and Write serializes whatever object an override
        /// returns.
        /// </summary>
        protected virtual object PopulateProjectSettingsToBeWritten()
        {
            SerTypes.ProjectSettings ret = new SerTypes.ProjectSettings();
            ret.Comment = Comment;
            ret.CreationDate = CreationDate;
            ret.DeviceID = DeviceID;
            ret.DistanceCorrectionFactor = DistanceCorrectionFactor;
            // Divided by 100 to match the multiplication in ApplyProjectSettings.
            ret.LayerThickness = LayerThickness / 100.0;
            ret.Lift = Lift;
            ret.BeamLength = MeasureHeight;
            ret.MotionDataProviderUsed = MotionDataProviderUsed;
            ret.NumberOfSensors = this.NumberOfSensors;
            ret.OperatorName = OperatorName;
            ret.PaverID = PaverID;
            ret.PavingWidth = PavingWidth;
            ret.RollingRadius = RollingRadius / 100.0;
            // RowSpace is the only value ApplyProjectSettings reads back, and the int cast drops
            // any fraction of the rate.
            ret.RowSpace = (int)SampleRate;
            ret.SampleRate = SampleRate;
            // 45.72 becomes 4572. The cast truncates, so 45.729 also becomes 4572.
            ret.SegmentLength = (int)(this.SegmentLength * 100.0);
            ret.ShouldIgnoreSensors = ShouldIgnoreSensors;
            ret.SpotSpace = SensorDistance;
            ret.StartTime = StartTime;
            ret.ThermalDataProviderUsed = this.ThermalDataProviderUsed;
            ret.UniqueID = UniqueID;
            ret.UseMINDSUpload = UseMINDSUpload;
            ret.RoadwayID = RoadwayID;
            ret.StartLocation = StartLocation;
            // The int cast drops any fractional part of the start station.
            ret.StartStation = (int)StartStation;
            ret.StartStationOffset = StartStationOffset;
            ret.StationDistance = StationDistance;
            ret.StationsAscending = StationsAscending;
            // The array is as long as NumberOfSensors. Sensors whose index falls outside it are
            // skipped, so they are not marked in the file.
            ret.SensorsOffMat = new bool[this.NumberOfSensors];
            if (SensorsOffMat != null)
            {
                foreach (SensorOffMat sensor in SensorsOffMat)
                {
                    int index = sensor.Index;
                    if (index >= 0 && index < ret.SensorsOffMat.Length)
                        ret.SensorsOffMat[index] = true;
                }
            }
            return ret;
        }

        /// <summary>
        /// Opens the project file, seeks past the header text and deserializes the first object
        /// after it. Anything other than ProjectSettings is logged and reported as
        /// LogfileCurruptedException. Read calls this before it reads any record.
        /// </summary>
        public SerTypes.ProjectSettings ReadProjectSettings()
        {
            using (FileStream fs = new FileStream(this.FileName, FileMode.Open, FileAccess.Read))
            {
                BinaryFormatter formatter = null;

                if (this.FileSerializer == Serializers.SerTypesSerializer)
                {
                    // Header text and Write use the same string, so the settings always start at
                    // byte 12.
                    fs.Position = "PaveProj0002".Length; // skip the file header text
                    formatter = new SerTypesSerializer(fs);
                }
                
                object o = formatter.Deserialize();

                if (o is SerTypes.ProjectSettings)
                    return (SerTypes.ProjectSettings)o;
                else
                {
                    logger.Error("DraraRen Settings could not be deserialized. FileName=" + FileName);
                    throw new LogfileCurruptedException("Could not deserialize DraraRen settings.") {Source = "LogfileV6"};                    
                }
            }
        }

        /// <summary>
        /// Cache for the first usable GPS position. Null means it has not been found yet, so if a
        /// scan finds nothing, every later get scans the file again.
        /// </summary>
        SerTypes.GPSPosition m_GPSCoordinates = null;
        public SerTypes.GPSPosition GPSCoordinates
        {
            get
            {
                if (m_GPSCoordinates == null)
                {
                    // Try to determine gps coordinates.
                    DetermineGPSCoordinates();
                }
                return m_GPSCoordinates;
            }                     
        }

        /// <summary>
        /// Loop over gps positions in order to find first valid
        /// position (min satellite, signal quality etc).
        /// </summary>
        private void DetermineGPSCoordinates()
        {
            // The scan reads at most a 50000-byte window at a time, starting at
            // c_ProjectSettingsMaxSize. It stops at the first thermal row whose position passes
            // the checks below.
            logger.Trace("BEGIN DetermineGPSCoordinates");
            try
            {
                // The window is refilled whenever fewer than 10000 bytes of the array remain after
                // the stream position.
                int chunkSize = 50000;
                int copyIncrementor = 10000;
                int bytesRead = 0;
                int numberOfBytesToCopy = 0;
                int maxBufferLength = 0;
                long bytesDeserialized = 0;
                long bytesDeserializedPrev = 0;
                byte[] tanksData = new byte[chunkSize];

                // The MemoryStream wraps the fixed array, so its Length stays 50000 even when the
                // file supplied fewer bytes. maxBufferLength marks how far the bytes are valid.
                using (MemoryStream buffer = new MemoryStream(tanksData))
                {
                    BinaryFormatter formatter = null;

                    if (this.FileSerializer == Serializers.SerTypesSerializer)
                    {
                        formatter = new SerTypesSerializer(buffer);
                    }

                    using (FileStream fs = new FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.Read))
                    {
                        // Record data always begins at this offset because Write pads the settings
                        // block up to it.
                        fs.Position = c_ProjectSettingsMaxSize; // Skip the header
                        bytesRead = fs.Read(tanksData, 0, chunkSize);
                        maxBufferLength = bytesRead;

                        // The loop stops at the end of the valid bytes, not at the end of the
                        // array.
                        while (buffer.Position < maxBufferLength)
                        {
                            // Try to serialize the message:
                            bytesDeserializedPrev = buffer.Position;
                            object o = formatter.Deserialize();
                            bytesDeserialized += buffer.Position - bytesDeserializedPrev;

                            // Read more data into header if not enough data was available (i.e. if the length of the next message does not fit in the buffer):
                            numberOfBytesToCopy = (int)buffer.Length - (int)buffer.Position;
                            // The unread tail is moved to the start of the array and the rest is
                            // filled from the file. For example, at position 42000 the last 8000
                            // bytes are copied to offset 0, up to 42000 more bytes are read after
                            // them, and maxBufferLength becomes 8000 plus the bytes read.
                            if (numberOfBytesToCopy < copyIncrementor)
                            {
                                buffer.Read(tanksData, 0, numberOfBytesToCopy);
                                bytesRead = fs.Read(tanksData, numberOfBytesToCopy, chunkSize - numberOfBytesToCopy);
                                buffer.Position = 0;
                                maxBufferLength = numberOfBytesToCopy + bytesRead;
                            }

                            // Pave events, weather snapshots and single spots are deserialized
                            // only to move past them.
                            if (o != null && o is SerTypes.ThermalRow)
                            {
                                SerTypes.ThermalRow row = o as SerTypes.ThermalRow;
                                
                                // start with the first GPSPositionWithQuality by sorting it out
                                // further down in the code. 
                                if (row.GPSPosition is SerTypes.GPSPositionWithQuality) 
                                {
                                    SerTypes.GPSPositionWithQuality gpsPos = row.GPSPosition as SerTypes.GPSPositionWithQuality;

                                    // A position with quality data is accepted only with more than
                                    // 4 satellites and a signal quality value below 40. For
                                    // example, 5 satellites with quality 30 is accepted and 4
                                    // satellites is rejected; a rejected position lets the scan go
                                    // on to the next row.
                                    if (gpsPos.SatelliteCount > 4 && gpsPos.SignalQuality < 40)
                                    {
                                        m_GPSCoordinates = gpsPos; 
                                        break;
                                    }
                                }
                                else if (row.GPSPosition != null)
                                {
                                    // set first non null gps position as the coordinates                                 
                                    m_GPSCoordinates = row.GPSPosition;
                                    break;
                                }
                            }
                        }
                    }
                }
            }
            catch (SerializationException e)
            {
                // Any failure is only logged as a warning and leaves m_GPSCoordinates null, so the
                // property returns null.
                logger.Warn(e,"Could not determine gps position");               
            }
            catch (Exception e)
            {
                // ungültige Werte.
                logger.Warn(e,"Could not determine gps position");
            }
        }
               
        /// <summary>
        /// Spot copies whose distance is scaled by DistanceCorrectionFactor and, if enabled,
        /// rescaled from GPS. The Excel export reads this list.
        /// </summary>
        List<SerTypes.SingleIRSpot> m_SingleIRSpots = null;
        public List<SerTypes.SingleIRSpot> SingleIRSpots
        {
            get { return m_SingleIRSpots; }
            set { m_SingleIRSpots = value; }
        }

        /// <summary>
        /// Weather copies with scaled distances, used by ExportWeatherDataToExcel.
        /// </summary>
        List<SerTypes.WeatherData> m_WeatherSnapshots = null;
        public List<SerTypes.WeatherData> WeatherSnapshots
        {
            get { return m_WeatherSnapshots; }
            set { m_WeatherSnapshots = value; }
        }

        /// <summary>
        /// Filled by Read and written unchanged by Write.
        /// </summary>
        protected List<SerTypes.WeatherData> m_WeatherSnapshots_Original = null;
        protected List<SerTypes.SingleIRSpot> m_SingleIRSpots_Original = null;

        /// <summary>
        /// Background loader. The state argument is the LogfileStreamingResult used to report
        /// progress, completion or an error. _LoadingFinishedCallback is called afterwards whether
        /// reading succeeded or failed.
        /// </summary>
        protected override void Read(object state)
        {
            logger.Trace("BEGIN Load LogfileV6 (Thread)");

            // The as cast gives null for any other state type.
            LogfileStreamingResult result = state as LogfileStreamingResult;

            try
            {                
                //1. settings einlesen.
                logger.Debug("Reading log file header");
                // The settings must be applied first: DistanceCorrectionFactor,
                // _UseDistanceCorrection and the min/max sentinels are all used while the records
                // are converted.
                SerTypes.ProjectSettings draraRenSettings = ReadProjectSettings();
                ApplyProjectSettings(draraRenSettings);

                //2. Daten einlesen.
                logger.Debug("Reading log file data");
                List<ISampleRow> rows = new List<ISampleRow>();

                //2b. Daten einlesen.
                int chunkSize = (int) new FileInfo(this.FileName).Length;
                // The window is the length of the whole file, and a refill happens only when fewer
                // than c_ProjectSettingsMaxSize bytes remain after the position, so the first read
                // already holds every record byte.
                int copyIncrementor = c_ProjectSettingsMaxSize;
                int bytesRead = 0;
                int numberOfBytesToCopy = 0;
                int maxBufferLength = 0;
                long bytesDeserialized = 0;
                long bytesDeserializedPrev = 0;
                
                // The array size is the file length cast to int.
                byte[] tanksData = new byte[chunkSize];

                using (MemoryStream buffer = new MemoryStream(tanksData))
                {                    
                    BinaryFormatter formatter = null;

                    if (this.FileSerializer == Serializers.SerTypesSerializer)
                    {
                        formatter = new SerTypesSerializer(buffer);
                    }

                    using (FileStream fs = new FileStream(this.FileName, FileMode.Open, FileAccess.Read, FileShare.Read))
                    {
                        fs.Position = c_ProjectSettingsMaxSize; // Skip the header
                        // Progress is measured over the record bytes only. For example, in a
                        // 1,100,000-byte file the denominator is 1,000,000, so 250,000 bytes
                        // deserialized gives 25 percent.
                        double progressBarDivider = fs.Length - c_ProjectSettingsMaxSize;
                        bytesRead = fs.Read(tanksData, 0, chunkSize);
                        maxBufferLength = bytesRead;

                        // Row indices given to SampleRow start at 1 and count thermal rows only.
                        int rowIndex = 1;
                        while (buffer.Position < maxBufferLength)
                        {
                            // Try to serialize the message:
                            bytesDeserializedPrev = buffer.Position;
                            object o = formatter.Deserialize();
                            bytesDeserialized += buffer.Position - bytesDeserializedPrev;

                            result.SetProgressPercentage((int)(((double)bytesDeserialized / progressBarDivider) * 100d));

                            // Read more data into header if not enough data was available (i.e. if the length of the next message does not fit in the buffer):
                            numberOfBytesToCopy = (int)buffer.Length - (int)buffer.Position;
                            // Same tail-copy refill as in DetermineGPSCoordinates, with a
                            // threshold equal to c_ProjectSettingsMaxSize.
                            if (numberOfBytesToCopy < copyIncrementor)
                            {
                                buffer.Read(tanksData, 0, numberOfBytesToCopy);
                                bytesRead = fs.Read(tanksData, numberOfBytesToCopy, chunkSize - numberOfBytesToCopy);
                                buffer.Position = 0;
                                maxBufferLength = numberOfBytesToCopy + bytesRead;
                            }

                            if (o != null)
                            {
                                if (o is SerTypes.ThermalRow)
                                {
                                    SerTypes.ThermalRow row = o as SerTypes.ThermalRow;
                                    // Each converted row also updates the temperature range and
                                    // the last time stamp.
                                    SampleRow ret = this.ConvertToSampleRow(row, rowIndex++);
                                    rows.Add(ret);
                                }
                                else if (o is SerTypes.PaveEventV2)
                                {
                                    PaveEvent e = ConvertToPPMPaveEvent(o as SerTypes.PaveEventV2);
                                    PaveEvents.Add(e);
                                }
                                else if (o is SerTypes.WeatherData)
                                {
                                    // The original is kept for Write. The clone's distance is
                                    // multiplied by the factor and truncated, so 10000 with factor
                                    // 1.05 becomes 10500. Unlike thermal rows, this scaling does
                                    // not depend on _UseDistanceCorrection.
                                    m_WeatherSnapshots_Original.Add(o as SerTypes.WeatherData);
                                    SerTypes.WeatherData data = (o as SerTypes.WeatherData).Clone() as SerTypes.WeatherData;
                                    data.Distance = (int)((double)data.Distance * DistanceCorrectionFactor);
                                    m_WeatherSnapshots.Add(data);
                                }
                                else if (o is SerTypes.SingleIRSpot)
                                {
                                    m_SingleIRSpots_Original.Add(o as SerTypes.SingleIRSpot);
                                    SerTypes.SingleIRSpot data = (o as SerTypes.SingleIRSpot).Clone() as SerTypes.SingleIRSpot;
                                    // The copy is given the original's GPSPosition object, so both
                                    // lists refer to the same position instance.
                                    data.GPSPosition = (o as SerTypes.SingleIRSpot).GPSPosition;
                                    data.Distance = (int)((double)data.Distance * DistanceCorrectionFactor);
                                    m_SingleIRSpots.Add(data);
                                }
                            }
                        }
                    }
                }

                // Optional step that rescales every distance so that the whole run matches the GPS
                // path length.
                if (CommonSettings.GetInstance().UseGPSCalculatedDistances)
                {
                    // At least two rows are needed to measure a GPS path.
                    if (rows.Count > 1)
                    {
                        List<double> gpsDistances = new List<double>();
                        int lastIndex = 0;
                        double D = 0;
                        for (int i = 1; i < rows.Count; i++)
                        {
                            // Rows are sampled at least 10 distance units apart, measured from the
                            // last sampled row. With distances 0, 4, 11, 15 and 23, it measures 0
                            // to 11 and then 11 to 23, and the tail segment below then has zero
                            // length.
                            if (rows[i].Distance - 10 - rows[lastIndex].Distance >= 0)
                            {
                                D = haversine(rows[lastIndex].GPSLatitude,
                                              rows[lastIndex].GPSLongitude,
                                              rows[i].GPSLatitude,
                                              rows[i].GPSLongitude);
                                gpsDistances.Add(D);
                                lastIndex = i;
                            }
                        }
                        // Adds the stretch from the last sampled row to the final row. It is zero
                        // when the final row was sampled last.
                        D = haversine(rows[lastIndex].GPSLatitude,
                                      rows[lastIndex].GPSLongitude,
                                      rows[rows.Count - 1].GPSLatitude,
                                      rows[rows.Count - 1].GPSLongitude);
                        gpsDistances.Add(D);

                        double totalGpsDistance = 0;
                        for (int i = 0; i < gpsDistances.Count; i++)
                            totalGpsDistance += gpsDistances[i];

                        // haversine returns kilometres, so it is multiplied by 1000 to give metres
                        // and divided by the distance span of the rows. For example, 0.105 km of
                        // GPS path over a span of 100 m gives a factor of 1.05. The scaling is
                        // applied relative to rows[0], so the first row keeps its own distance.
                        double factor = 1000 * totalGpsDistance / (rows[rows.Count - 1].Distance - rows[0].Distance);

                        //renormalize the distances, setting the first one to 0
                        for (int i = 0; i < rows.Count; i++)
                            ((SampleRow)rows[i]).SetDistance(rows[0].Distance + factor * (rows[i].Distance - rows[0].Distance));

                        // Weather and spot distances are in hundredths. They are turned into
                        // metres, rescaled around the first row's distance and turned back. With a
                        // first distance of 0 and factor 1.05, 10000 becomes 100 m, then 105 m,
                        // then 10500.
                        for (int i = 0; i < m_WeatherSnapshots.Count; i++)
                            m_WeatherSnapshots[i].Distance = (int)(100.0 * (rows[0].Distance + factor * ((0.01 * m_WeatherSnapshots[i].Distance) - rows[0].Distance)));

                        for (int i = 0; i < m_SingleIRSpots.Count; i++)
                            m_SingleIRSpots[i].Distance = (int)(100.0 * (rows[0].Distance + factor * ((0.01 * m_SingleIRSpots[i].Distance) - rows[0].Distance)));
                    }
                }

                // Data is replaced only after every step has succeeded. After an exception it
                // keeps its earlier value.
                Data = rows;
                result.SetProgressPercentage(100);
                result.SetIsFinished(true);
            }
            catch (SerializationException ex)
            {
                // A deserialization failure is reported to the caller as a corrupted-file error,
                // not as the raw exception.
                logger.Error(ex,"Could not serialize logfile");
                LogfileCurruptedException lfce = new LogfileCurruptedException("The pave project file is corrupted. This error occurs when the file has been changed outside DraraRen (mobile application).");
                lfce.Source = "LogfileV6";
                result.SetError(lfce);
            }
            catch (Exception e)
            {                
                logger.Error(e,"Could not read logfile");
                result.SetError(e);
            }

            // The callback runs after success and after errors alike, and it receives the same
            // result object.
            if (_LoadingFinishedCallback != null)
                this._LoadingFinishedCallback(result);

            logger.Trace("END Load LogfileV6");
        }

        /// <summary>
        /// Background writer that reports through the LogfileStreamingResult state and then calls
        /// _WritingFinishedCallback whether writing succeeded or failed.
        /// </summary>
        protected override void Write(object state)
        {
            logger.Trace("BEGIN Write LogfileV6 (Thread).");
            LogfileStreamingResult result = state as LogfileStreamingResult;
            try
            {
                //0. Check if the file already exists. head section is only written once. 
                bool shouldWriteThermalData = false;
                // The header text and the records are written only when the file does not exist
                // yet. For an existing file, only the settings block is rewritten, and the records
                // already after c_ProjectSettingsMaxSize stay as they are.
                if (!File.Exists(this.FileName))
                {
                    using (FileStream fs = new FileStream(this.FileName, FileMode.Create, FileAccess.Write))
                    {
                        string chunck = "PaveProj0002";
                        byte[] buffer = System.Text.Encoding.ASCII.GetBytes(chunck);
                        fs.Write(buffer, 0, buffer.Length);
                    }

                    // A new file with Data null gets only the header and the settings.
                    if (Data != null)
                        shouldWriteThermalData = true;
                }

                //Write Data.
                using (FileStream fs = new FileStream(this.FileName, FileMode.OpenOrCreate, FileAccess.ReadWrite))
                {
                    BinaryFormatter formatter = null;

                    if (this.FileSerializer == Serializers.SerTypesSerializer)
                    {
                        // The settings go right after the 12-byte header text, where
                        // ReadProjectSettings looks for them.
                        fs.Position = "PaveProj0002".Length; // do not overwrite the file header text
                        formatter = new SerTypesSerializer(fs);
                    }

                    object o = PopulateProjectSettingsToBeWritten();
                    formatter.Serialize(o);

                    // Fill up with zeros if anything is left.
                    byte[] fillUpBuffer = new byte[c_ProjectSettingsMaxSize - fs.Position];
                    // Zero-fills up to c_ProjectSettingsMaxSize, so records always start at the
                    // offset where Read and DetermineGPSCoordinates seek.
                    fs.Write(fillUpBuffer, 0, fillUpBuffer.Length);

                    //write our data.
                    if (shouldWriteThermalData)
                    {
                        // A new formatter is created on the same stream, now positioned after the
                        // padding.
                        if (this.FileSerializer == Serializers.SerTypesSerializer)
                            formatter = new SerTypesSerializer(fs);

                        //Write all PaveEvents.
                        foreach (PaveEvent ppmPaveEvent in this.PaveEvents)
                        {
                            // A null event text is saved as an empty string.
                            SerTypes.PaveEventV2 draraRenEvent = new SerTypes.PaveEventV2();
                            draraRenEvent.TimeStamp = ppmPaveEvent.TimeStamp;
                            draraRenEvent.EventNr = ppmPaveEvent.EventNr;
                            draraRenEvent.Text = (ppmPaveEvent.Text == null) ? String.Empty : ppmPaveEvent.Text;
                            formatter.Serialize(draraRenEvent);
                        }

                        //Original Weather and SingleSpots
                        foreach (SerTypes.WeatherData data in m_WeatherSnapshots_Original)
                            formatter.Serialize(data);

                        // The originals are written instead of the scaled copies, so the factor
                        // that Read applies on reload is not applied twice.
                        foreach (SerTypes.SingleIRSpot data in m_SingleIRSpots_Original)
                            formatter.Serialize(data);

                        //Write Data.
                        for (int i = 0; i < Data.Count; i++)
                        {
                            // Null rows are skipped, but they still count toward progress.
                            if (Data[i] != null)
                            {
                                SerTypes.ThermalRow row = new SerTypes.ThermalRow();
                                
                                // Dividing by the factor undoes the multiplication in
                                // ConvertToSampleRow. For example, 105 m with factor 1.05 is
                                // stored as 10000.
                                if (_UseDistanceCorrection)
                                    row.Distance = (int)Math.Round((Data[i].Distance / DistanceCorrectionFactor) * 100);
                                else
                                    row.Distance = (int)Math.Round((Data[i].Distance) * 100);

                                // Every row is saved with a precise position that carries both the
                                // rounded integers (degrees times 100000, so 48.123456 becomes
                                // 4812346) and the exact doubles.
                                row.GPSPosition = new SerTypes.GPSPositionPrecise((int)Math.Round(Data[i].GPSLatitude * 100000), (int)Math.Round(Data[i].GPSLongitude * 100000)) { GPSLatitudePrecise = Data[i].GPSLatitude, GPSLongitudePrecise = Data[i].GPSLongitude };
                                // When the row came from a position with quality data, its
                                // satellite count and signal quality are copied so the GPS scan
                                // can check them after a reload.
                                if ((Data[i] as SampleRow).GPSPosition is SerTypes.GPSPositionWithQuality)
                                {
                                    (row.GPSPosition as SerTypes.GPSPositionPrecise).SatelliteCount = ((Data[i] as SampleRow).GPSPosition as SerTypes.GPSPositionWithQuality).SatelliteCount;
                                    (row.GPSPosition as SerTypes.GPSPositionPrecise).SignalQuality = ((Data[i] as SampleRow).GPSPosition as SerTypes.GPSPositionWithQuality).SignalQuality;
                                }
                                // Speed is stored as a short in hundredths, so 12.34 becomes 1234.
                                row.Speed = (short)Math.Round(Data[i].Speed * 100);
                                row.Spots = new short[Data[i].Spots.Length];
                                
                                // For example, 145.67 becomes 1457.
                                for (int j = 0; j < row.Spots.Length; j++)
                                    // Spot temperature is -200°C - +420°C with 0.1deg resolution.
                                    // We rescale it to Int16 using a factor of 10.
                                    row.Spots[j] = (short)Math.Round(Data[i].Spots[j].IRValue * 10.0f);
                                
                                // The UTC time is stored, which ConvertToSampleRow reads back into
                                // both the time stamp and the UTC time.
                                row.TimeStamp = Data[i].UtcDateTime;
                                formatter.Serialize(row);
                            }
                            // Progress is based on the row index; row 500 of 1000 reports 50
                            // percent.
                            result.SetProgressPercentage((int) (((double) i/(double) Data.Count)*100.0));
                        }
                    }
                }

                result.SetProgressPercentage(100);
                result.SetIsFinished(true);
            }
            catch (Exception e)
            {
                // Any failure, including the zero-fill array size error, is passed to the caller
                // through the result.
                logger.Error(e,"Could not write logfile");
                result.SetError(e);
            }
            logger.Trace("  Calling WritingFinishedCallback.");            
            if (_WritingFinishedCallback != null)
                _WritingFinishedCallback(result);
            logger.Trace("END Write LogfileV6.");
        }

        #region helpfunctions

        /// <summary>
        /// Great-circle distance in kilometres on a sphere with a radius of 6371 km. For example,
        /// two points 0.001 degrees of latitude apart give about 0.111 km.
        /// </summary>
        public double haversine(double lat1, double lon1, double lat2, double lon2)
        {
            double R = 6371; // Radius of the earth in km
            double latRad1 = 0.017453292519943295 * lat1; // Convert degrees to radians
            double latRad2 = 0.017453292519943295 * lat2; // Convert degrees to radians
            double deltalat = 0.017453292519943295 * (lat2 - lat1); // Delta in radians
            double deltalon = 0.017453292519943295 * (lon2 - lon1); // Delta in radians

            double sinLat = Math.Sin((0.5) * deltalat);
            double cosLat = Math.Cos(latRad1) * Math.Cos(latRad2);
            double sinLon = Math.Sin((0.5) * deltalon);

            double d = sinLat * sinLat + cosLat * sinLon * sinLon;
            // The atan2 form of the central angle, taken from the haversine term d.
            double theta = 2 * Math.Atan2(Math.Sqrt(d), Math.Sqrt(1 - d));
            double distance = R * theta;
            return distance;
        }

        #endregion

        #region Excel Export.
        /// <summary>
        /// Writes the base header lines first, then seven version 6 lines, each made of a localized
        /// label, the separator and the value.
        /// </summary>
        public override void ExportHeaderToExcel(StreamWriter sw, IUnits units)
        {
            base.ExportHeaderToExcel(sw, units);
            sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV6_ShouldIgnoreSensors") + LogfileV4Bin.s_ValueSeperator + m_ShouldIgnoreSensors);
            sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV6_ThermalDataProviderUsed") + LogfileV4Bin.s_ValueSeperator + m_ThermalDataProviderUsed);
            sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV6_MotionDataProviderUsed") + LogfileV4Bin.s_ValueSeperator + m_MotionDataProviderUsed);
            sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV6_UniqueID") + LogfileV4Bin.s_ValueSeperator + m_UniqueID);
            sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV6_PaverID") + LogfileV4Bin.s_ValueSeperator + m_PaverID);
            sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV6_DeviceID") + LogfileV4Bin.s_ValueSeperator + m_DeviceID);
            sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV6_UseMindsUpload") + LogfileV4Bin.s_ValueSeperator + m_UseMINDSUpload);
        }

        /// <summary>
        /// Writes one table per sensor ID. The IDs are collected from the start of the list until
        /// the first ID repeats, so IDs 1, 2, 1, 2 give tables for 1 and 2. An ID that first
        /// appears after a repeat gets no table.
        /// </summary>
        public override void ExportSingleIRValuesToExcel(StreamWriter sw, IUnits units)
        {
            // Movoto has only one sensor, but code is ready for
            //  more that one.  ASSUMPTION: SensorID's are in the
            //  same order in SingleIRSpots array just like it
            //  is in the probe array of data storage
           
            List<byte> distinctSensorIDs = new List<byte>();
            // The scan stops at the first repeated ID.
            for(int i = 0; i < m_SingleIRSpots.Count; i++)
            {
                if(distinctSensorIDs.Contains(m_SingleIRSpots[i].SensorID))
                {
                    break;
                }
               distinctSensorIDs.Add(m_SingleIRSpots[i].SensorID);
            }
         
            foreach (byte sensorID in distinctSensorIDs)
            {                
                sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV6_SingleIRSensor")
                             + " (ID " + sensorID + ")");

                // Header
                sw.Write(Strings.Strings.GetInstance().GetString("CSV_DataIndex") + LogfileV4Bin.s_ValueSeperator);
                sw.Write(Strings.Strings.GetInstance().GetString("CSV_TimeStamp") + LogfileV4Bin.s_ValueSeperator);
                sw.Write(Strings.Strings.GetInstance().GetString("CSV_Distance") + " [" + units.HighDistance + "]" + LogfileV4Bin.s_ValueSeperator);
                sw.Write(Strings.Strings.GetInstance().GetString("LogV6_SingleIRSensorTemperature") + " [" + units.Degree + "]" + LogfileV4Bin.s_ValueSeperator);
                sw.WriteLine();

                // Every spot in the list is checked against the current sensor ID.
                for (int i = 0; i < m_SingleIRSpots.Count; i++)
                {
                    if (m_SingleIRSpots[i].SensorID == sensorID)
                    {
                       StringBuilder sb = new StringBuilder();
                       // The number is the position in the whole list, so in the 1, 2, 1, 2
                       // example sensor 2's rows are numbered 2 and 4.
                       sb.Append(i+1); // trick: incremental row numbering.
                       sb.Append(LogfileV4Bin.s_ValueSeperator);
                       sb.Append(m_SingleIRSpots[i].TimeStamp.ToLocalTime().ToString());
                       sb.Append(LogfileV4Bin.s_ValueSeperator);
                       // For example, 12345 gives 123.45 m before conversion to the chosen unit.
                       sb.Append(units.ConvertHighDistanceToCurrent(0.01 * m_SingleIRSpots[i].Distance));  // distance is cm. convert to metric.
                       sb.Append(LogfileV4Bin.s_ValueSeperator);                       
                       // For example, a stored 1456 gives 145.6 before unit conversion.
                       sb.Append(units.ConvertDegreesToCurrent(0.1 * m_SingleIRSpots[i].IRValue).ToString("0.0"));  // sensor temperature is °C * 10. Convert to metric.
                       sb.Append(LogfileV4Bin.s_ValueSeperator);
                       sw.WriteLine(sb.ToString());
                    }
                }
                sw.WriteLine();
           }
        }

        /// <summary>
        /// Writes nothing when there are no snapshots. The two branches differ only in the unit
        /// labels and the wind-speed factor.
        /// </summary>
        public override void ExportWeatherDataToExcel(StreamWriter sw, IUnits units)
        {
            // MOVOTO unit weather 
            if (m_WeatherSnapshots.Count == 0)
                return;
         
            sw.WriteLine(Strings.Strings.GetInstance().GetString("LogV6_WeatherData"));

            // Header
            sw.Write(Strings.Strings.GetInstance().GetString("CSV_DataIndex") + LogfileV4Bin.s_ValueSeperator);
            sw.Write(Strings.Strings.GetInstance().GetString("CSV_TimeStamp") + LogfileV4Bin.s_ValueSeperator);
            sw.Write(Strings.Strings.GetInstance().GetString("CSV_Distance") + "[" + (units.IsMetric ? "m" : "ft") + "]" + LogfileV4Bin.s_ValueSeperator);
            sw.Write(Strings.Strings.GetInstance().GetString("LogV6_WeatherData_GPSPosition") + LogfileV4Bin.s_ValueSeperator);
            sw.Write(Strings.Strings.GetInstance().GetString("LogV6_WeatherData_AirTemperature") + " [" + (units.IsMetric ? "°C" : "°F") + "]" + LogfileV4Bin.s_ValueSeperator);
            sw.Write(Strings.Strings.GetInstance().GetString("LogV6_WeatherData_AirPressure") + " [hPa]" + LogfileV4Bin.s_ValueSeperator);
            sw.Write(Strings.Strings.GetInstance().GetString("LogV6_WeatherData_AirHumidity") + " [%]" + LogfileV4Bin.s_ValueSeperator);
            sw.Write(Strings.Strings.GetInstance().GetString("LogV6_WeatherData_WindSpeed") + " [" + (units.IsMetric ? "km/h" : "mph") + "]");
            sw.WriteLine();

            for (int i = 0; i < m_WeatherSnapshots.Count; i++)
            {
                StringBuilder sb = new StringBuilder();
                // Distances come from the scaled copies, in hundredths.
                if (units.IsMetric)
                {
                    sb.Append(i + 1); // trick: incremental row numbering.
                    sb.Append(LogfileV4Bin.s_ValueSeperator);
                    sb.Append(m_WeatherSnapshots[i].TimeStamp.ToLocalTime().ToString());
                    sb.Append(LogfileV4Bin.s_ValueSeperator);
                    sb.Append(units.ConvertHighDistanceToCurrent(m_WeatherSnapshots[i].Distance * 0.01));
                    sb.Append(LogfileV4Bin.s_ValueSeperator);
                    sb.Append(m_WeatherSnapshots[i].GPSPosition);
                    sb.Append(LogfileV4Bin.s_ValueSeperator);
                    sb.Append(units.ConvertDegreesToCurrent(m_WeatherSnapshots[i].AirTemperature * 0.1));  // air temperature is °C * 10. Convert to metric.
                    sb.Append(LogfileV4Bin.s_ValueSeperator);
                    sb.Append(m_WeatherSnapshots[i].AirPressure);
                    sb.Append(LogfileV4Bin.s_ValueSeperator);
                    // For example, a stored 4550 is written as 45.5.
                    sb.Append(m_WeatherSnapshots[i].AirHumidity * 0.01);
                    sb.Append(LogfileV4Bin.s_ValueSeperator);
                    // For example, 1000 cm/s is 10 m/s, which gives 36 km/h.
                    sb.Append(m_WeatherSnapshots[i].WindSpeed * 0.036);  // windspeed is cm/s. Convert to km/h
                    sb.Append(LogfileV4Bin.s_ValueSeperator);
                }
                else
                {
                    sb.Append(i + 1); // trick: incremental row numbering.
                    sb.Append(LogfileV4Bin.s_ValueSeperator);
                    sb.Append(m_WeatherSnapshots[i].TimeStamp.ToLocalTime().ToString());
                    sb.Append(LogfileV4Bin.s_ValueSeperator);
                    // Distance is stored in cm. The converter turns metres into feet, so 1000 cm gives about 32.8 ft.
                    sb.Append(units.ConvertHighDistanceToCurrent(m_WeatherSnapshots[i].Distance * 0.01));
                    sb.Append(LogfileV4Bin.s_ValueSeperator);
                    sb.Append(m_WeatherSnapshots[i].GPSPosition);
                    sb.Append(LogfileV4Bin.s_ValueSeperator);
                    sb.Append(units.ConvertDegreesToCurrent(m_WeatherSnapshots[i].AirTemperature * 0.1));  // air temperature is °C * 10. Convert to Fahrenheit.
                    sb.Append(LogfileV4Bin.s_ValueSeperator);
                    sb.Append(m_WeatherSnapshots[i].AirPressure);
                    sb.Append(LogfileV4Bin.s_ValueSeperator);
                    sb.Append(m_WeatherSnapshots[i].AirHumidity * 0.01);
                    sb.Append(LogfileV4Bin.s_ValueSeperator);
                    // For example, 1000 cm/s gives about 22.37 mph.
                    sb.Append(m_WeatherSnapshots[i].WindSpeed * 0.0223694);  // windspeed is cm/s. Convert to miles per hour.
                    sb.Append(LogfileV4Bin.s_ValueSeperator);
                }
                sw.WriteLine(sb.ToString());
            }
        }

        #endregion

        /// <summary>
        /// Events filled by Read through ConvertToPPMPaveEvent and written first among the records
        /// by Write.
        /// </summary>
        public List<PaveEvent> PaveEvents
        {
            get { return m_PaveEvents; }
            set { m_PaveEvents = value; }
        }
        
        public string DeviceID
        {
            get { return this.m_DeviceID; }
            set { this.m_DeviceID = value; }
        }

        public string PaverID
        {
            get { return this.m_PaverID; }
            set { this.m_PaverID = value; }
        }
        
        /// <summary>
        /// Project GUID. It is new per instance until ApplyProjectSettings replaces it with the
        /// stored one.
        /// </summary>
        public Guid UniqueID
        {
            get { return m_UniqueID; }
            set { m_UniqueID = value; }
        }
        Guid m_UniqueID;

        public bool ShouldIgnoreSensors
        {
            get { return m_ShouldIgnoreSensors; }
            set { m_ShouldIgnoreSensors = value; }
        }
        bool m_ShouldIgnoreSensors;

        public MotionDataProviders MotionDataProviderUsed
        {
            get { return m_MotionDataProviderUsed; }
            set { m_MotionDataProviderUsed = value; }
        }
        MotionDataProviders m_MotionDataProviderUsed;

        public ThermalDataProviders ThermalDataProviderUsed
        {
            get { return m_ThermalDataProviderUsed; }
            set { m_ThermalDataProviderUsed = value; }
        }
        ThermalDataProviders m_ThermalDataProviderUsed;

        public bool UseMINDSUpload
        {
            get { return m_UseMINDSUpload; }
            set { m_UseMINDSUpload = value; }
        }        
        bool m_UseMINDSUpload;

        /// <summary>
        /// Raised when the project's distance correction factor is not 1.
        /// </summary>
        public override event EventHandler CustomReadEventOccured;
        /// <summary>
        /// Backing list for PaveEvents, created in the default constructor.
        /// </summary>
        List<PaveEvent> m_PaveEvents = null;
        #endregion
    }
}
