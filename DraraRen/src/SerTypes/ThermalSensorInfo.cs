using System.IO;

namespace SerTypes
{
	/// <summary>
	/// This class provides information which will be stored in the settings for each connected thermal sensor.
	/// </summary>
	public class ThermalSensorInfo : IByteArrayConvertible
	{
		private DraraRen.SDK.SensorStatus m_SensorStatus;
		private uint m_Address;
		private int m_IndexInThermalRow;

		/// <summary>
		/// Get/Set the index of this sensor in the thermal row data.
		/// </summary>
		public int IndexInThermalRow
		{
			get { return m_IndexInThermalRow; }
			set { m_IndexInThermalRow = value; }
		}

		/// <summary>
		/// Get/Set the address of this sensor.
		/// </summary>
		public uint Address
		{
			get { return m_Address; }
			set { m_Address = value; }
		}

		/// <summary>
		/// Get/Set the status this sensor was assigned at the start of the measuring run.
		/// </summary>
		public DraraRen.SDK.SensorStatus SensorStatus
		{
			get { return m_SensorStatus; }
			set { m_SensorStatus = value; }
		}

		public byte[] ToByteArray()
		{
			// memory stream to store data
			using (MemoryStream ms = new MemoryStream())
			{

				using (BinaryWriter bw = new System.IO.BinaryWriter(ms))
				{
					// write all stuff here
					bw.Write((byte)m_SensorStatus);
					bw.Write(m_Address);
					bw.Write(m_IndexInThermalRow);
				}

				return ms.ToArray();
			}
		}

		public void FromByteArray(byte[] rawObject)
		{
			// memory stream to store data
			using (MemoryStream ms = new MemoryStream(rawObject))
			{

				using (BinaryReader br = new System.IO.BinaryReader(ms))
				{
					// read all stuff here
					m_SensorStatus = (DraraRen.SDK.SensorStatus)br.ReadByte();
					m_Address = br.ReadUInt32();
					m_IndexInThermalRow = br.ReadInt32();
				}

			}
		}

		public SerializableTypeID TypeID
		{
			get { return SerializableTypeID.ThermalSensorInfo; }
		}
	}

}
