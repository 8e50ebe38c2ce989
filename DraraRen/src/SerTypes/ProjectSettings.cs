/*
 * Holds the settings of one paving survey project and turns them into a flat binary record and
 * back. The property setters normalize their input: string setters store an empty string in place
 * of null, and Lift and LayerThickness turn any negative value into a fixed invalid marker.
 * ToByteArray writes every field with a BinaryWriter in a fixed order, and FromByteArray reads
 * them back in that same order, so the two methods must always change together. Clone builds a new
 * instance through the property setters, and Version and TypeID let callers tell this layout apart
 * from the derived one.
 */
using System;
using System.IO;
using DraraRen.SDK;

namespace SerTypes
{
	public class ProjectSettings : ICloneable, IByteArrayConvertible, IHasTimeStamp
	{
		/// <summary>
		/// Marker that the Lift setter stores for any negative input, so setting -5 reads back as
		/// -1.
		/// </summary>
		public static readonly int s_InvalidLift = -1;

		/// <summary>
		/// The float literal -1.0f widens exactly to the double -1.0. LayerThickness takes this
		/// value for any negative input.
		/// </summary>
		public static readonly double s_InvalidLayerThickness = -1.0f;

		#region Constructors / Destructors

		//Constructor
		public ProjectSettings() { }

		#endregion

		#region Accessors / Mutators

		public string DeviceID
		{
			get { return m_DeviceID; }
			// Like the other string setters, this turns null into an empty string. That matters
			// because ToByteArray passes these fields straight to BinaryWriter.Write(string),
			// which throws on null.
			set { m_DeviceID = value ?? string.Empty; }
		}

		public string PaverID
		{
			get { return m_PaverID; }
			set { m_PaverID = value ?? string.Empty; }
		}

		public Guid UniqueID
		{
			get { return m_UniqueID; }
			set { m_UniqueID = value; }
		}

		public int RowSpace
		{
			get { return m_RowSpace; }
			set { m_RowSpace = value; }
		}

		public int SegmentLength
		{
			get { return m_SegmentLength; }
			set { m_SegmentLength = value; }
		}

		public string OperatorName
		{
			get { return m_OperatorName; }
			set { m_OperatorName = value ?? string.Empty; }
		}

		public string RoadwayID
		{
			get { return m_RoadwayID; }
			set { m_RoadwayID = value ?? string.Empty; }
		}

		public string StartLocation
		{
			get { return m_StartLocation; }
			set { m_StartLocation = value ?? string.Empty; }
		}

		public string Comment
		{
			get { return m_Comment; }
			set { m_Comment = value ?? string.Empty; }
		}

		/// <summary>
		/// Non-negative values are stored as given: 3 stays 3 and 0 stays 0, but -2 becomes
		/// s_InvalidLift. FromByteArray writes m_Lift directly, so a value read from bytes skips
		/// this check.
		/// </summary>
		public int Lift
		{
			get { return m_Lift; }
			set
			{
				if (value < 0) 
				{
					m_Lift = ProjectSettings.s_InvalidLift;
				}
				else 
				{
					m_Lift = value;
				}
			}
		}

		/// <summary>
		/// Follows the same rule as Lift. A value of 0.05 is kept and zero counts as valid, while
		/// -0.01 becomes s_InvalidLayerThickness, that is -1.0.
		/// </summary>
		public double LayerThickness
		{
			get { return m_LayerThickness; }
			set
			{
				if (value < 0) 
				{
					m_LayerThickness = ProjectSettings.s_InvalidLayerThickness;
				}
				else 
				{
					m_LayerThickness = value;
				}
			}
		}

		public double PavingWidth
		{
			get { return m_PavingWidth; }
			set { m_PavingWidth = value; }
		}

		public double SpotSpace
		{
			get { return m_SpotSpace; }
			set { m_SpotSpace = value; }
		}

		/// <summary>
		/// Reads and writes the same field as BeamLength, so setting either one changes both.
		/// </summary>
		[Obsolete("Use BeamLength instead.")]
		public double MeasureHeight
		{
			get { return m_BeamLength; }
			set { m_BeamLength = value; }
		}

