namespace LORDATIX
{
	/// <summary>
	/// Empty base type returned by CreateReader; concrete readers are defined by derived managers.
	/// </summary>
	public abstract class FileSourceReader
	{
		/// <summary>
		///     Initializes a new instance of the <see cref="FileSourceReader" /> class.
		/// </summary>
		protected FileSourceReader()
		{
		}
	}
}
