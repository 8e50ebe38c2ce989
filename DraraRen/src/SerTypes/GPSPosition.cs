using System;
using System.Text;
using DraraRen.SDK;
using System.IO;
using System.Globalization;

namespace SerTypes
{
	/// <summary>
	/// GPS Position.
	/// </summary>
	public class GPSPosition : IByteArrayConvertible
	{
		/// <summary>
		/// Lenght of array in bytes.
		/// </summary>
		public const int c_ByteArrayLength = 12;

		/// <summary>
		/// Default constructor.
		/// </summary>
		public GPSPosition()
		{
		}

		/// <summary>
		/// Simple constructor.
		/// </summary>
		/// <param name="latitude">Latitude.</param>
		/// <param name="longitude">Longitude.</param>
		public GPSPosition(int latitude, int longitude)
			: this(latitude, longitude, 0)
		{
		}

		/// <summary>
		/// Simple constructor.
		/// </summary>
		/// <param name="latitude">Latitude.</param>
		/// <param name="longitude">Longitude.</param>
		/// <param name="altitude">Altitude.</param>
		public GPSPosition(int latitude, int longitude, int altitude)
		{
			// Coordinates are stored as integers in 1e-5 degree units, e.g. 4812345 means
			// 48.12345°.
			m_GPSAltitude = altitude;
			m_GPSLatitude = latitude;
			m_GPSLongitude = longitude;
		}

		/// <summary>
		/// Latitude.
		/// </summary>
		private int m_GPSLatitude;
		/// <summary>
		/// Latitude.
		/// </summary>
		public int GPSLatitude
		{
			get { return m_GPSLatitude; }
			set { m_GPSLatitude = value; }
		}

		/// <summary>
		/// Lognitude.
		/// </summary>
		private int m_GPSLongitude;
		/// <summary>
		/// Longintude.
		/// </summary>
		public int GPSLongitude
		{
			get { return m_GPSLongitude; }
			set { m_GPSLongitude = value; }
		}

		/// <summary>
		/// Altitude.
		/// </summary>
		private int m_GPSAltitude;
		/// <summary>
		/// Altitude.
		/// </summary>
		public int GPSAltitude
		{
			get { return m_GPSAltitude; }
			set { m_GPSAltitude = value; }
		}


		/// <summary>
		/// To string.
		/// </summary>
		/// <returns></returns>
		public override string ToString()
		{
			StringBuilder sb = new StringBuilder();
			sb.Append("SerTypes.GPSPosition:Alt=");
			sb.Append(m_GPSAltitude);
			sb.Append(";Lat=");
			// Formatted with the current culture, so the decimal separator can vary.
			sb.Append((0.00001 * m_GPSLatitude).ToString("0.00000"));
			sb.Append(";Lon=");
			sb.Append((0.00001 * m_GPSLongitude).ToString("0.00000"));
			return sb.ToString();
		}

		/// <summary>
		/// To position string.
		/// Standard conversion to string.
		/// </summary>
		/// <returns>Position in string.</returns>
		public string ToPositionString()
		{
			double lat = 0.00001 * m_GPSLatitude;
			double lon = 0.00001 * m_GPSLongitude;
			// The hemisphere letter replaces the sign, e.g. -1234567 gives "12.34567°S"; invariant
			// culture keeps a dot separator.
			string latitude = ((lat < 0) ? (lat * (-1)) : lat).ToString("0.00000", CultureInfo.InvariantCulture) + "°" + ((lat < 0) ? "S" : "N");
			string longitude = ((lon < 0) ? (lon * (-1)) : lon).ToString("0.00000", CultureInfo.InvariantCulture) + "°" + ((lon < 0) ? "W" : "E");
			StringBuilder sb = new StringBuilder();
			sb.Append(latitude);
			sb.Append(", ");
			sb.Append(longitude);
			return sb.ToString();
		}

		#region IByteArrayConvertible implementation

		/// <summary>
		/// Type ID.
		/// </summary>
		public virtual SerializableTypeID TypeID
		{
			get { return SerializableTypeID.GPSPosition; }
		}

		/// <summary>
		/// Convert to byte array.
		/// </summary>
		/// <returns></returns>
		public virtual byte[] ToByteArray()
		{
			using (MemoryStream ms = new MemoryStream())
			{
				using (BinaryWriter bw = new BinaryWriter(ms))
				{
					bw.Write(m_GPSLatitude);
					bw.Write(m_GPSLongitude);
					bw.Write(m_GPSAltitude);
				}
				return ms.ToArray();
			}
		}


		/// <summary>
		/// Convert from byte array.
		/// </summary>
		/// <param name="raw"></param>
		public virtual void FromByteArray(byte[] raw)
		{
			using (MemoryStream ms = new MemoryStream(raw))
			{
				using (BinaryReader br = new BinaryReader(ms))
				{
					m_GPSLatitude = br.ReadInt32();
					m_GPSLongitude = br.ReadInt32();
					m_GPSAltitude = br.ReadInt32();
				}
			}
		}

		#endregion

		#region Static members


		/// <summary>
		/// Create instance of one of GPSPosition types from byte array.
		/// </summary>
		/// <param name="serializedGPSPosition">Serialized data.</param>
		/// <returns>Null if wrong length.</returns>
		public static GPSPosition CreateFromByteArray(byte[] serializedGPSPosition)
		{
			// Subtypes are told apart only by length, so each serialized form must keep a unique
			// size.
			if (serializedGPSPosition.Length == GPSPositionPrecise.c_ByteArrayLength) // 22
			{
				GPSPositionPrecise p = new GPSPositionPrecise();
				p.FromByteArray(serializedGPSPosition);
				return p;
			}
			else if (serializedGPSPosition.Length == GPSPositionWithQuality.c_ByteArrayLength) // 14
			{
				GPSPositionWithQuality q = new GPSPositionWithQuality();
				q.FromByteArray(serializedGPSPosition);
				return q;
			}
			else if (serializedGPSPosition.Length == GPSPosition.c_ByteArrayLength) // 12
			{
				GPSPosition ret = new GPSPosition();
				ret.FromByteArray(serializedGPSPosition);
				return ret;
			}
			else return null;
		}


		#endregion
	}
}
