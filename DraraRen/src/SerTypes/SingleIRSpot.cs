using System;
using System.Text;
using System.IO;
using System.Diagnostics;

namespace SerTypes
{
	/// <summary>
	/// One infrared reading from a single sensor, with optional GPS position. IRValue is in °C/10,
	/// e.g. 1453 means 145.3 °C.
	/// </summary>
	public class SingleIRSpot : IByteArrayConvertible, IHasTimeStamp, ICloneable
	{
		static public readonly short InvalidIRValue = -1000; // don't put/write InvalidIRValue into the thermal row (file)!
		private DateTime m_TimeStamp;
		private int m_Distance;
		private short m_IRValue;
		private byte m_SensorID;
		private GPSPosition m_GPSPosition = null;

		#region INTERFACE

		/// <summary>
		/// Get/Set the SensorID
		/// </summary>
		public byte SensorID
		{
			get { return m_SensorID; }
			set { m_SensorID = value; }
		}

		/// <summary>
		/// Get/Set the ThermalValue in °C/10.
		/// </summary>
		public short IRValue
		{
			get { return m_IRValue; }
			set { m_IRValue = value; }
		}

		/// <summary>
		/// Provides a time stamp.
		/// </summary>
		public DateTime TimeStamp
		{
			get { return m_TimeStamp; }
			set { m_TimeStamp = value; }
		}

		/// <summary>
		/// int is how we store the distance of measurements.
		/// </summary>
		public int Distance
		{
			get { return m_Distance; }
			set { m_Distance = value; }
		}

		public GPSPosition GPSPosition
		{
			get { return m_GPSPosition; }
			set { m_GPSPosition = value; }
		}

		public override string ToString()
		{
			StringBuilder buff = new StringBuilder();
			buff.Append("SerTypes.SingleIRSpot:Dst=");
			buff.Append(m_Distance);
			buff.Append("cm;IR=");
			buff.Append(m_IRValue);
			buff.Append("°C/10;Time=");
			buff.Append(m_TimeStamp.ToLongTimeString());
			buff.Append(";");

			return buff.ToString();
		}
		#endregion


		public SerializableTypeID TypeID
		{
			get { return SerializableTypeID.SingleIRSpot; }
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
					bw.Write(m_Distance);
					bw.Write(m_IRValue);
					bw.Write(m_SensorID);

					if (this.m_GPSPosition == null)
					{
						bw.Write((byte)0x00);
					}
					else
					{
						byte[] gpsData = this.m_GPSPosition.ToByteArray();
						bw.Write((byte)this.m_GPSPosition.TypeID);
						// Length is one byte, so a GPS payload over 255 bytes would be recorded
						// with a wrapped length.
						bw.Write((byte)gpsData.Length);
						bw.Write(gpsData, 0, gpsData.Length);
					}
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
					m_Distance = br.ReadInt32();
					m_IRValue = br.ReadInt16();
					m_SensorID = br.ReadByte();

					// Data ending after the sensor ID carries no GPS block; in that case the
					// position is cleared.
					if (ms.Position < ms.Length)
					{
						byte gpsPositionType = br.ReadByte();
						if (gpsPositionType > 0x00)
						{
							byte bufferLength = br.ReadByte();
							byte[] buffer = new byte[bufferLength];
							br.Read(buffer, 0, buffer.Length);

							// The type byte picks the GPS class; any other non-zero value falls
							// back to the base GPSPosition.
							if (gpsPositionType == (byte)SerializableTypeID.GPSPositionPrecise)
								this.m_GPSPosition = new GPSPositionPrecise();
							else if (gpsPositionType == (byte)SerializableTypeID.GPSPositionWithQuality)
								this.m_GPSPosition = new GPSPositionWithQuality();
							else this.m_GPSPosition = new GPSPosition();

							this.m_GPSPosition.FromByteArray(buffer);
						} // if not zero indicating we expect a GPS position

					}
					else this.m_GPSPosition = null;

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

		/// <summary>
		/// Provides a copy without the GPS position.
		/// </summary>
		public object Clone()
		{
			SingleIRSpot clone = new SingleIRSpot();
			clone.Distance = m_Distance;
			clone.m_TimeStamp = m_TimeStamp;
			clone.m_IRValue = m_IRValue;
			clone.m_SensorID = m_SensorID;

			return clone;
		}

		public SingleIRSpot()
		{
		}

	}
}
