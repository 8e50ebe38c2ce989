/*
 * Loads, extends and writes version 7 log files from deserialized records and adds project fields
 * on top of the version 6 logic it inherits. FromSerTypes builds the whole log from a record
 * array, and AddData appends later records, then raises DataReceived. Both route thermal rows,
 * pave events, weather snapshots and single IR spots into the inherited collections.
 * ApplyProjectSettings and PopulateProjectSettingsToBeWritten map the V7 fields (time zone, job
 * data, quality limits, GPS offsets, per-sensor info) in and out of SerTypes.ProjectSettingsV7.
 * ExportHeaderToExcel writes those fields after the base header.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Collections.Generic;
using System.Text;
using System.Linq;

using TELVORIX.PaveIR.PPM.SDK;

using PaveSensorStatus = DraraRen.SDK.SensorStatus;
using StringsResources = TELVORIX.PaveIR.PPM.Strings.Strings;

namespace TELVORIX.PaveIR.PPM.Logging {
	[DebuggerDisplay("LogfileV7 (file version = {Version})")]
	public class LogfileV7 : LogfileV6, ILogfileV7 {
		/// <summary>
		/// Offset from UTC in minutes, as GetLocalTime adds it with AddMinutes and FromMinutes; a
		/// bias of 120 shifts 10:00 UTC to 12:00.
		/// </summary>
		private Int32 m_TimeZoneBias;
		private String m_JobID     = String.Empty;
		private String m_CrewID    = String.Empty;
		private Double m_LayerThickness2;
		private String m_TimeZoneID        = String.Empty;
		private Int16 m_QualityNoSegregation;
		private Int16 m_QualityModerate;
		private String m_ReportName               = String.Empty;
		private String m_GeneratedBy              = String.Empty;
		/// <summary>
		/// Stays null until a V7 settings record with at least one sensor entry is applied or the
		/// property is set, so every reader checks for null and empty.
		/// </summary>
		private ThermalSensorInfo[] m_SensorInfos;
		private Double m_GPSAntennaOffsetFromOuterLeftSensorX;
		private Double m_GPSAntennaOffsetFromOuterLeftSensorY;

		/// <summary>
		/// Raised only by AddData, once per call, after the new records have been stored.
		/// </summary>
		public event EventHandler<DataReceivedEventArgs> DataReceived;

		public LogfileV7() {
			this.Version = new Version(7, 0);
		}

		/// <summary>
		/// Rebuilds the thermal data from scratch, numbering rows from 0, while pave events,
		/// weather snapshots and IR spots are added to whatever those lists already hold. Records
		/// of any other type are skipped. The records are handled in array order, so each distance
		/// correction uses the DistanceCorrectionFactor in effect when that record is reached,
		/// which can change once a ProjectSettings record has been applied.
		/// </summary>
		public virtual void FromSerTypes(Object[] serTypes) {
			if(serTypes == null) {
				throw new ArgumentNullException(@"Parameter: serTypes");
			}

			// Rows go into a local list that is assigned to Data only after the loop, so Data is
			// replaced as a whole rather than merged.
			List<ISampleRow> rows = new List<ISampleRow>();
			Int32 sampleIndex = 0;
			foreach(Object sertype in serTypes) {
				if(sertype is SerTypes.ThermalRow) {
					SampleRow sampleRow = this.ConvertToSampleRow(sertype as SerTypes.ThermalRow, sampleIndex++);
					rows.Add(sampleRow);
				} else if(sertype is SerTypes.ProjectSettings) {
					this.ApplyProjectSettings(sertype as SerTypes.ProjectSettings);
				} else if(sertype is SerTypes.PaveEventV2) {
					PaveEvent paveEvent = ConvertToPPMPaveEvent(sertype as SerTypes.PaveEventV2);
					this.PaveEvents.Add(paveEvent);
				} else if(sertype is SerTypes.WeatherData) {
					// The unchanged record is kept in the original list, and a clone gets the
					// corrected distance, so the raw value stays recoverable. With a factor of
					// 1.015, a distance of 1000 becomes 1015; the Int32 cast drops any fraction.
					m_WeatherSnapshots_Original.Add(sertype as SerTypes.WeatherData);
					SerTypes.WeatherData weatherData = (sertype as SerTypes.WeatherData).Clone() as SerTypes.WeatherData;
					weatherData.Distance = (Int32)(weatherData.Distance * this.DistanceCorrectionFactor);
					this.WeatherSnapshots.Add(weatherData);
				} else if(sertype is SerTypes.SingleIRSpot) {
					m_SingleIRSpots_Original.Add(sertype as SerTypes.SingleIRSpot);
					SerTypes.SingleIRSpot singleIRSpot = (sertype as SerTypes.SingleIRSpot).Clone() as SerTypes.SingleIRSpot;
					// The source's GPSPosition is set on the clone explicitly after cloning,
					// before the distance is corrected.
					singleIRSpot.GPSPosition = (sertype as SerTypes.SingleIRSpot).GPSPosition;
					singleIRSpot.Distance = (Int32)(singleIRSpot.Distance * this.DistanceCorrectionFactor);
					this.SingleIRSpots.Add(singleIRSpot);
				}
			} // foreach(Object sertype in serTypes)

			this.Data = rows;
		}

		/// <summary>
		/// Appends live data to an already loaded log. ProjectSettings records are not handled
		/// here, so settings cannot change through this path.
		/// </summary>
		public void AddData(Object[] serTypes) {
			if(serTypes == null) {
				throw new ArgumentNullException(@"Parameter: serTypes");
			}

			IList<ISampleRow> rows = new List<ISampleRow>();
			// Row numbering continues from the existing count: with 500 rows already loaded, the
			// first new row gets index 500.
			Int32 sampleIndex = this.Data.Count;
			foreach(Object sertype in serTypes) {
				if(sertype is SerTypes.ThermalRow) {
					SampleRow sampleRow = this.ConvertToSampleRow(sertype as SerTypes.ThermalRow, sampleIndex++);
					this.Data.Add(sampleRow);
					// New rows go both into Data and into a local list whose size is reported to
					// listeners.
					rows.Add(sampleRow);
				} else if(sertype is SerTypes.PaveEventV2) {
					PaveEvent paveEvent = ConvertToPPMPaveEvent(sertype as SerTypes.PaveEventV2);
					this.PaveEvents.Add(paveEvent);
				} else if(sertype is SerTypes.WeatherData) {
					m_WeatherSnapshots_Original.Add(sertype as SerTypes.WeatherData);
					SerTypes.WeatherData weatherData = (sertype as SerTypes.WeatherData).Clone() as SerTypes.WeatherData;
					weatherData.Distance = (Int32)(weatherData.Distance * this.DistanceCorrectionFactor);
					this.WeatherSnapshots.Add(weatherData);
				} else if(sertype is SerTypes.SingleIRSpot) {
					m_SingleIRSpots_Original.Add(sertype as SerTypes.SingleIRSpot);
					SerTypes.SingleIRSpot singleIRSpot = (sertype as SerTypes.SingleIRSpot).Clone() as SerTypes.SingleIRSpot;
					singleIRSpot.GPSPosition = (sertype as SerTypes.SingleIRSpot).GPSPosition;
					singleIRSpot.Distance = (Int32)(singleIRSpot.Distance * this.DistanceCorrectionFactor);
					this.SingleIRSpots.Add(singleIRSpot);
				}
			} // foreach(Object sertype in serTypes)

			// The count covers only thermal rows, so a call carrying only events, weather or spots
			// still raises the event with zero.
			if(this.DataReceived != null) {
				this.DataReceived(this, new DataReceivedEventArgs(rows.Count));
			}
		}

		/// <summary>
		/// Gives the base class the bias in minutes, widened to Double.
		/// </summary>
		protected override Double GetTimeZoneBias() {
			return m_TimeZoneBias;
		}

		public Double GPSAntennaOffsetFromOuterLeftSensorY {
			get {
				return m_GPSAntennaOffsetFromOuterLeftSensorY;
			}
			set {
				m_GPSAntennaOffsetFromOuterLeftSensorY = value;
			}
		}

		public Double GPSAntennaOffsetFromOuterLeftSensorX {
			get {
				return m_GPSAntennaOffsetFromOuterLeftSensorX;
			}
			set {
				m_GPSAntennaOffsetFromOuterLeftSensorX = value;
			}
		}

		public ThermalSensorInfo[] SensorInfos {
			get {
				return m_SensorInfos;
			}
			set {
				m_SensorInfos = value;
			}
		}
		/// <summary>
		/// Person of Datenexport LogfileV7
		/// </summary>
		public String GeneratedBy {
			get {
				return m_GeneratedBy;
			}
			set {
				m_GeneratedBy = value;
			}
		}

		public String ReportName {
			get {
				return m_ReportName;
			}
			set {
				m_ReportName = value;
			}
		}

		/// <summary>
		/// Grenzwert für Qualität Moderat
		/// </summary>
		public Int16 QualityModerate {
			get {
				return m_QualityModerate;
			}
			set {
				m_QualityModerate = value;
			}
		}

		/// <summary>
		/// Grenzwert für keine Separation
		/// </summary>
		public Int16 QualityNoSegregation {
			get {
				return m_QualityNoSegregation;
			}
			set {
				m_QualityNoSegregation = value;
			}
		}

		public String TimeZoneID {
			get {
				return m_TimeZoneID;
			}
			set {
				m_TimeZoneID = value;
			}
		}

		public String CrewID {
			get {
				return m_CrewID;
			}
			set {
				m_CrewID = value;
			}
		}

		public String JobID {
			get {
				return m_JobID;
			}
			set {
				m_JobID = value;
			}
		}

		public Double LayerThickness2 {
			get {
				return this.m_LayerThickness2;
			}
			set {
				this.m_LayerThickness2 = value;
			}
		}

		public Int32 TimeZoneBias {
			get {
				return this.m_TimeZoneBias;
			}
			set {
				this.m_TimeZoneBias = value;
			}
		}

		/// <summary>
		/// Rebuilds the timestamp with an Unspecified kind and millisecond precision, dropping
		/// sub-millisecond ticks. It then adds the bias in minutes, so a negative bias moves the
		/// time backwards.
		/// </summary>
		public DateTime GetLocalTime(DateTime utc) {
			DateTimeKind kind = DateTimeKind.Unspecified;
			return new DateTime(utc.Year, utc.Month, utc.Day, utc.Hour, utc.Minute, utc.Second, utc.Millisecond, kind).AddMinutes(this.m_TimeZoneBias);
		}

		/// <summary>
		/// Same shift for a time of day or duration: 06:30 with a bias of -60 gives 05:30.
		/// </summary>
		public TimeSpan GetLocalTime(TimeSpan utc) {
			return utc.Add(TimeSpan.FromMinutes(this.m_TimeZoneBias));
		}

		/// <summary>
		/// The base applies the older fields first. V7 fields change only when the record is a
		/// ProjectSettingsV7; otherwise they keep their current values.
		/// </summary>
		public override void ApplyProjectSettings(SerTypes.ProjectSettings draraRenSettings) {

			base.ApplyProjectSettings(draraRenSettings);

			if(draraRenSettings is SerTypes.ProjectSettingsV7) {
				SerTypes.ProjectSettingsV7 draraRenSettingsV7 = draraRenSettings as SerTypes.ProjectSettingsV7;
				this.m_TimeZoneBias = draraRenSettingsV7.TimeZoneBias;
				this.m_LayerThickness2 = draraRenSettingsV7.LayerThickness2;
				this.m_JobID = draraRenSettingsV7.JobID;
				this.m_CrewID = draraRenSettingsV7.CrewID;
				this.m_TimeZoneID = draraRenSettingsV7.TimeZoneID;
				this.m_QualityNoSegregation = draraRenSettingsV7.QualityNoSegregation;
				this.m_QualityModerate = draraRenSettingsV7.QualityModerate;
				this.m_ReportName = draraRenSettingsV7.ReportName;
				this.m_GeneratedBy = draraRenSettingsV7.GeneratedBy;
				this.m_GPSAntennaOffsetFromOuterLeftSensorX = draraRenSettingsV7.GPSAntennaOffsetFromOuterLeftSensorX;
				this.m_GPSAntennaOffsetFromOuterLeftSensorY = draraRenSettingsV7.GPSAntennaOffsetFromOuterLeftSensorY;

				// An empty or null sensor list leaves the previous array in place instead of
				// clearing it.
				if(draraRenSettingsV7.SensorInfos != null && draraRenSettingsV7.SensorInfos.Length > 0) {
					this.m_SensorInfos = new ThermalSensorInfo[draraRenSettingsV7.SensorInfos.Length];
					for(Int32 i = 0; i < draraRenSettingsV7.SensorInfos.Length; ++i) {
						this.m_SensorInfos[i] = new TELVORIX.PaveIR.PPM.SDK.ThermalSensorInfo();
						this.m_SensorInfos[i].Address = draraRenSettingsV7.SensorInfos[i].Address;
						this.m_SensorInfos[i].IndexInThermalRow = draraRenSettingsV7.SensorInfos[i].IndexInThermalRow;
						// Maps the serialized status onto the SDK enum, and any unrecognized value
						// becomes NA.
						switch(draraRenSettingsV7.SensorInfos[i].SensorStatus) {
							case PaveSensorStatus.Ignored:
								this.m_SensorInfos[i].SensorStatus = TELVORIX.PaveIR.PPM.SDK.SensorStatus.Ignored;
								break;

							case PaveSensorStatus.Available:
								this.m_SensorInfos[i].SensorStatus = TELVORIX.PaveIR.PPM.SDK.SensorStatus.Available;
								break;

							case PaveSensorStatus.NA:
							default:
								this.m_SensorInfos[i].SensorStatus = TELVORIX.PaveIR.PPM.SDK.SensorStatus.NA;
								break;
						}
					} // for(Int32 i = 0; i < draraRenSettingsV7.SensorInfos.Length; ++i)
				}
			} // if(draraRenSettings is SerTypes.ProjectSettingsV7)
		}

		/// <summary>
		/// Builds the record that is written to file from the current state, converting some units:
		/// LayerThickness and RollingRadius are divided by 100, and SegmentLength is multiplied by
		/// 100 and truncated to Int32.
		/// </summary>
		protected override Object PopulateProjectSettingsToBeWritten() {
			SerTypes.ProjectSettingsV7 settings = new SerTypes.ProjectSettingsV7();
			settings.Comment                     = this.Comment;
			settings.CreationDate                = this.CreationDate;
			settings.DeviceID                    = this.DeviceID;
			settings.DistanceCorrectionFactor    = this.DistanceCorrectionFactor;
			settings.LayerThickness              = this.LayerThickness / 100.0; // Convert from [cm] to [m]
			settings.Lift                        = this.Lift;
			settings.BeamLength                  = this.MeasureHeight;
			settings.MotionDataProviderUsed      = this.MotionDataProviderUsed;
			settings.NumberOfSensors             = this.NumberOfSensors;
			settings.OperatorName                = this.OperatorName;
			settings.PaverID                     = this.PaverID;
			settings.PavingWidth                 = this.PavingWidth;
			settings.RollingRadius               = this.RollingRadius / 100.0; // Convert from [cm] to [m]
			// RowSpace gets the sample rate truncated to an integer, while SampleRate keeps the
			// full value.
			settings.RowSpace                    = (Int32)this.SampleRate;     // Spurabstand in [Hz]
			settings.SampleRate                  = this.SampleRate;            // Spurabstand in [Hz]
			settings.SegmentLength               = (Int32)(this.SegmentLength * 100.0);
			settings.ShouldIgnoreSensors         = this.ShouldIgnoreSensors;
			settings.SpotSpace                   = this.SensorDistance;
			settings.StartTime                   = this.StartTime;
			settings.ThermalDataProviderUsed     = this.ThermalDataProviderUsed;
			settings.UniqueID                    = this.UniqueID;
			settings.UseMINDSUpload              = this.UseMINDSUpload;
			settings.RoadwayID                   = this.RoadwayID;
			settings.StartLocation               = this.StartLocation;
			settings.StartStation                = (Int32)this.StartStation;
			settings.StartStationOffset          = this.StartStationOffset;
			settings.StationDistance             = this.StationDistance;
			settings.StationsAscending           = this.StationsAscending;
			// One flag per sensor, all false by default; only the sensors listed in SensorsOffMat
			// are set to true.
			settings.SensorsOffMat               = new Boolean[this.NumberOfSensors];
			
			if(this.SensorsOffMat != null) {
				foreach(ISensorOffMat sensorOFFMat in this.SensorsOffMat) {
					// Each entry is cast to SensorOffMat to read its Index, and indices outside 0
					// to NumberOfSensors - 1 are skipped instead of throwing.
					Int32 index = (sensorOFFMat as SensorOffMat).Index;
					if(index >= 0 && index < settings.SensorsOffMat.Length) {
						settings.SensorsOffMat[index] = true;
					}
				}
			}
			
			settings.TimeZoneBias = TimeZoneBias;
			settings.LayerThickness2 = LayerThickness2;
			settings.JobID = JobID;
			settings.CrewID = CrewID;
			settings.TimeZoneID = TimeZoneID;
			settings.QualityNoSegregation = QualityNoSegregation;
			settings.QualityModerate = QualityModerate;
			settings.ReportName = ReportName;
			settings.GeneratedBy = GeneratedBy;
			settings.GPSAntennaOffsetFromOuterLeftSensorX = GPSAntennaOffsetFromOuterLeftSensorX;
			settings.GPSAntennaOffsetFromOuterLeftSensorY = GPSAntennaOffsetFromOuterLeftSensorY;

			// When there are no sensor infos, the record's SensorInfos is left unset.
			if(this.SensorInfos != null && this.SensorInfos.Length > 0) {
				settings.SensorInfos = new SerTypes.ThermalSensorInfo[this.SensorInfos.Length];
				for(Int32 i = 0; i < this.SensorInfos.Length; ++i) {
					SerTypes.ThermalSensorInfo serSensorInfo = new SerTypes.ThermalSensorInfo();
					serSensorInfo.Address = this.SensorInfos[i].Address;
					serSensorInfo.IndexInThermalRow = this.SensorInfos[i].IndexInThermalRow;
					// The reverse mapping sends unrecognized statuses to Available, while reading
					// sends them to NA, so an unknown value does not survive a round trip
					// unchanged.
					switch(this.SensorInfos[i].SensorStatus) {
						case SensorStatus.NA:
							serSensorInfo.SensorStatus = PaveSensorStatus.NA;
							break;

						case SensorStatus.Ignored:
							serSensorInfo.SensorStatus = PaveSensorStatus.Ignored;
							break;

						case SensorStatus.Available:
						default:
							serSensorInfo.SensorStatus = PaveSensorStatus.Available;
							break;
					}
					settings.SensorInfos[i] = serSensorInfo;
				} // for(Int32 i = 0; i < this.SensorInfos.Length; ++i)

			} // if(this.SensorInfos != null && this.SensorInfos.Length > 0)
			return settings;
		}

		/// <summary>
		/// Each line is the localized label, the separator and the value, with a unit column where
		/// the value is converted through the given IUnits.
		/// </summary>
		public override void ExportHeaderToExcel(StreamWriter sw, IUnits units) {
			base.ExportHeaderToExcel(sw, units);
			sw.WriteLine(StringsResources.GetInstance().GetString("logV7_CrewID") + LogfileV4Bin.s_ValueSeperator + this.m_CrewID);
			sw.WriteLine(StringsResources.GetInstance().GetString("logV7_JobID") + LogfileV4Bin.s_ValueSeperator + this.m_JobID);
			sw.WriteLine(StringsResources.GetInstance().GetString("logV7_LayerThickness2") + LogfileV4Bin.s_ValueSeperator + units.ConvertLowDistanceToCurrent(this.m_LayerThickness2).ToString("0.00") + LogfileV4Bin.s_ValueSeperator + units.LowDistance);
			// The stored thresholds are divided by 10 before conversion, so a stored 25 is written
			// as 2.50 in the current degree unit.
			sw.WriteLine(StringsResources.GetInstance().GetString("logV7_QualityModerate") + LogfileV4Bin.s_ValueSeperator + units.ConvertRelativeDegreesToCurrent(this.m_QualityModerate / 10.0).ToString("0.00") + LogfileV4Bin.s_ValueSeperator + units.Degree);
			sw.WriteLine(StringsResources.GetInstance().GetString("logV7_QualityNoSegregation") + LogfileV4Bin.s_ValueSeperator + units.ConvertRelativeDegreesToCurrent(this.m_QualityNoSegregation / 10.0).ToString("0.00") + LogfileV4Bin.s_ValueSeperator + units.Degree);

			sw.WriteLine(StringsResources.GetInstance().GetString("logV7_ReportName") + LogfileV4Bin.s_ValueSeperator + this.m_ReportName);
			sw.WriteLine(StringsResources.GetInstance().GetString("logV7_TimeZoneBias") + LogfileV4Bin.s_ValueSeperator + this.m_TimeZoneBias);
			sw.WriteLine(StringsResources.GetInstance().GetString("logV7_TimeZoneID") + LogfileV4Bin.s_ValueSeperator + this.m_TimeZoneID);
			// The GPS offsets go through the high-distance conversion, while LayerThickness2 uses
			// the low-distance one.
			sw.WriteLine(StringsResources.GetInstance().GetString("LogV7_GPSOffsetX") + LogfileV4Bin.s_ValueSeperator + units.ConvertHighDistanceToCurrent(this.m_GPSAntennaOffsetFromOuterLeftSensorX).ToString("0.00") + LogfileV4Bin.s_ValueSeperator + units.HighDistance);
			sw.WriteLine(StringsResources.GetInstance().GetString("LogV7_GPSOffsetY") + LogfileV4Bin.s_ValueSeperator + units.ConvertHighDistanceToCurrent(this.m_GPSAntennaOffsetFromOuterLeftSensorY).ToString("0.00") + LogfileV4Bin.s_ValueSeperator + units.HighDistance);

			if(this.m_SensorInfos != null && this.m_SensorInfos.Length > 0) {
				foreach(ThermalSensorInfo sensorInfoItem in this.m_SensorInfos) {
					// IndexInThermalRow is zero-based, so the ID is shifted by one: index 0
					// appears as ID 1, followed by the separator and the status name.
					sw.WriteLine("{1} (ID {2}){0}{3}", LogfileV4Bin.s_ValueSeperator, StringsResources.GetInstance().GetString("logV7_DigitalSensorInfo"), sensorInfoItem.IndexInThermalRow + 1, sensorInfoItem.SensorStatus);
				}
			} // if(this.m_SensorInfos != null && this.m_SensorInfos.Length > 0)
		}
	} // class LogfileV7

	/// <summary>
	/// Carries the number of thermal rows added by one AddData call. Its constructor is internal,
	/// so only this assembly can create it.
	/// </summary>
	public class DataReceivedEventArgs : EventArgs {
		// Member variables
		private Int32 m_NumberOfRowsAdded;
		// Constructor
		internal DataReceivedEventArgs(Int32 numberOfRowsAdded) {
			this.m_NumberOfRowsAdded = numberOfRowsAdded;
		}
		// Member access (read-only)
		public Int32 NumberOfRowsAdded {
			get {
				return m_NumberOfRowsAdded;
			}
		}
	}

}
