/*
 * Extends the V7 log file with an array of per-sensor single IR info and with two ways of writing
 * itself out. ApplyProjectSettings runs the base step first and then takes the V8 array.
 * PopulateProjectSettingsToBeWritten builds a ProjectSettingsV8 from the current properties,
 * rescaling some values and translating sensor data into the serialized types. toJson joins the
 * fields into text by string concatenation and hands the row array and the two spot lists to
 * getJsonDataString and getJsonIRSpots.
 */
using System;
using System.Text;
using TELVORIX.PaveIR.PPM.SDK;

namespace TELVORIX.PaveIR.PPM.Logging {
    /// <summary>
    /// Version 8 adds per-sensor single IR information on top of the V7 fields.
    /// </summary>
    [System.Diagnostics.DebuggerDisplay("LogfileV8 (file version = {Version})")]
    public class LogfileV8 : LogfileV7, ILogfileV8 {
        /// <summary>
        /// Stays null until it is set through the property or taken from V8 settings, and it is
        /// written into the outgoing settings exactly as held.
        /// </summary>
        private SerTypes.SingleIRSensorInfo[] m_SingleIRSensorInfos;

        /// <summary>
        /// The version is assigned after the base constructor has run, so 8.0 replaces any version
        /// the base set.
        /// </summary>
        public LogfileV8() : base() {
            this.Version = new Version(8, 0);
        }

        /// <summary>
        /// The getter and setter hand over the array reference itself, so changes made through
        /// either side are shared with this object.
        /// </summary>
        public SerTypes.SingleIRSensorInfo[] SingleIRSensorInfos {
            get { return m_SingleIRSensorInfos; }
            set { m_SingleIRSensorInfos = value; }
        }

        public override void ApplyProjectSettings(SerTypes.ProjectSettings draraRenSettings) {
            base.ApplyProjectSettings(draraRenSettings);
            // Single-sensor info is taken only from V8 settings; older settings keep the existing
            // array instead of clearing it.
            if (draraRenSettings is SerTypes.ProjectSettingsV8) {
                // The preceding is-check guarantees this as-cast succeeds, so ps is never null
                // here.
                SerTypes.ProjectSettingsV8 ps = draraRenSettings as SerTypes.ProjectSettingsV8;
                // The reference is copied as it stands, so a V8 settings object with a null array
                // clears the previously held one.
                m_SingleIRSensorInfos = ps.SingleSensorInfos;
            }
        }

