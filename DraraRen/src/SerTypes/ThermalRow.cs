using System;
using System.Text;
using System.IO;
using System.Diagnostics;
using System.Runtime.InteropServices;

namespace SerTypes
{
	/// <summary>
	/// One cross-mat row of temperatures in °C*10 at a given distance, with speed, optional GPS and
	/// vario screed widths.
	/// </summary>
	public class ThermalRow : IByteArrayConvertible, IHasTimeStamp
	{
		static public readonly short InvalidIRValue = -1000; // don't put/write InvalidIRValue into the thermal row (file)!
		private short[] m_Spots;
		private DateTime m_TimeStamp;
		private int m_Distance;
		private GPSPosition m_GPSPosition = null;
		private short m_Speed;
		private ushort m_VarioScreedWidthLeft;
		private ushort m_VarioScreedWidthRight;

		#region INTERFACE
		public GPSPosition GPSPosition
		{
			get { return m_GPSPosition; }
			set { m_GPSPosition = value; }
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

		/// <summary>
		/// Thermal values. The scaling of these spots is different. It's °C*10.
		/// InvalidIRValue indicates an invalid spot.
		/// </summary>
		public short[] Spots
		{
			get { return m_Spots; }
			set { m_Spots = value; }
		}

		/// <summary>
		/// Speed in cm/min.
		/// </summary>
		public short Speed
		{
			get { return m_Speed;}
			set { m_Speed = value; }
		}

		/// <summary>
		/// Left screed width in mm
		/// </summary>
		public ushort VarioScreedWidthLeft
		{
			get { return m_VarioScreedWidthLeft; }
			set { m_VarioScreedWidthLeft = value; }
		}

		/// <summary>
		/// Right screed width in mm
		/// </summary>
		public ushort VarioScreedWidthRight
		{
			get { return m_VarioScreedWidthRight; }
			set { m_VarioScreedWidthRight = value; }
		}

		public override string ToString()
		{
			StringBuilder buff = new StringBuilder();
			buff.Append("SerTypes.ThermalRow:Dst=");
			buff.Append(m_Distance);
			buff.Append("cm;Speed=");
			buff.Append(m_Speed);
			buff.Append("cm/min;Time=");
			buff.Append(m_TimeStamp.ToLongTimeString());
			buff.Append(";");
			if (m_GPSPosition != null)
			{
				buff.Append(m_GPSPosition.ToString());
				buff.Append(";");
			}
			buff.Append("Spots=");
			if(m_Spots != null)
			{
				for(int i = 0; i < m_Spots.Length; i++)
				{
					buff.Append(m_Spots[i]);
					buff.Append(",");
				}
			}

			return buff.ToString();
		}
		#endregion

		/// <summary>
		/// Provides the serialization identifier for this type.
		/// </summary>
		public SerializableTypeID TypeID
		{
			get { return SerializableTypeID.ThermalRow; }
		}

		/// <summary>
		/// Prepares the serialization of this object as byte[].
		/// </summary>
		/// <returns>The byte[] containing the serialized information of this object.</returns>
		public byte[] ToByteArray()
		{
			// memory stream to store data
			byte[] retVal;
			using (MemoryStream ms = new MemoryStream())
			{

				using (System.IO.BinaryWriter bw = new System.IO.BinaryWriter(ms))
				{
					// write all stuff here
					bw.Write(m_TimeStamp.Ticks);
					bw.Write(m_Distance);
					bw.Write(m_Speed);

					// A GPS type byte of 0 means no position; otherwise type, one-byte length and
					// payload follow, as in SingleIRSpot.
					if (this.m_GPSPosition == null)
					{
						bw.Write((byte)0x00);
					}
					else
					{
						byte[] gpsData = this.m_GPSPosition.ToByteArray();
						bw.Write((byte)this.m_GPSPosition.TypeID);
						bw.Write((byte)gpsData.Length);
						bw.Write(gpsData, 0, gpsData.Length);
					}

					if (m_Spots == null)
					{
						bw.Write((byte)0x00);
					}
					else
					{
						// Spot count is one byte: more than 255 spots wrap the count while all
						// spots are still written, misaligning the trailing screed widths.
						bw.Write((byte)m_Spots.Length);
						foreach (short spot in m_Spots)
						{
							bw.Write(spot);
						}
					}
					// The screed widths are written last so that readers of shorter data can treat
					// them as absent.
					bw.Write(m_VarioScreedWidthLeft);
					bw.Write(m_VarioScreedWidthRight);
				}

				retVal = ms.ToArray();
			}

			return retVal;
		}

		/// <summary>
		/// Restores the structure from a given byte[].
		/// </summary>
		/// <param name="raw">The serialized byte[]</param>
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
					m_Speed = br.ReadInt16();

					// Unlike SingleIRSpot, the GPS type byte is required here; data ending earlier
					// makes ReadByte throw.
					byte gpsPositionType = br.ReadByte();
					if(gpsPositionType > 0x00)
					{
						byte bufferLength = br.ReadByte();
						byte[] buffer = new byte[bufferLength];
						br.Read(buffer, 0, buffer.Length);

						if (gpsPositionType == (byte)SerializableTypeID.GPSPositionPrecise)
							this.m_GPSPosition = new GPSPositionPrecise();
						else if (gpsPositionType == (byte)SerializableTypeID.GPSPositionWithQuality)
							this.m_GPSPosition = new GPSPositionWithQuality();
						else this.m_GPSPosition = new GPSPosition();

						this.m_GPSPosition.FromByteArray(buffer);
					} // if not zero indicating we expect a GPS position

					// A count of zero leaves Spots as it was instead of clearing it.
					byte itemCount = br.ReadByte();
					if (itemCount > 0)
					{
						m_Spots = new short[itemCount];
						for (int i = 0; i < m_Spots.Length; i++)
							m_Spots[i] = br.ReadInt16();
					}
					// Each width is read only when 2 bytes remain; otherwise it becomes 0.
					m_VarioScreedWidthLeft = (ms.Position + Marshal.SizeOf(m_VarioScreedWidthLeft) <= ms.Length)
						? br.ReadUInt16() : (ushort)0;
					m_VarioScreedWidthRight = (ms.Position + Marshal.SizeOf(m_VarioScreedWidthRight) <= ms.Length)
						? br.ReadUInt16() : (ushort)0;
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

		public ThermalRow()
		{
		}

	}
}
