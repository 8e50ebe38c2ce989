/*
 * Extends the project settings with report fields, such as job, crew, time zone, quality
 * thresholds, per-sensor thermal info and a GPS antenna offset, under layout version 7.
 * ToByteArray writes the full base field sequence unchanged and then appends the new fields, and
 * FromByteArray reads the same prefix before the additions. That shared prefix must stay in step
 * with ProjectSettings. Nested ThermalSensorInfo objects are serialized by their own ToByteArray
 * and FromByteArray, each wrapped in a size prefix, and Clone copies both the base properties and
 * the added ones into a new instance.
 */
using System;
using System.IO;
using DraraRen.SDK;

namespace SerTypes
{
	/// <summary>
	/// Project settings with Tex 244-F report extensions.
	/// Maps version=7.
	/// </summary>
	public class ProjectSettingsV7 : ProjectSettings
	{
		/// <summary>
		/// The base field initializers have already set both timestamps. These lines set them again
		/// to the current UTC time once base construction is done.
		/// </summary>
		public ProjectSettingsV7(): base()
		{
			// Override values from base class.
			m_StartTime = DateTime.UtcNow;
			m_CreationDate = DateTime.UtcNow;
		}

		public double GPSAntennaOffsetFromOuterLeftSensorY { get => m_GPSAntennaOffsetFromOuterLeftSensorY; set => m_GPSAntennaOffsetFromOuterLeftSensorY = value; }

		public double GPSAntennaOffsetFromOuterLeftSensorX { get => m_GPSAntennaOffsetFromOuterLeftSensorX; set => m_GPSAntennaOffsetFromOuterLeftSensorX = value; }

		/// <summary>
		/// The array is kept by reference. Null is allowed and is written as a count of 0.
		/// </summary>
		public ThermalSensorInfo[] SensorInfos { get => m_SensorInfos; set => m_SensorInfos = value; }
		/// <summary>
		/// Unlike the base string properties, these setters keep null as given. ToByteArray
		/// substitutes an empty string when it writes them.
		/// </summary>
		public string GeneratedBy { get => m_GeneratedBy; set => m_GeneratedBy = value; }
		public string ReportName { get => m_ReportName; set => m_ReportName = value; }
		public short QualityModerate { get => m_QualityModerate; set => m_QualityModerate = value; }
		public short QualityNoSegregation { get => m_QualityNoSegregation; set => m_QualityNoSegregation = value; }
		public string TimeZoneID { get => m_TimeZoneID; set => m_TimeZoneID = value; }
		public string CrewID { get => m_CrewID; set => m_CrewID = value; }
		public string JobID { get => m_JobID; set => m_JobID = value; }
		public double LayerThickness2 { get => m_LayerThickness2; set => m_LayerThickness2 = value; }
		public int TimeZoneBias { get => m_TimeZoneBias; set => m_TimeZoneBias = value; }

		public override uint Version => 7; //!< Serialization version number.

		/// <summary>
		/// Does not call base.Clone, so each base property is copied here by hand, and any field
		/// added to ProjectSettings must be added here as well. SensorInfos is assigned as the same
		/// array object, so both instances share its ThermalSensorInfo entries.
		/// </summary>
		public override object Clone() 
		{
			ProjectSettingsV7 settingsExt = new ProjectSettingsV7();

			settingsExt.UniqueID = this.UniqueID;
			settingsExt.Comment = Comment;
			settingsExt.CreationDate = CreationDate;
			settingsExt.DeviceID = DeviceID;
			settingsExt.DistanceCorrectionFactor = DistanceCorrectionFactor;
			settingsExt.LayerThickness = LayerThickness;
			settingsExt.Lift = Lift;
			settingsExt.BeamLength = BeamLength;
			settingsExt.MotionDataProviderUsed = MotionDataProviderUsed;
			settingsExt.NumberOfSensors = NumberOfSensors;
			settingsExt.OperatorName = OperatorName;
			settingsExt.PaverID = PaverID;
			settingsExt.PavingWidth = PavingWidth;
			settingsExt.RoadwayID = RoadwayID;
			settingsExt.RollingRadius = RollingRadius;
			settingsExt.RowSpace = RowSpace;
			settingsExt.SampleRate = SampleRate;
			settingsExt.SensorsOffMat = SensorsOffMat;
			settingsExt.ShouldIgnoreSensors = ShouldIgnoreSensors;
			settingsExt.SpotSpace = SpotSpace;
			settingsExt.StartLocation = StartLocation;
			settingsExt.StartStation = StartStation;
			settingsExt.StartStationOffset = StartStationOffset;
			settingsExt.StartTime = StartTime;
			settingsExt.StationDistance = StationDistance;
			settingsExt.StationsAscending = StationsAscending;
			settingsExt.ThermalDataProviderUsed = ThermalDataProviderUsed;
			settingsExt.UseMINDSUpload = UseMINDSUpload;
			settingsExt.TimeZoneBias = TimeZoneBias;
			settingsExt.LayerThickness2 = LayerThickness2;
			settingsExt.JobID = JobID;
			settingsExt.CrewID = CrewID;
			settingsExt.TimeZoneID = TimeZoneID;
			settingsExt.QualityNoSegregation = QualityNoSegregation;
			settingsExt.QualityModerate = QualityModerate;
			settingsExt.SegmentLength = SegmentLength;
			settingsExt.ReportName = ReportName;
			settingsExt.GeneratedBy = GeneratedBy;
			settingsExt.SensorInfos = SensorInfos;
			settingsExt.GPSAntennaOffsetFromOuterLeftSensorX = GPSAntennaOffsetFromOuterLeftSensorX;
			settingsExt.GPSAntennaOffsetFromOuterLeftSensorY = GPSAntennaOffsetFromOuterLeftSensorY;
							
			return settingsExt;
		}