        /// <summary>
        /// A ProjectSettingsV8 is built no matter which settings version was last applied, so
        /// older-version inputs are upgraded when written.
        /// </summary>
        protected override object PopulateProjectSettingsToBeWritten() {
            SerTypes.ProjectSettingsV8 ps = new SerTypes.ProjectSettingsV8();

            ps.Comment = this.Comment;
            ps.CreationDate = this.CreationDate;
            ps.DeviceID = this.DeviceID;
            ps.DistanceCorrectionFactor = this.DistanceCorrectionFactor;
            // Thickness is divided by 100 on write, so a stored 450 is written as 4.5.
            ps.LayerThickness = this.LayerThickness / 100.0;
            ps.Lift = this.Lift;
            // MeasureHeight is stored under BeamLength, and further down SensorDistance becomes
            // SpotSpace; the two models name these fields differently.
            ps.BeamLength = this.MeasureHeight;
            ps.MotionDataProviderUsed = MotionDataProviderUsed;
            ps.NumberOfSensors = this.NumberOfSensors;
            ps.OperatorName = this.OperatorName;
            ps.PaverID = this.PaverID;
            ps.PavingWidth = this.PavingWidth;
            // The rolling radius is scaled down by 100 the same way, so 2500 is written as 25.
            ps.RollingRadius = RollingRadius / 100.0;
            // RowSpace gets the sample rate truncated to int; 2.9 becomes 2.
            ps.RowSpace = (int)this.SampleRate;
            // The sample rate is also kept unchanged, next to the truncated RowSpace copy above.
            ps.SampleRate = this.SampleRate;
            // Segment length is scaled up by 100 and truncated, so 1.257 is written as 125.
            ps.SegmentLength = (int)(this.SegmentLength * 100);
            ps.ShouldIgnoreSensors = this.ShouldIgnoreSensors;
            ps.SpotSpace = this.SensorDistance;
            ps.StartTime = this.StartTime;
            ps.ThermalDataProviderUsed = ThermalDataProviderUsed;
            ps.UniqueID = this.UniqueID;
            ps.UseMINDSUpload = this.UseMINDSUpload;
            ps.RoadwayID = this.RoadwayID;
            ps.StartLocation = this.StartLocation;
            // The cast drops the fractional part of the start station.
            ps.StartStation = (int)this.StartStation;
            ps.StartStationOffset = this.StartStationOffset;
            ps.StationDistance = this.StationDistance;
            ps.StationsAscending = this.StationsAscending;

            // sensors off mat
            ps.SensorsOffMat = new bool[this.NumberOfSensors];
            // The flag array starts all false, and a null SensorsOffMat leaves it that way. Each
            // listed index sets one flag, so a duplicate index only sets the same flag again. With
            // 12 sensors and indices 0, 5 and 12, flags 0 and 5 become true and 12 is dropped by
            // the range check.
            if (SensorsOffMat != null) {
                foreach (var sensorSetting in SensorsOffMat) {
                    // Each element is cast to SensorOffMat, so an element of any other type throws
                    // InvalidCastException.
                    int index = ((SensorOffMat)sensorSetting).Index;
                    // Indices outside 0..NumberOfSensors-1 are skipped, which avoids an
                    // out-of-range exception.
                    if (index >= 0 && index < ps.SensorsOffMat.Length) {
                        ps.SensorsOffMat[index] = true;
                    }
                }
            }

            // v4 properties
            ps.TimeZoneBias = this.TimeZoneBias;

            // v6 properties
            ps.LayerThickness2 = this.LayerThickness2;
            ps.JobID = this.JobID;
            ps.CrewID = this.CrewID;
            ps.TimeZoneID = this.TimeZoneID;
            ps.QualityNoSegregation = this.QualityNoSegregation;
            ps.QualityModerate = this.QualityModerate;
            ps.ReportName = this.ReportName;
            ps.GeneratedBy = this.GeneratedBy;
            ps.GPSAntennaOffsetFromOuterLeftSensorX = this.GPSAntennaOffsetFromOuterLeftSensorX;
            ps.GPSAntennaOffsetFromOuterLeftSensorY = this.GPSAntennaOffsetFromOuterLeftSensorY;

            // Sensor infos
            if (this.SensorInfos != null && this.SensorInfos.Length > 0) {
                // When SensorInfos is null or empty, ps.SensorInfos is never assigned.
                ps.SensorInfos = new SerTypes.ThermalSensorInfo[this.SensorInfos.Length];
                // Entries are copied position for position, so serialized entry i always describes
                // SensorInfos[i].
                for (int i=0; i<SensorInfos.Length; i++) {
                    var info = new SerTypes.ThermalSensorInfo();
                    info.Address = SensorInfos[i].Address;
                    info.IndexInThermalRow = SensorInfos[i].IndexInThermalRow;
                    // The status moves from this code's SensorStatus enum to the DraraRen.SDK enum
                    // of the same name.
                    switch (SensorInfos[i].SensorStatus) {
                        case SensorStatus.Active:
                            info.SensorStatus = DraraRen.SDK.SensorStatus.Active;
                            break;
                        case SensorStatus.Faulty:
                            info.SensorStatus = DraraRen.SDK.SensorStatus.Faulty;
                            break;
                        // Inactive and any unrecognized status both map to Inactive in the
                        // serialized form.
                        case SensorStatus.Inactive:
                        default:
                            info.SensorStatus = DraraRen.SDK.SensorStatus.Inactive;
                            break;
                    }
                    ps.SensorInfos[i] = info;
                }
            }

            // v8 properties
            ps.SingleSensorInfos = m_SingleIRSensorInfos;

            return ps;
        }

