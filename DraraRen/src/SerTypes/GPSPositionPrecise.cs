using System;
using System.Text;
using System.IO;

namespace SerTypes
{
	/// <summary>
	/// GPS Position.
	/// </summary>
	public class GPSPositionPrecise : GPSPositionWithQuality
	{
		/// <summary>
		/// Lenght of array in bytes.
		/// </summary>
		public new const int c_ByteArrayLength = 22;

		/// <summary>
		/// Default constructor.
		/// </summary>
		public GPSPositionPrecise()
			: base()
		{
		}

		/// <summary>
		/// Simple constructor.
		/// </summary>
		/// <param name="latitude">Latitude.</param>
		/// <param name="longitude">Longitude.</param>
		public GPSPositionPrecise(int latitude, int longitude)
			: base(latitude, longitude)
		{
			m_GPSLatitudePrecise = latitude / 100000.0;
			m_GPSLongitudePrecise = longitude / 100000.0;
		}

		/// <summary>
		/// Simple constructor.
		/// </summary>
		/// <param name="latitude">Latitude.</param>
		/// <param name="longitude">Longitude.</param>
		/// <param name="altitude">Altitude.</param>
		public GPSPositionPrecise(int latitude, int longitude, int altitude)
			: base(latitude, longitude, altitude)
		{
			m_GPSLatitudePrecise = latitude / 100000.0;
			m_GPSLongitudePrecise = longitude / 100000.0;
		}

		/// <summary>
		/// Precise latitude.
		/// </summary>
		private double m_GPSLatitudePrecise;
		/// <summary>
		/// Precise latitude.
		/// </summary>
		public double GPSLatitudePrecise
		{
			get { return m_GPSLatitudePrecise; }
			set { m_GPSLatitudePrecise = value; }
		}

		/// <summary>
		/// Precise longitude.
		/// </summary>
		private double m_GPSLongitudePrecise;
		/// <summary>
		/// Precise longitude.
		/// </summary>
		public double GPSLongitudePrecise
		{
			get { return m_GPSLongitudePrecise; }
			set { m_GPSLongitudePrecise = value; }
		}


		/// <summary>
		/// To string.
		/// </summary>
		/// <returns></returns>
		public override string ToString()
		{
			StringBuilder sb = new StringBuilder();
			sb.Append("SerTypes.GPSPosition:Alt=");
			sb.Append(GPSAltitude + "m");
			sb.Append(";Lat=");
			// Printed with the current culture and full double precision.
			sb.Append(GPSLatitudePrecise);
			sb.Append(";Lon=");
			sb.Append(GPSLongitudePrecise);
			sb.Append(";Sat=");
			sb.Append(SatelliteCount);
			sb.Append(";Qty=");
			sb.Append(SignalQuality);
			return sb.ToString();
		}

		/// <summary>
		/// To position string.
		/// Standard conversion to string.
		/// </summary>
		/// <returns>Position in string.</returns>
		public new string ToPositionString()
		{
			double lat = GPSLatitudePrecise;
			double lon = GPSLongitudePrecise;
			string latitude = ((lat < 0) ? (lat * (-1)) : lat).ToString("0.00000", System.Globalization.CultureInfo.InvariantCulture) + "°" + ((lat < 0) ? "S" : "N");
			string longitude = ((lon < 0) ? (lon * (-1)) : lon).ToString("0.00000", System.Globalization.CultureInfo.InvariantCulture) + "°" + ((lon < 0) ? "W" : "E");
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
		public override SerializableTypeID TypeID
		{
			get { return SerializableTypeID.GPSPositionPrecise; }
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
					// The integer latitude and longitude are not written; the doubles are stored
					// in their place.
					bw.Write(GPSLatitudePrecise);
					bw.Write(GPSLongitudePrecise);
					bw.Write(GPSAltitude);
					bw.Write(SatelliteCount);
					bw.Write(SignalQuality);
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
					GPSLatitudePrecise = br.ReadDouble();
					GPSLongitudePrecise = br.ReadDouble();
					GPSAltitude = br.ReadInt32();
					SatelliteCount = br.ReadByte();
					SignalQuality = br.ReadByte();
					// The integer fields are rebuilt by truncation toward zero, e.g. 48.123456
					// gives 4812345.
					GPSLatitude = (int)(GPSLatitudePrecise * 100000);
					GPSLongitude = (int)(GPSLongitudePrecise * 100000);
				}
			}
		}

		#endregion
	}
}