		public override SerializableTypeID TypeID => SerializableTypeID.ProjectSettingsV7;

		/// <summary>
		/// Up to UseMINDSUpload the output matches the base layout byte for byte, so a reader of
		/// the version 6 layout can read the prefix of this record.
		/// </summary>
		public override byte[] ToByteArray()
		{
			byte[] result;

			using (var ms = new MemoryStream())
			using (var bw = new BinaryWriter(ms))
			{
				bw.Write(m_Comment);
				bw.Write(m_CreationDate.Ticks);
				bw.Write(m_DeviceID);
				bw.Write(m_DistanceCorrectionFactor);
				bw.Write(m_LayerThickness);
				bw.Write(m_Lift);
				bw.Write(m_BeamLength);
				bw.Write((int)m_MotionDataProviderUsed);
				bw.Write(m_NumberOfSensors);
				bw.Write(m_OperatorName);
				bw.Write(m_PaverID);
				bw.Write(m_PavingWidth);
				bw.Write(m_RoadwayID);
				bw.Write(m_RollingRadius);
				bw.Write(m_RowSpace);
				bw.Write(m_SampleRate);
				bw.Write(m_SegmentLength);

				if (m_SensorsOffMat == null)
				{
					bw.Write((byte)0);
				}
				else
				{
					bw.Write((byte)m_SensorsOffMat.Length);
					foreach (bool offMat in m_SensorsOffMat)
					{
						bw.Write(offMat);
					}
				}

				bw.Write(m_ShouldIgnoreSensors);
				bw.Write(m_SpotSpace);
				bw.Write(m_StartLocation);
				bw.Write(m_StartStation);
				bw.Write(m_StartStationOffset);
				bw.Write(m_StartTime.Ticks);
				bw.Write(m_StationDistance);
				bw.Write(m_StationsAscending);
				bw.Write((int)m_ThermalDataProviderUsed);
				bw.Write(m_UniqueID.ToByteArray(), 0, 16);
				bw.Write(m_UseMINDSUpload);
				bw.Write(m_TimeZoneBias);
				bw.Write(m_LayerThickness2);
				// BinaryWriter.Write(string) throws on null and these setters allow null, which is
				// why the empty-string fallback is needed.
				bw.Write(m_JobID ?? String.Empty);
				bw.Write(m_CrewID ?? String.Empty);
				bw.Write(m_TimeZoneID ?? String.Empty);
				bw.Write(m_QualityModerate);
				bw.Write(m_QualityNoSegregation);
				bw.Write(m_ReportName ?? String.Empty);
				bw.Write(m_GeneratedBy ?? String.Empty);

				// Writes a one-byte count, then for each entry a UInt16 byte size followed by that
				// entry's bytes, so the reader can cut out each entry without knowing its format.
				// For example, two entries of 40 and 52 bytes take 1 + (2+40) + (2+52) = 97 bytes.
				// Entries must be non-null and at most 65535 bytes each.
				if (m_SensorInfos == null) 
				{
					bw.Write((byte)0);
				}
				else 
				{
					bw.Write((byte)m_SensorInfos.Length);
					foreach (ThermalSensorInfo info in m_SensorInfos) 
					{
						byte[] raw = info.ToByteArray();
						bw.Write((UInt16)raw.Length);
						bw.Write(raw, 0, raw.Length);
					}
				}

				bw.Write(m_GPSAntennaOffsetFromOuterLeftSensorX);
				bw.Write(m_GPSAntennaOffsetFromOuterLeftSensorY);
				result = ms.ToArray();
			}
			
			return result;
		}

