using System;
using System.IO;
using System.Diagnostics;

namespace SerTypes
{
	/// <summary>
	/// Thickness measured by paver.
	/// </summary>
	public class Thickness : IByteArrayConvertible, IHasTimeStamp
	{
		private DateTime m_TimeStamp;
		private DateTime m_TimeStampGPS;
		/// <summary>
		/// Field initial values stay in place until set or overwritten by FromByteArray, which
		/// always reads every field.
		/// </summary>
		private double m_Latitude = 10000;
		private double m_Longitude = 10000;
		private float m_Altitude = 10000;
		private float m_ThicknessLeft = 1000;
		private float m_ThicknessRight = 1000;
		private float m_ThicknessAverage = 1000;
		private float m_TemperatureLeft = 10000;
		private float m_TemperatureRight = 10000;
		private float m_ScreedWidthFixed = 10000;
		private float m_ScreedWidthLeft = 1000;
		private float m_ScreedWidthRight = 1000;
		private float m_Distance = -10000;
		private float m_Area = -10000;
		private float m_DistanceB_Left = -10000;
		private float m_DistanceB_Right = -10000;

		/// <summary>
		/// Provides a time stamp.
		/// </summary>
		public DateTime TimeStamp
		{
			get { return m_TimeStamp; }
			set { m_TimeStamp = value; }
		}

		/// <summary>
		/// Provides time stamp by GPS receiver.
		/// </summary>
		public DateTime TimeStampGPS
		{
			get { return m_TimeStampGPS; }
			set { m_TimeStampGPS = value; }
		}

		/// <summary>
		/// Get/Set the Latidude of the paver when the thickness was measured.
		/// </summary>
		public double Latitude
		{
			get { return m_Latitude; }
			set { m_Latitude = value; }
		}

		/// <summary>
		/// Get/Set the Longitude of the paver when the thickness was measured.
		/// </summary>
		public double Longitude
		{
			get { return m_Longitude; }
			set { m_Longitude = value; }
		}

		/// <summary>
		/// Get/Set the Altitude of the paver when the thickness was measured.
		/// </summary>
		public float Altitude
		{
			get { return m_Altitude; }
			set { m_Altitude = value; }
		}

		/// <summary>
		/// Get/Set the Thickness Left of the paver when the thickness was measured.
		/// </summary>
		public float ThicknessLeft
		{
			get { return m_ThicknessLeft; }
			set { m_ThicknessLeft = value; }
		}

		/// <summary>
		/// Get/Set the Thickness Right of the paver when the thickness was measured.
		/// </summary>
		public float ThicknessRight
		{
			get { return m_ThicknessRight; }
			set { m_ThicknessRight = value; }
		}

		/// <summary>
		/// Get/Set the Thickness Average of the paver when the thickness was measured.
		/// </summary>
		public float ThicknessAverage
		{
			get { return m_ThicknessAverage; }
			set { m_ThicknessAverage = value; }
		}

		/// <summary>
		/// Get/Set the Temperature Left of the paver when the thickness was measured.
		/// </summary>
		public float TemperatureLeft
		{
			get { return m_TemperatureLeft; }
			set { m_TemperatureLeft = value; }
		}

		/// <summary>
		/// Get/Set the Temperature Right of the paver when the thickness was measured.
		/// </summary>
		public float TemperatureRight
		{
			get { return m_TemperatureRight; }
			set { m_TemperatureRight = value; }
		}

		/// <summary>
		/// Get/Set the Fixed screed width of the paver when the thickness was measured.
		/// </summary>
		public float ScreedWidthFixed
		{
			get { return m_ScreedWidthFixed; }
			set { m_ScreedWidthFixed = value; }
		}

		/// <summary>
		/// Get/Set the Variable screed width left of the paver when the thickness was measured.
		/// </summary>
		public float ScreedWidthLeft
		{
			get { return m_ScreedWidthLeft; }
			set { m_ScreedWidthLeft = value; }
		}

		/// <summary>
		/// Get/Set the Variable screed width right of the paver when the thickness was measured.
		/// </summary>
		public float ScreedWidthRight
		{
			get { return m_ScreedWidthRight; }
			set { m_ScreedWidthRight = value; }
		}

