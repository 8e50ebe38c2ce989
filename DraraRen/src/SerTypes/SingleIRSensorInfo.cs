using System.IO;

namespace SerTypes
{
	/// <summary>
	/// Settings entry describing one single (non-thermal-bar) IR sensor: its id as used by
	/// SingleIRSpot.SensorID, its name and its status at the start of the run.
	/// </summary>
	public class SingleIRSensorInfo : IByteArrayConvertible
	{
		private byte m_SensorID;
		private string m_Name = string.Empty;
		private DraraRen.SDK.SensorStatus m_SensorStatus;

		public byte SensorID
		{
			get { return m_SensorID; }
			set { m_SensorID = value; }
		}

		public string Name
		{
			get { return m_Name; }
			set { m_Name = value ?? string.Empty; }
		}

		public DraraRen.SDK.SensorStatus SensorStatus
		{
			get { return m_SensorStatus; }
			set { m_SensorStatus = value; }
		}

		public byte[] ToByteArray()
		{
			using (MemoryStream ms = new MemoryStream())
			{
				using (BinaryWriter bw = new BinaryWriter(ms))
				{
					bw.Write(m_SensorID);
					bw.Write(m_Name);
					bw.Write((byte)m_SensorStatus);
				}
				return ms.ToArray();
			}
		}

		public void FromByteArray(byte[] rawObject)
		{
			using (MemoryStream ms = new MemoryStream(rawObject))
			{
				using (BinaryReader br = new BinaryReader(ms))
				{
					m_SensorID = br.ReadByte();
					m_Name = br.ReadString();
					m_SensorStatus = (DraraRen.SDK.SensorStatus)br.ReadByte();
				}
			}
		}

		public SerializableTypeID TypeID
		{
			get { return SerializableTypeID.SingleIRSensorInfo; }
		}
	}
}