		public double BeamLength
		{
			get { return m_BeamLength; }
			set { m_BeamLength = value; }
		}

		public int NumberOfSensors
		{
			get { return m_NumberOfSensors; }
			set { m_NumberOfSensors = value; }
		}

		public int StartStation
		{
			get { return m_StartStation; }
			set { m_StartStation = value; }
		}

		public double StartStationOffset
		{
			get { return m_StartStationOffset; }
			set { m_StartStationOffset = value; }
		}

		public double StationDistance
		{
			get { return m_StationDistance; }
			set { m_StationDistance = value; }
		}

		public bool StationsAscending
		{
			get { return m_StationsAscending; }
			set { m_StationsAscending = value; }
		}

		public double DistanceCorrectionFactor
		{
			get { return m_DistanceCorrectionFactor; }
			set { m_DistanceCorrectionFactor = value; }
		}

		public DateTime StartTime
		{
			get { return m_StartTime; }
			set { m_StartTime = value; }
		}

		/// <summary>
		/// Hands out and takes the array itself, so writing through the returned array changes this
		/// instance. ToByteArray stores its length in a single byte.
		/// </summary>
		public bool[] SensorsOffMat
		{
			get { return m_SensorsOffMat; }
			set { m_SensorsOffMat = value; }
		}

		public bool ShouldIgnoreSensors
		{
			get { return m_ShouldIgnoreSensors; }
			set { m_ShouldIgnoreSensors = value; }
		}

		public double RollingRadius
		{
			get { return m_RollingRadius; }
			set { m_RollingRadius = value; }
		}

		public double SampleRate
		{
			get { return m_SampleRate; }
			set { m_SampleRate = value; }
		}

		public DraraRen.SDK.MotionDataProviders MotionDataProviderUsed
		{
			get { return m_MotionDataProviderUsed; }
			set { m_MotionDataProviderUsed = value; }
		}

		public DraraRen.SDK.ThermalDataProviders ThermalDataProviderUsed
		{
			get { return m_ThermalDataProviderUsed; }
			set { m_ThermalDataProviderUsed = value; }
		}
		
		/// <summary>
		/// Layout number of the byte format written by ToByteArray. ProjectSettingsV7 overrides it
		/// with 7.
		/// </summary>
		public virtual uint Version => 6u;

		/// <summary>
		/// Time stamp of the report
		/// </summary>
		public DateTime CreationDate
		{
			get { return m_CreationDate; }
			set { m_CreationDate = value; }
		}

		public bool UseMINDSUpload
		{
			get { return m_UseMINDSUpload; }
			set { m_UseMINDSUpload = value; }
		}

		#endregion

		#region Public Methods

		/// <summary>
		/// Copies each field through the public setters, so Lift and LayerThickness pass their
		/// negative-value checks again and null strings cannot appear. UniqueID is copied across,
		/// so the clone carries the source's identifier instead of the fresh Guid its own
		/// constructor made.
		/// </summary>
		public virtual object Clone()
		{
			ProjectSettings deep = new ProjectSettings();

			deep.UniqueID = UniqueID;
			deep.Comment = Comment;
			deep.CreationDate = CreationDate;
			deep.DeviceID = DeviceID;
			deep.DistanceCorrectionFactor = DistanceCorrectionFactor;
			deep.LayerThickness = LayerThickness;
			deep.Lift = Lift;
			deep.BeamLength = BeamLength;
			deep.MotionDataProviderUsed = MotionDataProviderUsed;
			deep.NumberOfSensors = NumberOfSensors;
			deep.OperatorName = OperatorName;
			deep.PaverID = PaverID;
			deep.PavingWidth = PavingWidth;
			deep.RoadwayID = RoadwayID;
			deep.RollingRadius = RollingRadius;
			deep.RowSpace = RowSpace;
			deep.SampleRate = SampleRate;
			deep.SegmentLength = SegmentLength;
			deep.SensorsOffMat = SensorsOffMat;
			deep.ShouldIgnoreSensors = ShouldIgnoreSensors;
			deep.SpotSpace = SpotSpace;
			deep.StartLocation = StartLocation;
			deep.StartStation = StartStation;
			deep.StartStationOffset = StartStationOffset;
			deep.StartTime = StartTime;
			deep.StationDistance = StationDistance;
			deep.StationsAscending = StationsAscending;
			deep.ThermalDataProviderUsed = ThermalDataProviderUsed;
			deep.UseMINDSUpload = UseMINDSUpload;

			return deep;
		}

