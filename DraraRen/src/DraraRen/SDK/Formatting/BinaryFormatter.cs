using System.IO;

namespace DraraRen.SDK.Formatting
{
	/// <summary>
	/// Reads and writes one framed record at a time on a stream (the project's own record
	/// framing, not System.Runtime.Serialization's formatter).
	/// </summary>
	public abstract class BinaryFormatter
	{
		/// <summary>
		/// Reads one record at the stream position; null when the stream holds no further byte.
		/// </summary>
		public abstract object Deserialize();

		/// <summary>
		/// Writes one record at the stream position.
		/// </summary>
		public abstract void Serialize(object graph);
	}
}
