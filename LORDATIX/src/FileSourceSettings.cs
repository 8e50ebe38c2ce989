/*
 * Plain settings holder for a file source. Every string property starts as an empty string rather
 * than null, and IsDirect starts false.
 */
namespace LORDATIX
{
	public class FileSourceSettings
	{
		#region Constructor

		public FileSourceSettings()
		{
		}

		#endregion

		#region Data Members

		public bool IsDirect { get; set; }

		public string FriendlyFileName { get; set; } = "";

		public string FullPath { get; set; } = "";

		public string ID { get; set; } = "";

		public string Password { get; set; } = "";
		#endregion
	}
}
