namespace SerTypes
{
	/// <summary>
	/// interface for structures that need conversion to and from a byte array 
	/// </summary>
	public interface IByteArrayConvertible
	{
		/// <summary>
		/// FromByteArray should accept what ToByteArray produced for the same TypeID.
		/// </summary>
		byte[] ToByteArray();
		void FromByteArray(byte[] rawObject);
		SerializableTypeID TypeID { get; }
	}

}
