/*
 * Holds one weather sample (humidity, pressure, temperature, wind speed, distance, timestamp and
 * an optional GPS position) and turns it into a flat byte record and back. ToByteArray and
 * FromByteArray must keep the same field order, because the reader relies only on position.
 * CreationDateTime exposes the same timestamp for IHasTimeStamp, and Clone gives a field-by-field
 * copy.
 */
using System;
using System.IO;

namespace SerTypes
{
  /// <summary>
  /// Weather data.
  /// </summary>
  public class WeatherData : IByteArrayConvertible , IHasTimeStamp , ICloneable
  {
    short m_AirHumidity;
    short m_AirPressure;
    short m_AirTemperature;

    int m_Distance;

    GPSPosition m_GPSPosition;
    short m_WindSpeed;

    private DateTime                m_TimeStamp;

    public short AirHumidity
    {
      get { return m_AirHumidity; }
      set { m_AirHumidity = value; }
    }

    public short AirTemperature
    {
      get { return m_AirTemperature; }
      set { m_AirTemperature = value; }
    }

    public short AirPressure
    {
      get { return m_AirPressure; }
      set { m_AirPressure = value; }
    }

    public short WindSpeed
    {
      get { return m_WindSpeed; }
      set { m_WindSpeed = value; }
    }

    public GPSPosition GPSPosition
    {
      get { return m_GPSPosition; }
      set { m_GPSPosition = value; }
    }

    public DateTime TimeStamp
    {
      get { return m_TimeStamp; }
      set { m_TimeStamp = value; }
    }

    public int Distance
    {
      get { return m_Distance; }
      set { m_Distance = value; }
    }

    public override string ToString()
    {
      // Temperature is divided by 10 and humidity by 100 for display. For example, a stored
      // temperature of 215 prints as 21.5 and a humidity of 4500 prints as 45.
      return String.Format("Weather Dst:{0}cm, {1}m/s, {2}hPa, {3}°C, {4}%",
        m_Distance, m_WindSpeed, m_AirPressure, ((double) m_AirTemperature)/10.0, ((double) m_AirHumidity)/100.0);
    }

    #region IByteArrayConvertible Members

    public SerializableTypeID TypeID
    {
      get { return SerializableTypeID.WeatherData; }
    }

    /// <summary>
    /// The layout is 8 bytes of ticks, then 2 each for humidity, pressure and temperature, 4 for
    /// distance, a 1-byte GPS length, the GPS bytes and 2 for wind speed. Without a GPS position,
    /// the record is 21 bytes.
    /// </summary>
    public byte[] ToByteArray()
    {
      using (MemoryStream ms = new MemoryStream()) {
        using (BinaryWriter w = new BinaryWriter(ms)) {
          w.Write(m_TimeStamp.Ticks);
          w.Write(m_AirHumidity);
          w.Write(m_AirPressure);
          w.Write(m_AirTemperature);
          w.Write(m_Distance);


          // A zero length byte marks an absent position, so the reader skips straight to wind
          // speed.
          if (m_GPSPosition == null) {
            w.Write((byte) 0);
          } else {
            byte[] gpsData = m_GPSPosition.ToByteArray();
            w.Write((byte) gpsData.Length);
            w.Write(gpsData, 0, gpsData.Length);
          }

          w.Write(m_WindSpeed);
        }

        return ms.ToArray();
      }
    }

    public void FromByteArray(byte[] raw)
    {
      using (MemoryStream ms = new MemoryStream(raw)) {
        using (BinaryReader r = new BinaryReader(ms)) {
          // Only ticks are stored, so the original DateTimeKind is lost and every read timestamp
          // is marked UTC.
          m_TimeStamp = new DateTime(r.ReadInt64(), DateTimeKind.Utc);

          m_AirHumidity = r.ReadInt16();
          m_AirPressure = r.ReadInt16();
          m_AirTemperature = r.ReadInt16();
          m_Distance = r.ReadInt32();

          byte gpsFlag = r.ReadByte();

          // With a zero flag, m_GPSPosition keeps whatever value it already held.
          if (gpsFlag > 0) {
            byte[] gpsPosRaw = new byte[gpsFlag];
            r.Read(gpsPosRaw, 0, gpsPosRaw.Length);
            m_GPSPosition = GPSPosition.CreateFromByteArray(gpsPosRaw);
          }

          m_WindSpeed = r.ReadInt16();
        }
      }
    }

    #endregion

    #region IHasTimeStamp Members

    public DateTime CreationDateTime
    {
      get { return m_TimeStamp; }
    }

    #endregion

    #region ICloneable Members

    public object Clone()
    {
      // The GPS position is assigned directly rather than rebuilt, so the copy shares it with this
      // record.
      WeatherData record = new WeatherData();

      record.m_AirHumidity = m_AirHumidity;
      record.m_AirPressure = m_AirPressure;
      record.m_AirTemperature = m_AirTemperature;
      record.Distance = m_Distance;
      record.m_GPSPosition = m_GPSPosition;
      record.m_TimeStamp = m_TimeStamp;
      record.m_WindSpeed = m_WindSpeed;

      return record;
    }

    #endregion
  }
}
