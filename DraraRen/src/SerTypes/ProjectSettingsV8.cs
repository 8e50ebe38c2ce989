/*
 * Extends the version 7 project settings with an optional array of non-thermal sensor infos and
 * three screed widths, and reports version 8 with its own type ID. ToByteArray writes every
 * inherited field and then the new ones in one fixed order, and FromByteArray must read them back
 * in exactly that order. Each sensor info array is framed as a one-byte count, then a ushort byte
 * length before each item. The three widths come last and are read only while bytes remain, so a
 * buffer that ends after the single sensor infos loads with those widths at 0.
 */
using System;
using System.IO;

namespace SerTypes
{
	public class ProjectSettingsV8 : ProjectSettingsV7
	{
		/// <summary>
		/// Null means no non-thermal sensors and is written as a count of 0. FromByteArray assigns
		/// this field only when the count is above 0, so a count of 0 leaves whatever value the
		/// object already held.
		/// </summary>
		protected SingleIRSensorInfo[] m_SingleSensorInfos;
		protected ushort m_BaseScreedWidth;
		protected ushort m_FixScreedWidthLeft;
		protected ushort m_FixScreedWidthRight;

		public ProjectSettingsV8()
		{
		}

		/// <summary>
		/// Optional array of non-thermal sensor infos.
		/// </summary>
		public SingleIRSensorInfo[] SingleSensorInfos
		{
			get { return m_SingleSensorInfos; }
			set { m_SingleSensorInfos = value; }
		}

		/// <summary>
		/// Base screed width in mm (fixed screed width).
		/// </summary>
		public ushort BaseScreedWidth
		{
			get { return m_BaseScreedWidth; }
			set { m_BaseScreedWidth = value; }
		}

		/// <summary>
		/// Fixed screed width left in mm.
		/// </summary>
		public ushort FixScreedWidthLeft
		{
			get { return m_FixScreedWidthLeft; }
			set { m_FixScreedWidthLeft = value; }
		}

		/// <summary>
		/// Fixed screed width right in mm.
		/// </summary>
		public ushort FixScreedWidthRight
		{
			get { return m_FixScreedWidthRight; }
			set { m_FixScreedWidthRight = value; }
		}

		/// <summary>
		/// Overrides the inherited version number with 8.
		/// </summary>
		public override uint Version
		{
			get { return 8; }
		}

		/// <summary>
		/// Copies field by field; SingleSensorInfos is assigned by reference, so the clone shares
		/// that array and its items with the source. The thermal SensorInfos array is shared the
		/// same way.
		/// </summary>
		public override object Clone()
		{
			// The clone starts from the default constructor and copies each property by hand. Any
			// field added to this class or its bases must also be added here, or the clone keeps
			// that field's default value.
			ProjectSettingsV8 obj = new ProjectSettingsV8();
			obj.UniqueID = UniqueID;
			obj.Comment = Comment;
			obj.DeviceID = DeviceID;
			obj.PaverID = PaverID;
			obj.RowSpace = RowSpace;
			obj.SensorInfos = SensorInfos;
			obj.CreationDate = CreationDate;
			obj.DistanceCorrectionFactor = DistanceCorrectionFactor;
			obj.LayerThickness = LayerThickness;
			obj.Lift = Lift;
			obj.BeamLength = BeamLength;
			obj.MotionDataProviderUsed = MotionDataProviderUsed;
			obj.NumberOfSensors = NumberOfSensors;
			obj.OperatorName = OperatorName;
			obj.PavingWidth = PavingWidth;
			obj.RoadwayID = RoadwayID;
			obj.RollingRadius = RollingRadius;
			obj.SampleRate = SampleRate;
			obj.SensorsOffMat = SensorsOffMat;
			obj.ShouldIgnoreSensors = ShouldIgnoreSensors;
			obj.SpotSpace = SpotSpace;
			obj.StartLocation = StartLocation;
			obj.StartStation = StartStation;
			obj.StartStationOffset = StartStationOffset;
			obj.StartTime = StartTime;
			obj.StationDistance = StationDistance;
			obj.StationsAscending = StationsAscending;
			obj.ThermalDataProviderUsed = ThermalDataProviderUsed;
			obj.UseMINDSUpload = UseMINDSUpload;
			obj.TimeZoneBias = TimeZoneBias;
			obj.LayerThickness2 = LayerThickness2;

			obj.JobID = JobID;
			obj.CrewID = CrewID;
			obj.TimeZoneID = TimeZoneID;
			obj.QualityNoSegregation = QualityNoSegregation;
			obj.QualityModerate = QualityModerate;
			obj.SegmentLength = SegmentLength;
			obj.ReportName = ReportName;
			obj.GeneratedBy = GeneratedBy;

			obj.GPSAntennaOffsetFromOuterLeftSensorX = GPSAntennaOffsetFromOuterLeftSensorX;
			obj.GPSAntennaOffsetFromOuterLeftSensorY = GPSAntennaOffsetFromOuterLeftSensorY;

			obj.SingleSensorInfos = SingleSensorInfos;
			obj.BaseScreedWidth = BaseScreedWidth;
			obj.FixScreedWidthLeft = FixScreedWidthLeft;
			obj.FixScreedWidthRight = FixScreedWidthRight;

			return obj;
		}

