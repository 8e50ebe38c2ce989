/*
 * Holds one asphalt delivery bill record and converts it to and from a flat byte layout written
 * with BinaryWriter. ToByteArray and FromByteArray must keep the same field order: ticks, air
 * temperature, description, distance, a length-prefixed GPS block, a count-prefixed temperature
 * array, netto and number. A zero length or count byte stands for a null position or temperature
 * array, and FromByteArray then leaves that field as it was. CreationDateTime returns the same
 * timestamp as TimeStamp.
 */
using System;
using DraraRen.SDK;
using System.IO;

namespace SerTypes
{
	/// <summary>
	/// Asphalt delivery bill.
	/// </summary>
	public class AsphaltDeliveryBill : IByteArrayConvertible, IHasTimeStamp
	{
		/// <summary>
		/// GPS Position.
		/// </summary>
		private GPSPosition m_GPSPosition;
		public GPSPosition GPSPosition
		{
			get { return m_GPSPosition; }
			set { m_GPSPosition = value; }
		}

		/// <summary>
		/// Time Stamp
		/// </summary>
		private DateTime m_TimeStamp;
		public DateTime TimeStamp
		{
			get { return m_TimeStamp; }
			set { m_TimeStamp = value; }
		}

		/// <summary>
		/// Distance.
		/// </summary>
		private int m_Distance;
		public int Distance
		{
			get { return m_Distance; }
			set { m_Distance = value; }
		}

		/// <summary>
		/// Delivery bill number.
		/// </summary>
		private int m_Nr;
		public int Nr
		{
			get { return m_Nr; }
			set { m_Nr = value; }
		}

		/// <summary>
		/// Air temperature.
		/// </summary>
		private Int16 m_AirTemperature;
		public Int16 AirTemperature
		{
			get { return m_AirTemperature; }
			set { m_AirTemperature = value; }
		}

		/// <summary>
		/// Material temperature.
		/// </summary>
		private Int16[] m_MaterialTemperature;
		public Int16[] MaterialTemperature
		{
			get { return m_MaterialTemperature; }
			set { m_MaterialTemperature = value; }
		}

		/// <summary>
		/// Delivery bill description.
		/// </summary>
		private string m_Description;
		public string Description
		{
			get { return m_Description; }
			set { m_Description = value; }
		}

		/// <summary>
		/// Netto.
		/// </summary>
		private int m_Netto;
		public int Netto
		{
			get { return m_Netto; }
			set { m_Netto = value; }
		}

		/// <summary>
		/// Type ID.
		/// </summary>
		public SerializableTypeID TypeID
		{
			get { return SerializableTypeID.AsphaltDeliveryBill; }
		}

		/// <summary>
		/// Convert to byte array.
		/// </summary>
		/// <returns></returns>
		public byte[] ToByteArray()
		{
			byte[] buff;
			using (MemoryStream ms = new MemoryStream())
			{
				using (BinaryWriter bw = new BinaryWriter(ms))
				{
					bw.Write(m_TimeStamp.Ticks);
					bw.Write(m_AirTemperature);
					// Description must be set before conversion, since BinaryWriter rejects a null
					// string; it is stored with a length prefix that ReadString uses.
					bw.Write(m_Description);
					bw.Write(m_Distance);
					if (m_GPSPosition == null)
						bw.Write((byte)0);
					else
					{
						byte[] gpsData = m_GPSPosition.ToByteArray();
						// The GPS length fits in one byte: the shown layouts are 12, 14 or 22
						// bytes, and the reader uses this length to pick the GPS subclass.
						bw.Write((byte)gpsData.Length);
						bw.Write(gpsData, 0, gpsData.Length);
					}
					if (m_MaterialTemperature == null)
						bw.Write((byte)0);
					else
					{
						// The count is stored in one byte, so the array round-trips only for 1 to
						// 255 entries; an empty array reads back as null.
						bw.Write((byte)m_MaterialTemperature.Length);
						foreach (Int16 value in m_MaterialTemperature)
						{
							bw.Write(value);
						}
					}
					bw.Write(m_Netto);
					bw.Write(m_Nr);
				}
				buff = ms.ToArray();
			}
			return buff;
		}

		/// <summary>
		/// Convert from byte array.
		/// </summary>
		/// <param name="raw"></param>
		public void FromByteArray(byte[] raw)
		{
			using (MemoryStream ms = new MemoryStream(raw))
			{
				using (BinaryReader br = new BinaryReader(ms))
				{
					// Ticks come back as UTC whatever kind the timestamp had when it was written.
					m_TimeStamp = new DateTime(br.ReadInt64(), DateTimeKind.Utc);
					m_AirTemperature = br.ReadInt16();
					m_Description = br.ReadString();
					m_Distance = br.ReadInt32();
					byte gpsLength = br.ReadByte();
					if (gpsLength > 0)
					{
						byte[] gpsData = new byte[gpsLength];
						br.Read(gpsData, 0, gpsData.Length);
						// An unmatched length makes CreateFromByteArray return null, so the
						// position is null even though the bytes were consumed.
						m_GPSPosition = GPSPosition.CreateFromByteArray(gpsData);
					}
					byte temperatureCount = br.ReadByte();
					if (temperatureCount > 0)
					{
						m_MaterialTemperature = new Int16[temperatureCount];
						for (int i = 0; i < m_MaterialTemperature.Length; i++)
						{
							m_MaterialTemperature[i] = br.ReadInt16();
						}
					}
					m_Netto = br.ReadInt32();
					m_Nr = br.ReadInt32();
				}
			}
		}

		#region IHasTimeStamp Members

		/// <summary>
		/// Creation date time.
		/// </summary>
		public DateTime CreationDateTime
		{
			get { return m_TimeStamp; }
		}

		#endregion
	}
}
