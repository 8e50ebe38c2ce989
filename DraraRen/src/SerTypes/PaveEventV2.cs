using System;
using System.IO;
using DraraRen.SDK;

namespace SerTypes
{
	/// <summary>
	/// Pave event.
	/// </summary>
	public class PaveEventV2 : IByteArrayConvertible, IHasTimeStamp
	{
		/// <summary>
		/// Default constructor.
		/// </summary>
		public PaveEventV2()
		{
			// New events are stamped with the current UTC time; reading overwrites it.
			m_TimeStamp = DateTime.UtcNow;
		}

		/// <summary>
		/// Simple constructor.
		/// </summary>
		/// <param name="eventNr">Event number.</param>
		public PaveEventV2(PaveEvents eventNr)
			: this()
		{
			this.EventNr = eventNr;
		}

		/// <summary>
		/// Simple constructor.
		/// </summary>
		/// <param name="eventNr">Event number.</param>
		/// <param name="text">Event text.</param>
		public PaveEventV2(PaveEvents eventNr, string text)
			: this(eventNr)
		{
			this.Text = text;
		}

		/// <summary>
		/// Simple constructor.
		/// </summary>
		/// <param name="eventNr">Event number.</param>
		/// <param name="text">Event text.</param>
		/// <param name="gps">GPS position.</param>
		public PaveEventV2(PaveEvents eventNr, string text, GPSPosition gps)
			: this(eventNr, text)
		{
			m_GPSPos = gps;
		}

		/// <summary>
		/// Text of Pave event. Optional..
		/// </summary>
		private string m_Text = String.Empty;
		/// <summary>
		/// Text of Pave event. Optional..
		/// </summary>
		public string Text
		{
			get { return m_Text; }
			set
			{
				// Text is kept non-null because ToByteArray cannot write a null string.
				if (value == null)
				{
					throw new ArgumentNullException("Text must be not null.");
				}
				m_Text = value;
			}
		}

		/// <summary>
		/// Event number.
		/// </summary>
		private PaveEvents m_EventNr;
		/// <summary>
		/// Event number.
		/// </summary>
		public PaveEvents EventNr
		{
			get { return m_EventNr; }
			set { m_EventNr = value; }
		}

		/// <summary>
		/// GPS Position.
		/// </summary>
		private GPSPosition m_GPSPos;
		/// <summary>
		/// GPS Position.
		/// </summary>
		public GPSPosition GPSPos
		{
			get { return m_GPSPos; }
			set { m_GPSPos = value; }
		}

		/// <summary>
		/// Timestamp.
		/// </summary>
		private DateTime m_TimeStamp;
		/// <summary>
		/// Timestamp.
		/// </summary>
		public DateTime TimeStamp
		{
			get { return m_TimeStamp; }
			set { m_TimeStamp = value; }
		}

		#region IByteArrayConvertible implementation

		/// <summary>
		/// Type ID.
		/// </summary>
		public SerializableTypeID TypeID
		{
			get { return SerializableTypeID.PaveEventV2; }
		}

		/// <summary>
		/// Convert to byte array.
		/// </summary>
		/// <returns></returns>
		public byte[] ToByteArray()
		{
			using (MemoryStream ms = new MemoryStream())
			{
				using (BinaryWriter bw = new BinaryWriter(ms))
				{
					// The first two fields match the PaveEvent layout; the timestamp and position
					// follow.
					bw.Write((Int32)m_EventNr);
					bw.Write(m_Text);
					bw.Write(m_TimeStamp.Ticks);
					if (m_GPSPos == null)
						bw.Write((byte)0);
					else
					{
						byte[] gpsData = m_GPSPos.ToByteArray();
						// The position is prefixed with its byte length, where 0 means none.
						bw.Write((byte)gpsData.Length);
						bw.Write(gpsData, 0, gpsData.Length);
					}
				}
				return ms.ToArray();
			}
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
					m_EventNr = (PaveEvents)br.ReadInt32();
					// Text read from the data is assigned to the field directly, bypassing the
					// null check in the setter.
					m_Text = br.ReadString();
					m_TimeStamp = new DateTime(br.ReadInt64(), DateTimeKind.Utc);
					byte gpsLength = br.ReadByte();
					if (gpsLength > 0)
					{
						byte[] gpsData = new byte[gpsLength];
						br.Read(gpsData, 0, gpsData.Length);
						// An unrecognized position length leaves the position null.
						m_GPSPos = GPSPosition.CreateFromByteArray(gpsData);
					}
				}
			}
		}
		#endregion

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