		public override SerializableTypeID TypeID
		{
			get { return SerializableTypeID.ProjectSettingsV8; }
		}

		/// <summary>
		/// Serializes into a byte array.
		/// </summary>
		public override byte[] ToByteArray()
		{
			// memory stream to store data
			byte[] retVal;
			using (MemoryStream ms = new MemoryStream())
			{

				using (System.IO.BinaryWriter bw = new System.IO.BinaryWriter(ms))
				{
					// write all stuff here
					bw.Write(m_Comment);
					// Only the tick count is stored, so the DateTimeKind is lost. FromByteArray
					// always rebuilds the value with Kind Utc, and a local time round-trips as the
					// same ticks labelled Utc.
					bw.Write(m_CreationDate.Ticks);
					bw.Write(m_DeviceID);
					bw.Write(m_DistanceCorrectionFactor);
					bw.Write(m_LayerThickness);
					bw.Write(m_Lift);
					bw.Write(m_BeamLength);
					// Enum values are stored as 32-bit ints and cast back on read, so renumbering
					// an enum member changes how existing buffers are read.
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

					// Write SensorsOffMat
					if (m_SensorsOffMat == null)
					{
						// The count takes one byte, giving a range of 0 to 255. A null array and
						// an empty array both write 0, and on read both stay null on a fresh
						// object.
						bw.Write((byte)0);
					}
					else
					{
						bw.Write((byte)m_SensorsOffMat.Length);
						foreach (bool b in m_SensorsOffMat)
							bw.Write(b);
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
					// The Guid takes a fixed 16 bytes with no length prefix. The reader relies on
					// this width when it reads exactly 16 bytes back.
					bw.Write(m_UniqueID.ToByteArray(), 0, 16);
					bw.Write(m_UseMINDSUpload);
					bw.Write(m_TimeZoneBias);
					bw.Write(m_LayerThickness2);
					// BinaryWriter.Write(string) throws on null, so these strings are written as
					// empty instead. A null value therefore comes back as an empty string.
					bw.Write(m_JobID ?? String.Empty);
					bw.Write(m_CrewID ?? String.Empty);
					bw.Write(m_TimeZoneID ?? String.Empty);
					// QualityModerate is written before QualityNoSegregation, and the reader uses
					// the same order. Swapping either side alone would exchange the two values.
					bw.Write(m_QualityModerate);
					bw.Write(m_QualityNoSegregation);
					bw.Write(m_ReportName ?? String.Empty);
					bw.Write(m_GeneratedBy ?? String.Empty);

					// Write m_SensorInfos (Thermal sensor infos)
					if (m_SensorInfos == null)
					{
						bw.Write((byte)0);
					}
					else
					{
						// Each item is written as a ushort byte length followed by its bytes, so
						// the reader can cut out each item's slice without knowing its format. A
						// ThermalSensorInfo item is 1 + 4 + 4 = 9 bytes, so each entry takes 11
						// bytes on the wire.
						bw.Write((byte)m_SensorInfos.Length);
						foreach (ThermalSensorInfo info in m_SensorInfos)
						{
							byte[] infoData = info.ToByteArray();
							bw.Write((ushort)infoData.Length);
							bw.Write(infoData, 0, infoData.Length);
						}
					}

					bw.Write(m_GPSAntennaOffsetFromOuterLeftSensorX);
					bw.Write(m_GPSAntennaOffsetFromOuterLeftSensorY);

					// Write m_SingleSensorInfos (non-Thermal sensor infos)
					if (m_SingleSensorInfos == null)
					{
						bw.Write((byte)0);
					}
					else
					{
						// Uses the same count-then-length-prefixed framing as the thermal infos,
						// but with SingleIRSensorInfo serialization.
						bw.Write((byte)m_SingleSensorInfos.Length);
						foreach (SingleIRSensorInfo info in m_SingleSensorInfos)
						{
							byte[] infoData = info.ToByteArray();
							bw.Write((ushort)infoData.Length);
							bw.Write(infoData, 0, infoData.Length);
						}
					}

					// Write V8 scalar fields
					bw.Write(m_BaseScreedWidth);
					// The three widths, two bytes each, must stay at the very end of the buffer.
					// FromByteArray can only default trailing fields to 0, so anything written
					// after them would make older and newer buffers unreadable.
					bw.Write(m_FixScreedWidthLeft);
					bw.Write(m_FixScreedWidthRight);
				}

				// ToArray is called after the writer's using block has ended, so the writer has
				// flushed into the stream. MemoryStream.ToArray still works on a closed stream.
				retVal = ms.ToArray();
			}

			return retVal;
		}

		public override void FromByteArray(byte[] raw)
		{
			// memory stream to store data
			using (MemoryStream ms = new MemoryStream(raw))
			{
				using (System.IO.BinaryReader br = new System.IO.BinaryReader(ms))
				{
					// read all stuff here
					m_Comment = br.ReadString();
					// Ticks are always turned back into a UTC DateTime, which matches what
					// CreationDateTime-style assertions in related types expect.
					m_CreationDate = new DateTime(br.ReadInt64(), DateTimeKind.Utc);
					m_DeviceID = br.ReadString();
					m_DistanceCorrectionFactor = br.ReadDouble();
					m_LayerThickness = br.ReadDouble();
					m_Lift = br.ReadInt32();
					m_BeamLength = br.ReadDouble();
					m_MotionDataProviderUsed = (DraraRen.SDK.MotionDataProviders)br.ReadInt32();
					m_NumberOfSensors = br.ReadInt32();
					m_OperatorName = br.ReadString();
					m_PaverID = br.ReadString();
					m_PavingWidth = br.ReadDouble();
					m_RoadwayID = br.ReadString();
					m_RollingRadius = br.ReadDouble();
					m_RowSpace = br.ReadInt32();
					m_SampleRate = br.ReadDouble();
					m_SegmentLength = br.ReadInt32();

					// Read SensorsOffMat
					byte lengthSoff = br.ReadByte();
					// With a count of 0 the existing array is left as it was rather than cleared.
					if (lengthSoff > 0)
					{
						m_SensorsOffMat = new bool[lengthSoff];
						for (int i = 0; i < m_SensorsOffMat.Length; i++)
							m_SensorsOffMat[i] = br.ReadBoolean();
					}

					m_ShouldIgnoreSensors = br.ReadBoolean();
					m_SpotSpace = br.ReadDouble();
					m_StartLocation = br.ReadString();
					m_StartStation = br.ReadInt32();
					m_StartStationOffset = br.ReadDouble();
					m_StartTime = new DateTime(br.ReadInt64(), DateTimeKind.Utc);
					m_StationDistance = br.ReadDouble();
					m_StationsAscending = br.ReadBoolean();
					m_ThermalDataProviderUsed = (DraraRen.SDK.ThermalDataProviders)br.ReadInt32();

					byte[] idArray = new byte[16];
					// The 16 raw bytes are in the layout produced by Guid.ToByteArray when
					// writing.
					br.Read(idArray, 0, 16);
					m_UniqueID = new Guid(idArray);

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

					// Read Thermal m_SensorInfos
					byte lengthSennsors = br.ReadByte();
					if (lengthSennsors > 0)
					{
						m_SensorInfos = new ThermalSensorInfo[lengthSennsors];
						for (int i = 0; i < lengthSennsors; i++)
						{
							// Reads this item's length prefix and then exactly that many bytes.
							// ThermalSensorInfo.FromByteArray then parses only its own slice, and
							// the stream stays aligned for the next item.
							int infoBytesCount = br.ReadUInt16();
							byte[] bufferSensorInfos = new byte[infoBytesCount];
							br.Read(bufferSensorInfos, 0, bufferSensorInfos.Length);

							m_SensorInfos[i] = new ThermalSensorInfo();
							m_SensorInfos[i].FromByteArray(bufferSensorInfos);
						}
					}

					m_GPSAntennaOffsetFromOuterLeftSensorX = br.ReadDouble();
					m_GPSAntennaOffsetFromOuterLeftSensorY = br.ReadDouble();

					// Read non-Thermal m_SingleSensorInfos
					byte lengthSingleSensors = br.ReadByte();
					if (lengthSingleSensors > 0)
					{
						// Mirrors the thermal loop for SingleIRSensorInfo, including the ushort
						// length prefix per item.
						m_SingleSensorInfos = new SingleIRSensorInfo[lengthSingleSensors];
						for (int i = 0; i < lengthSingleSensors; i++)
						{
							int infoBytesCount = br.ReadUInt16();
							byte[] bufferSensorInfos = new byte[infoBytesCount];
							br.Read(bufferSensorInfos, 0, bufferSensorInfos.Length);

							m_SingleSensorInfos[i] = new SingleIRSensorInfo();
							m_SingleSensorInfos[i].FromByteArray(bufferSensorInfos);
						}
					}

					// V8 scalar fields — with position checks for backward compatibility
					m_BaseScreedWidth = (ms.Position + System.Runtime.InteropServices.Marshal.SizeOf(m_BaseScreedWidth) <= ms.Length)
						? br.ReadUInt16() : (ushort)0;
					// Each width is read only when Position plus 2 (the size of a ushort) is still
					// within the buffer, and otherwise becomes 0. For example, with 3 bytes left,
					// BaseScreedWidth is read and leaves 1 byte, so both later checks fail and
					// FixScreedWidthLeft and FixScreedWidthRight are set to 0.
					m_FixScreedWidthLeft = (ms.Position + System.Runtime.InteropServices.Marshal.SizeOf(m_FixScreedWidthLeft) <= ms.Length)
						? br.ReadUInt16() : (ushort)0;
					m_FixScreedWidthRight = (ms.Position + System.Runtime.InteropServices.Marshal.SizeOf(m_FixScreedWidthRight) <= ms.Length)
						? br.ReadUInt16() : (ushort)0;
				}
			}
		}
	}
}