		public virtual SerializableTypeID TypeID { get { return SerializableTypeID.ProjectSettings; } }

		/// <summary>
		/// Strings are written with a length prefix, DateTimes as their Ticks only (their Kind is
		/// dropped), enums as Int32 and the Guid as its 16 raw bytes. The order of these writes is
		/// the wire format, and ProjectSettingsV7 writes the same sequence before its own fields.
		/// </summary>
		public virtual byte[] ToByteArray()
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

				// A single count byte comes before the flags, so lengths from 0 to 255 round-trip.
				// A null array and an empty array both write a count of 0.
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

				result = ms.ToArray();
			}

			return result;
		}

		/// <summary>
		/// Reads the fields in exactly the order ToByteArray wrote them, assigning the fields
		/// directly so the setter checks do not run. Reading stops after UseMINDSUpload and any
		/// later bytes are ignored, which lets this method read the leading part of a version 7
		/// record. A buffer that ends too early makes BinaryReader throw.
		/// </summary>
		public virtual void FromByteArray(byte[] raw)
		{
			using (var ms = new MemoryStream(raw))
			using (var br = new BinaryReader(ms))
			{
				m_Comment = br.ReadString();
				// Both timestamps come back marked DateTimeKind.Utc, whatever Kind they had when
				// written.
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
				// A count of 0 leaves the current array untouched, which for a new instance is the
				// 24-entry default, instead of making it null or empty.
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
			}
		}

		/// <summary>
		/// Read-only view of the same field that CreationDate uses.
		/// </summary>
		public DateTime CreationDateTime
		{
			get { return m_CreationDate; }
		}

		#endregion

		#region Fields

		/// <summary>
		/// Each new instance stamps both times with the current UTC time.
		/// </summary>
		protected DateTime m_StartTime = DateTime.UtcNow;
		protected DateTime m_CreationDate = DateTime.UtcNow;

		protected int m_Lift = 1;
		protected double m_LayerThickness = 0.02;
		protected double m_PavingWidth = 4.0;
		protected double m_BeamLength = 1.5;
		protected double m_StationDistance = 30.48;
		protected bool m_StationsAscending = true;
		protected double m_DistanceCorrectionFactor = 1.0;
		protected bool[] m_SensorsOffMat = new bool[24];

		protected string m_OperatorName = String.Empty;
		protected string m_RoadwayID = String.Empty;
		protected string m_StartLocation = String.Empty;
		protected string m_Comment = String.Empty;

		protected DraraRen.SDK.ThermalDataProviders m_ThermalDataProviderUsed = DraraRen.SDK.ThermalDataProviders.Bars;
		protected DraraRen.SDK.MotionDataProviders m_MotionDataProviderUsed = DraraRen.SDK.MotionDataProviders.Odo;

		protected double m_RollingRadius = 0.15915495; //Roadwatch encoder is 2 pi per input. 
		protected double m_SampleRate = 25.0;
		protected int m_SegmentLength = 4572;
		protected int m_RowSpace = 25;
		/// <summary>
		/// Every instance starts with a new Guid. FromByteArray and Clone replace it with the
		/// stored or source value.
		/// </summary>
		protected Guid m_UniqueID = Guid.NewGuid();
		protected string m_PaverID = String.Empty;
		protected string m_DeviceID = String.Empty;
		protected double m_SpotSpace = 0.33; //1ft

		/// <summary>
		/// Equals the default length of m_SensorsOffMat.
		/// </summary>
		private const int c_SensorOffMatMaxIndex = 24;
		protected int m_NumberOfSensors = 0;
		protected bool m_UseMINDSUpload = false;
		protected int m_StartStation = 0;
		protected double m_StartStationOffset = 0.0;
		protected bool m_ShouldIgnoreSensors = false;
		#endregion
	}
}
