using System;
using System.Text;
using System.IO;

namespace SerTypes
{
	/// <summary>
	/// GPS Position.
	/// </summary>
	public class GPSPositionWithQuality : GPSPosition
	{
		/// <summary>
		/// Lenght of array in bytes.
		/// </summary>
		public new const int c_ByteArrayLength = 14;

		/// <summary>
		/// Default constructor.
		/// </summary>
		public GPSPositionWithQuality()
			: base()
		{
		}

		/// <summary>
		/// Simple constructor.
		/// </summary>
		/// <param name="latitude">Latitude.</param>
		/// <param name="longitude">Longitude.</param>
		public GPSPositionWithQuality(int latitude, int longitude)
			: base(latitude, longitude)
		{
		}

		/// <summary>
		/// Simple constructor.
		/// </summary>
		/// <param name="latitude">Latitude.</param>
		/// <param name="longitude">Longitude.</param>
		/// <param name="altitude">Altitude.</param>
		public GPSPositionWithQuality(int latitude, int longitude, int altitude)
			: base(latitude, longitude, altitude)
		{
		}

		/// <summary>
		/// Satellite Count.
		/// </summary>
		private byte m_SatelliteCount;
		/// <summary>
		/// Satellite Count.
		/// </summary>
		public byte SatelliteCount
		{
			get { return m_SatelliteCount; }
			set { m_SatelliteCount = value; }
		}

		/// <summary>
		/// Signal Quality Indicator.
		/// </summary>
		private byte m_SignalQuality = 255;
		/// <summary>
		/// Signal Quality Indicator.
		/// </summary>
		public byte SignalQuality
		{
			get { return m_SignalQuality; }
			set { m_SignalQuality = value; }
		}


		/// <summary>
		/// To string.
		/// </summary>
		/// <returns></returns>
		public override string ToString()
		{
			StringBuilder sb = new StringBuilder();
			sb.Append("SerTypes.GPSPosition:Alt=");
			// Altitude is scaled by 1e-5 here, unlike the base class, which prints it raw.
			sb.Append((1.0 * GPSAltitude / 100000).ToString("0.00000"));
			sb.Append(";Lat=");
			sb.Append((1.0 * GPSLatitude / 100000).ToString("0.00000"));
			sb.Append(";Lon=");
			sb.Append((1.0 * GPSLongitude / 100000).ToString("0.00000"));
			sb.Append(";Sat=");
			sb.Append(m_SatelliteCount);
			sb.Append(";Qty=");
			sb.Append(m_SignalQuality);
			return sb.ToString();
		}

		#region IByteArrayConvertible implementation

		/// <summary>
		/// Type ID.
		/// </summary>
		public override SerializableTypeID TypeID
		{
			get { return SerializableTypeID.GPSPositionWithQuality; }
		}

		/// <summary>
		/// Convert to byte array.
		/// </summary>
		/// <returns></returns>
		public override byte[] ToByteArray()
		{
			using (MemoryStream ms = new MemoryStream())
			{
				using (BinaryWriter bw = new BinaryWriter(ms))
				{
					// Layout is the base 12 bytes followed by two single bytes, giving 14 bytes in
					// total.
					bw.Write(GPSLatitude);
					bw.Write(GPSLongitude);
					bw.Write(GPSAltitude);
					bw.Write(m_SatelliteCount);
					bw.Write(m_SignalQuality);
				}
				return ms.ToArray();
			}
		}


		/// <summary>
		/// Convert from byte array.
		/// </summary>
		/// <param name="raw"></param>
		public override void FromByteArray(byte[] raw)
		{
			using (MemoryStream ms = new MemoryStream(raw))
			{
				using (BinaryReader br = new BinaryReader(ms))
				{
					// The base fields are read in the base order so both forms share their first
					// 12 bytes.
					GPSLatitude = br.ReadInt32();
					GPSLongitude = br.ReadInt32();
					GPSAltitude = br.ReadInt32();
					m_SatelliteCount = br.ReadByte();
					m_SignalQuality = br.ReadByte();
				}
			}
		}

		#endregion
	}
}