		/// <summary>
		/// Get/Set the Distance of the paver when the thickness was measured.
		/// </summary>
		public float Distance
		{
			get { return m_Distance; }
			set { m_Distance = value; }
		}

		/// <summary>
		/// Get/Set the Area of the paver when the thickness was measured.
		/// </summary>
		public float Area
		{
			get { return m_Area; }
			set { m_Area = value; }
		}

		/// <summary>
		/// Get/Set the Distance B left of the paver when the thickness was measured.
		/// </summary>
		public float DistanceB_Left
		{
			get { return m_DistanceB_Left; }
			set { m_DistanceB_Left = value; }
		}

		/// <summary>
		/// Get/Set the Distance B right of the paver when the thickness was measured.
		/// </summary>
		public float DistanceB_Right
		{
			get { return m_DistanceB_Right; }
			set { m_DistanceB_Right = value; }
		}

		/// <summary>
		/// Provides the serialization identifier for this type.
		/// </summary>
		public SerializableTypeID TypeID
		{
			get { return SerializableTypeID.Thickness; }
		}

		public byte[] ToByteArray()
		{
			// memory stream to store data
			using (MemoryStream ms = new MemoryStream())
			{

				using (System.IO.BinaryWriter bw = new System.IO.BinaryWriter(ms))
				{
					// write all stuff here
					bw.Write(m_TimeStamp.Ticks);
					bw.Write(m_TimeStampGPS.Ticks);
					bw.Write(m_Latitude);
					bw.Write(m_Longitude);
					bw.Write(m_Altitude);
					bw.Write(m_ThicknessLeft);
					bw.Write(m_ThicknessRight);
					bw.Write(m_ThicknessAverage);
					bw.Write(m_TemperatureLeft);
					bw.Write(m_TemperatureRight);
					bw.Write(m_ScreedWidthFixed);
					bw.Write(m_ScreedWidthLeft);
					bw.Write(m_ScreedWidthRight);
					bw.Write(m_Distance);
					bw.Write(m_Area);
					bw.Write(m_DistanceB_Left);
					bw.Write(m_DistanceB_Right);
				}

				return ms.ToArray();
			}
		}

		public void FromByteArray(byte[] raw)
		{
			// memory stream to store data
			using (MemoryStream ms = new MemoryStream(raw))
			{
				using (System.IO.BinaryReader br = new System.IO.BinaryReader(ms))
				{
					// read all stuff here
					m_TimeStamp = new DateTime(br.ReadInt64(), DateTimeKind.Utc);
					m_TimeStampGPS = new DateTime(br.ReadInt64(), DateTimeKind.Utc);
					m_Latitude = br.ReadDouble();
					m_Longitude = br.ReadDouble();
					// Data shorter than 84 bytes makes the reader throw partway, leaving the
					// earlier fields already overwritten.
					m_Altitude = br.ReadSingle();
					m_ThicknessLeft = br.ReadSingle();
					m_ThicknessRight = br.ReadSingle();
					m_ThicknessAverage = br.ReadSingle();
					m_TemperatureLeft = br.ReadSingle();
					m_TemperatureRight = br.ReadSingle();
					m_ScreedWidthFixed = br.ReadSingle();
					m_ScreedWidthLeft = br.ReadSingle();
					m_ScreedWidthRight = br.ReadSingle();
					m_Distance = br.ReadSingle();
					m_Area = br.ReadSingle();
					m_DistanceB_Left = br.ReadSingle();
					m_DistanceB_Right = br.ReadSingle();
				}
			}
		}

		/// <summary>
		/// Provides the time when the spot was measured by the sensor. Bad clocks on the sensor obviously mean that the time provided by the sensors is inaccurate.
		/// That's why the IThermalData object provides also a timestamp when it was stored.
		/// </summary>
		/// <remarks>
		/// ISerializable
		/// </remarks>
		/// <value>UTC <see cref="System.DateTime"/>!</value>
		public System.DateTime CreationDateTime
		{
			get
			{
				Debug.Assert(m_TimeStamp.Kind == DateTimeKind.Utc);
				return m_TimeStamp;
			}
		}
	}
}
