/*
 * Each record is built whole in one buffer and handed to the stream with a single write. Reading
 * goes the other way: read the header, check the length, read the payload and checksum, verify the
 * checksum, then build the object from the type byte and fill it. The running checksum in
 * m_Checksum links the records, so a chain must read records in the order they were written and
 * start from the same seed. A record that fails any check leaves m_Checksum unchanged.
 */
using System;
using System.IO;
using SerTypes;

namespace DraraRen.SDK.Formatting
{
	/// <summary>
	/// Protocol 2 framing of SerTypes records: type id (1 byte), payload length (Int32), the
	/// payload from IByteArrayConvertible.ToByteArray, then the running CRC-32 (4 bytes) over
	/// every type, length and payload byte written so far by the chain. A chain starts at 0 or at
	/// the last four bytes of the file it continues, so the file ends with the current checksum.
	/// </summary>
	public class SerTypesSerializer : BinaryFormatter
	{
		private const int c_HeaderLength = 5;
		private static readonly uint[] s_CrcTable = CreateCrcTable();
		private readonly Stream m_Stream;
		private uint m_Checksum;

		public SerTypesSerializer(Stream stream) : this(stream, null) { }

		/// <summary>
		/// The seed is read in machine byte order, the same order used when each checksum is
		/// written, so passing a file's last four bytes resumes its chain.
		/// </summary>
		public SerTypesSerializer(Stream stream, byte[] lastChecksum)
		{
			if (stream == null)
				throw new ArgumentNullException("stream");
			m_Stream = stream;
			if (lastChecksum != null)
				m_Checksum = BitConverter.ToUInt32(lastChecksum, 0);
		}

		public override void Serialize(object graph)
		{
			IByteArrayConvertible item = graph as IByteArrayConvertible;
			if (item == null)
				throw new SerializationException("Type cannot be serialized: " + (graph == null ? "null" : graph.GetType().FullName), null);

			byte[] payload = item.ToByteArray();
			// For example, a 10-byte payload gives a 19-byte record, and the checksum covers its
			// first 15 bytes.
			byte[] record = new byte[c_HeaderLength + payload.Length + 4];
			record[0] = (byte)item.TypeID;
			Buffer.BlockCopy(BitConverter.GetBytes(payload.Length), 0, record, 1, 4);
			Buffer.BlockCopy(payload, 0, record, c_HeaderLength, payload.Length);
			// Only the type, length and payload are folded in; earlier stored checksum bytes are
			// never part of the CRC.
			m_Checksum = UpdateCrc(m_Checksum, record, c_HeaderLength + payload.Length);
			Buffer.BlockCopy(BitConverter.GetBytes(m_Checksum), 0, record, c_HeaderLength + payload.Length, 4);
			m_Stream.Write(record, 0, record.Length);
		}

		public override object Deserialize()
		{
			byte[] header = new byte[c_HeaderLength];
			int read = ReadFully(header);
			// Zero bytes at a record boundary is the normal end of data; a partial header is an
			// error.
			if (read == 0)
				return null;
			if (read < c_HeaderLength)
				throw new SerializationException("Record header is truncated.", null);

			int length = BitConverter.ToInt32(header, 1);
			// A seekable stream must have room for the payload plus four checksum bytes. On other
			// streams a short record is caught by the read below.
			if (length < 0 || (m_Stream.CanSeek && length > m_Stream.Length - m_Stream.Position - 4))
				throw new SerializationException("Record length " + length + " exceeds the data.", null);

			byte[] record = new byte[c_HeaderLength + length];
			Buffer.BlockCopy(header, 0, record, 0, c_HeaderLength);
			byte[] rest = new byte[length + 4];
			if (ReadFully(rest) < rest.Length)
				throw new SerializationException("Record is truncated.", null);
			Buffer.BlockCopy(rest, 0, record, c_HeaderLength, length);

			// The result is kept in a local, so a mismatch or a bad payload does not advance the
			// chain.
			uint checksum = UpdateCrc(m_Checksum, record, record.Length);
			if (checksum != BitConverter.ToUInt32(rest, length))
				throw new SerializationException("Record checksum mismatch.", null);

			IByteArrayConvertible obj = Create((SerializableTypeID)header[0]);
			if (obj == null)
				throw new SerializationException("Unknown record type " + header[0] + ".", null);
			byte[] payload = new byte[length];
			Buffer.BlockCopy(rest, 0, payload, 0, length);
			try
			{
				obj.FromByteArray(payload);
			}
			catch (Exception ex)
			{
				throw new SerializationException("Record of type " + obj.TypeID + " cannot be read.", ex);
			}
			// The chain advances only after the payload has been parsed successfully.
			m_Checksum = checksum;
			return obj;
		}

		private static IByteArrayConvertible Create(SerializableTypeID typeID)
		{
			switch (typeID)
			{
				case SerializableTypeID.ProjectSettings: return new ProjectSettings();
				case SerializableTypeID.ThermalRow: return new ThermalRow();
				case SerializableTypeID.GPSPosition: return new GPSPosition();
				case SerializableTypeID.PaveEvent: return new PaveEvent();
				case SerializableTypeID.PaveEventV2: return new PaveEventV2();
				case SerializableTypeID.WeatherData: return new WeatherData();
				case SerializableTypeID.AsphaltDeliveryBill: return new AsphaltDeliveryBill();
				case SerializableTypeID.ProjectSettingsV7: return new ProjectSettingsV7();
				case SerializableTypeID.GPSPositionWithQuality: return new GPSPositionWithQuality();
				case SerializableTypeID.ThermalSensorInfo: return new ThermalSensorInfo();
				case SerializableTypeID.GPSPositionPrecise: return new GPSPositionPrecise();
				case SerializableTypeID.SingleIRSpot: return new SingleIRSpot();
				case SerializableTypeID.SingleIRSensorInfo: return new SingleIRSensorInfo();
				case SerializableTypeID.ProjectSettingsV8: return new ProjectSettingsV8();
				case SerializableTypeID.Thickness: return new Thickness();
			}
			// Unknown type ids give null, and the caller reports the raw type byte.
			return null;
		}

		private int ReadFully(byte[] buffer)
		{
			int total = 0, n;
			// Read may return fewer bytes than asked, so it is repeated until the buffer is full
			// or the stream returns 0.
			while (total < buffer.Length && (n = m_Stream.Read(buffer, total, buffer.Length - total)) > 0)
				total += n;
			return total;
		}

		private static uint UpdateCrc(uint crc, byte[] data, int count)
		{
			// Reflected CRC-32 with inversion on entry and on exit. Because of this, feeding one
			// call's result into the next gives the same value as one pass over all the bytes.
			crc = ~crc;
			for (int i = 0; i < count; i++)
				crc = s_CrcTable[(crc ^ data[i]) & 0xFF] ^ (crc >> 8);
			return ~crc;
		}

		private static uint[] CreateCrcTable()
		{
			uint[] table = new uint[256];
			// Entry i is byte value i after eight shift and XOR steps with the reversed
			// polynomial.
			for (uint i = 0; i < 256; i++)
			{
				uint c = i;
				for (int k = 0; k < 8; k++)
					c = (c & 1) != 0 ? 0xEDB88320u ^ (c >> 1) : c >> 1;
				table[i] = c;
			}
			return table;
		}
	}
}
