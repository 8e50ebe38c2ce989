namespace Norrilia.Common
{
	/// <summary>
	/// Unique identifiers for the spot test statuses.
	/// </summary>
	public static class SpotTestStatusKey
	{
		/// <summary>
		/// An empty key is the no-status value; real statuses use fixed 32-character hex
		/// identifiers.
		/// </summary>
		public const string None = "";
		public const string Pass = "31B5E3E6DF9B46FB9C4656E962574A70";
		public const string Fail = "6AC618376D8B4CFAA4268F1376769F88";
	}
}