        /// <summary>
        /// Builds a JSON-like text representation of the log file.
        /// </summary>
        public string toJson() {
            // Every value enters the text through its ToString output. Text fields are wrapped in
            // quotes, while numbers, dates and nested arrays are written bare.
            StringBuilder str = new StringBuilder();
            str.AppendLine("{");
            // bool.ToString yields "True" or "False", so ToLowerInvariant turns it into the
            // lowercase true or false used here and for the other flags.
            str.AppendLine("\"isMetric\":" + this._IsMetric.ToString().ToLowerInvariant() + ",");
            str.AppendLine("\"useDistanceCorrection\":" + _UseDistanceCorrection.ToString().ToLowerInvariant() + ",");
            str.AppendLine("\"comment\":\"" + this.Comment + "\",");
            str.AppendLine("\"creationDate\":" + this.CreationDate + ",");
            str.AppendLine("\"crewId\":\"" + CrewID + "\",");
            // The row array is built first and spliced in whole, so a null Data collection throws
            // before the remaining fields are written.
            str.AppendLine("\"data\":" + getJsonDataString() + ",");
            str.AppendLine("\"deviceId\":\"" + DeviceID + "\",");
            str.AppendLine("\"distanceCorectionFactor\":" + DistanceCorrectionFactor + ",");
            str.AppendLine("\"generatedBy\":\"" + GeneratedBy + "\",");
            str.AppendLine("\"gpsOffsetX\":" + GPSAntennaOffsetFromOuterLeftSensorX + ",");
            str.AppendLine("\"gpsOffsetY\":" + GPSAntennaOffsetFromOuterLeftSensorY + ",");
            // GPSCoordinates must not be null, or this line throws.
            str.AppendLine("\"gpsAlt\":" + this.GPSCoordinates.GPSAltitude + ",");
            str.AppendLine("\"gpsLat\":" + this.GPSCoordinates.GPSLatitude + ",");
            str.AppendLine("\"gpsLong\":" + this.GPSCoordinates.GPSLongitude + ",");
            str.AppendLine("\"gpsType\":" + this.GPSCoordinates.TypeID + ",");
            str.AppendLine("\"jobId\":\"" + JobID + "\",");
            str.AppendLine("\"lastThermalRow\":" + LastThermalRowTimeStamp + ",");
            // Thickness is written raw here, unlike the settings path that divides by 100, so a
            // stored 450 appears as 450.
            str.AppendLine("\"thickness\":" + this.LayerThickness + ",");
            str.AppendLine("\"thickness2\":" + this.LayerThickness2 + ",");
            str.AppendLine("\"lift\":" + this.Lift + ",");
            str.AppendLine("\"lastHourMinSec\":" + this.m_LastHourMinSec + ",");
            str.AppendLine("\"MaxTemp\":" + this.MaxTemperature + ",");
            str.AppendLine("\"MesHeight\":" + this.MeasureHeight + ",");
            str.AppendLine("\"MinTemp\":" + this.MinTemperature + ",");
            str.AppendLine("\"numSens\":" + this.NumberOfSensors + ",");
            str.AppendLine("\"operator\":\"" + this.OperatorName + "\",");
            str.AppendLine("\"paverId\":\"" + this.PaverID + "\",");
            str.AppendLine("\"pavingWidth\":" + this.PavingWidth + ",");
            str.AppendLine("\"qualityModerate\":" + QualityModerate + ",");
            str.AppendLine("\"qualityNoSeg\":" + QualityNoSegregation + ",");
            str.AppendLine("\"reportName\":\"" + ReportName + "\",");
            str.AppendLine("\"roadId\":\"" + RoadwayID + "\",");
            // Rolling radius and, two lines on, segment length are also written unscaled, so 2500
            // stays 2500 here.
            str.AppendLine("\"rollRadius\":" + RollingRadius + ",");
            str.AppendLine("\"sampleRate\":" + this.SampleRate + ",");
            str.AppendLine("\"segmentLength\":" + this.SegmentLength + ",");
            str.AppendLine("\"sensorDistance\":" + this.SensorDistance + ",");
            str.AppendLine("\"shouldIgnore\":" + this.ShouldIgnoreSensors.ToString().ToLowerInvariant() + ",");
            // getJsonIRSpots throws on a null list, so both spot lists must be set before export.
            str.AppendLine("\"singleIRSpots\":[" + getJsonIRSpots(this.SingleIRSpots) + "],");
            str.AppendLine("\"singleIRSpotsOriginal\":[" + getJsonIRSpots(this.SingleIRSpots_Original) + "],");
            str.AppendLine("\"startLocation\":\"" + this.StartLocation + "\",");
            str.AppendLine("\"startStation\":" + this.StartStation + ",");
            str.AppendLine("\"startTime\":" + this.StartTime + ",");
            str.AppendLine("\"stationDistance\":" + StationDistance + ",");
            str.AppendLine("\"stationsAscending\":" + StationsAscending.ToString().ToLowerInvariant() + ",");
            str.AppendLine("\"timeZoneBias\":" + this.TimeZoneBias + ",");
            str.AppendLine("\"timeZoneId\":\"" + this.TimeZoneID + "\",");
            str.AppendLine("\"uniqueId\":\"" + this.UniqueID.ToString() + "\",");
            str.AppendLine("\"minds\":" + this.UseMINDSUpload.ToString().ToLowerInvariant() + ",");
            // As the last field it takes no trailing comma, which lets the closing brace follow
            // directly.
            str.AppendLine("\"version\":" + Version.ToString());
            str.AppendLine("}");
            return str.ToString();
        }

