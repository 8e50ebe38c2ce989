/*
 * Holds one recorded event: a timestamp, an event number of type DraraRen.SDK.PaveEvents, and a
 * text. The Text setter turns null into an empty string, so Text never returns null.
 */
using System;
namespace TELVORIX.PaveIR.PPM.SDK
{
	/// <summary>
	/// Zusammenfassung für PaveEvent.
	/// </summary>
	public class PaveEvent
	{
		private DateTime m_TimeStamp;
		private DraraRen.SDK.PaveEvents m_EventNr;
		private string m_Text = String.Empty;	

		public PaveEvent()
		{
		}

		public string Text
		{
			get
			{
				return m_Text;
			}
			set
			{
				if (value == null) m_Text = String.Empty;
				else m_Text = value;
			}
		}

		public DraraRen.SDK.PaveEvents EventNr
		{
			get
			{
				return m_EventNr;
			}
			set
			{
				m_EventNr = value;
			}
		}

		public DateTime TimeStamp
		{
			get
			{
				return m_TimeStamp;
			}
			set
			{
				m_TimeStamp = value;
			}
		}
	}
}