		/// <summary>
		/// Mirrors ToByteArray field for field. Given a version 6 record, it runs out of data after
		/// UseMINDSUpload and BinaryReader throws EndOfStreamException.
		/// </summary>
		public override void FromByteArray(byte[] raw)
		{
			using (var ms = new MemoryStream(raw))
			using (var br = new BinaryReader(ms))
			{
				m_Comment = br.ReadString();
				m_CreationDate = new DateTime(br.ReadInt64(), DateTimeKind.Utc);
				m_DeviceID = br.ReadString();
				m_DistanceCorrectionFactor = br.ReadDouble();
				m_LayerThickness = br.ReadDouble();
				m_Lift = br.ReadInt32();
				m_BeamLength = br.ReadDouble();
				m_MotionDataProviderUsed = (MotionDataProviders)br.ReadInt32();
				m_NumberOfSensors = br.ReadInt32();
				m_OperatorName = br.ReadString();
				m_PaverID = br.ReadString();
				m_PavingWidth = br.ReadDouble();
				m_RoadwayID = br.ReadString();
				m_RollingRadius = br.ReadDouble();
				m_RowSpace = br.ReadInt32();
				m_SampleRate = br.ReadDouble();
				m_SegmentLength = br.ReadInt32();

				byte boolLength = br.ReadByte();
				if (boolLength > 0)
				{
					m_SensorsOffMat = new bool[boolLength];
					for (int i = 0; i < m_SensorsOffMat.Length; ++i)
					{
						m_SensorsOffMat[i] = br.ReadBoolean();
					}
				}

				m_ShouldIgnoreSensors = br.ReadBoolean();
				m_SpotSpace = br.ReadDouble();
				m_StartLocation = br.ReadString();
				m_StartStation = br.ReadInt32();
				m_StartStationOffset = br.ReadDouble();
				m_StartTime = new DateTime(br.ReadInt64(), DateTimeKind.Utc);
				m_StationDistance = br.ReadDouble();
				m_StationsAscending = br.ReadBoolean();
				m_ThermalDataProviderUsed = (ThermalDataProviders)br.ReadInt32();
				byte[] uuid = new byte[16];
				br.Read(uuid, 0, 16);
				m_UniqueID = new Guid(uuid);
				m_UseMINDSUpload = br.ReadBoolean();
				m_TimeZoneBias = br.ReadInt32();
				m_LayerThickness2 = br.ReadDouble();
				m_JobID = br.ReadString();
				m_CrewID = br.ReadString();
				m_TimeZoneID = br.ReadString();
				m_QualityModerate = br.ReadInt16();
				m_QualityNoSegregation = br.ReadInt16();
				m_ReportName = br.ReadString();
				m_GeneratedBy = br.ReadString();

				byte arrayLength = br.ReadByte();
				// As with SensorsOffMat, a count of 0 leaves m_SensorInfos as it was, which is
				// null for a fresh instance.
				if (arrayLength > 0)
				{
					m_SensorInfos = new ThermalSensorInfo[arrayLength];
					for (int i = 0; i < arrayLength; ++i)
					{
						// The size prefix bounds each entry, so ThermalSensorInfo.FromByteArray
						// sees only its own bytes.
						UInt16 infoSize = br.ReadUInt16();
						byte[] infoRaw = new byte[infoSize];
						br.Read(infoRaw, 0, infoRaw.Length);
						m_SensorInfos[i] = new ThermalSensorInfo();
						m_SensorInfos[i].FromByteArray(infoRaw);
					}
				}

				m_GPSAntennaOffsetFromOuterLeftSensorX = br.ReadDouble();
				m_GPSAntennaOffsetFromOuterLeftSensorY = br.ReadDouble();
			}
		}

		/// <summary>
		/// Fields added in version 7 have no setter checks. The numeric ones start at zero and
		/// SensorInfos starts at null.
		/// </summary>
		protected int m_TimeZoneBias;
		protected double m_LayerThickness2;
		protected ThermalSensorInfo[] m_SensorInfos;
		protected double m_GPSAntennaOffsetFromOuterLeftSensorX;
		protected double m_GPSAntennaOffsetFromOuterLeftSensorY;
		protected string m_JobID = String.Empty;
		protected string m_CrewID = String.Empty;
		protected string m_TimeZoneID = String.Empty;
		/// <summary>
		/// Defaults a new instance keeps until a setter or FromByteArray replaces them.
		/// </summary>
		protected short m_QualityNoSegregation = 139;
		protected short m_QualityModerate = 278;
		protected string m_ReportName = "Tex 244-F";
		protected string m_GeneratedBy = "Operand";
	}
}
