using System;

namespace SerTypes
{
	/// <summary>
	/// Implement this interface for types that have timestamp information (for sorting and other functions)
	/// </summary>
	public interface IHasTimeStamp
	{
		/// <summary>
		/// Used to order records by when they were created.
		/// </summary>
		DateTime CreationDateTime { get; }
	}
}
