using System;
using System.IO;
using DraraRen.SDK;

namespace SerTypes
{
	/// <summary>
	/// Pave event.
	/// </summary>
	public class PaveEvent : IByteArrayConvertible
	{
		/// <summary>
		/// Default constructor.
		/// </summary>
		public PaveEvent()
		{
		}

		/// <summary>
		/// Simple constructor.
		/// </summary>
		/// <param name="eventNr">Event number.</param>
		public PaveEvent(PaveEvents eventNr)
		{
			m_EventNr = eventNr;
		}

		/// <summary>
		/// Simple constructor.
		/// </summary>
		/// <param name="eventNr">Event number.</param>
		/// <param name="text">Event text.</param>
		public PaveEvent(PaveEvents eventNr, string text)
			: this(eventNr)
		{
			m_Text = text;
		}

		/// <summary>
		/// Text of Pave event. Optional..
		/// </summary>
		private string m_Text;
		/// <summary>
		/// Text of Pave event. Optional..
		/// </summary>
		public string Text
		{
			get { return m_Text; }
			set { m_Text = value; }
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


		#region IByteArrayConvertible implementation

		/// <summary>
		/// Type ID.
		/// </summary>
		public virtual SerializableTypeID TypeID
		{
			get { return SerializableTypeID.PaveEvent; }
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
					// The enum is written as a 32-bit integer, so its numeric values must stay
					// stable.
					bw.Write((Int32)m_EventNr);
					// The constructors without text leave it null, which is written as an empty
					// string.
					bw.Write(m_Text ?? string.Empty);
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
					// Any integer is cast without checking that it is a defined event.
					m_EventNr = (PaveEvents)br.ReadInt32();
					m_Text = br.ReadString();
				}
			}
		}
		#endregion
	}
}
