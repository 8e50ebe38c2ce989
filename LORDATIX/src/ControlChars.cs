using System;

namespace LORDATIX
{
	/// <summary>
	///     The ControlChars module provides quick access to characters that are frequently
	///     used in string-concatenation operations.  For example, instead of writing
	///     "Byte" +chr(9)+ "Word" you can write "Byte" + Tab + "Word" which is easier to
	///     write and easier to read.
	/// </summary>
	public class ControlChars
	{
		/// <summary>
		/// The private constructor prevents instances; only the constants are meant to be used.
		/// </summary>
		private ControlChars()
		{
		}

		/// <summary>
		///     Equivalent to Chr(13)
		/// </summary>
		public const char Cr = '\r';

		/// <summary>
		///     Equivalent to Chr(10)
		/// </summary>
		public const char Lf = '\n';

		/// <summary>
		///     Equivalent to Chr(9)
		/// </summary>
		public const char Tab = '\t';

		/// <summary>
		///     Equivalent to Chr(13) + Chr(10)
		/// </summary>
		public const string CrLf = "\r\n";

		/// <summary>
		///     Equivalent to Chr(10) + Chr(13)
		/// </summary>
		public const string LfCr = "\n\r";
	}
}