        /// <summary>
        /// Builds the data array with one object per row; the leading comma on every object after
        /// the first separates the entries.
        /// </summary>
        private string getJsonDataString() {
            // Iterating a null Data throws NullReferenceException. An empty Data yields just the
            // opening bracket line followed by the closing bracket.
            StringBuilder str = new StringBuilder();
            str.AppendLine("[");
            bool first = true;
            foreach (var data in this.Data) {
                // The first flag keeps the leading comma off the first object only, so three rows
                // come out as {...}, then ,{...}, then ,{...}, each on its own line.
                str.Append((first) ? "{" : ",{");
                first = false;
                str.Append("\"ds\":" + data.Distance + ",");
                str.Append("\"lat\":" + data.GPSLatitude + ",");
                str.Append("\"long\":" + data.GPSLongitude + ",");
                str.Append("\"i\":" + data.Index + ",");
                str.Append("\"v\":" + data.Speed + ",");
                // The spots are joined by string concatenation, which is quadratic in the number
                // of spots per row.
                string spots = "";
                bool firstSpot = true;
                // A row whose Spots is null throws here. A row with no spots gets an empty
                // "spots":[] entry.
                foreach (var spot in data.Spots) {
                    if (!firstSpot)
                        spots += ",";
                    firstSpot = false;
                    // A spot with Index 3 and IRValue 140 becomes {"i":3, "v":140}, and any later
                    // spot in the row is preceded by a comma.
                    spots += "{\"i\":" + spot.Index + ", \"v\":" + spot.IRValue + "}";
                }
                str.Append("\"spots\":[" + spots + "],");
                str.Append("\"ts\":" + data.TimeStamp + ",");
                // The UTC time is the last field of the row, so it has no trailing comma before
                // the closing brace.
                str.Append("\"dt\":" + data.UtcDateTime);
                str.AppendLine("}");
            }
            str.Append("]");
            return str.ToString();
        }

        /// <summary>
        /// Only the comma-separated objects are returned, without brackets, because toJson adds the
        /// surrounding [ and ]. An empty list returns an empty string, which gives [].
        /// </summary>
        private string getJsonIRSpots(System.Collections.Generic.List<SerTypes.SingleIRSpot> spots) {
            bool first = true;
            StringBuilder str = new StringBuilder();
            foreach (var spot in spots) {
                str.Append((first) ? "{" : ",{");
                first = false;
                str.Append("\"d\":" + spot.Distance + ",");
                str.Append("\"t\":" + spot.IRValue + ",");
                str.Append("\"sid\":" + spot.SensorID + ",");
                str.Append("\"ts\":" + spot.TimeStamp + ",");
                // The creation date closes each object and is written bare, with no trailing
                // comma.
                str.Append("\"date\":" + spot.CreationDateTime);
                str.Append("}");
            }
            return str.ToString();
        }
    }
}
