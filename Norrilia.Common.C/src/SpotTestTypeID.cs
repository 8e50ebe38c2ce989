/*
 * Fixed keys for the built-in spot test types. CreateDefaultSpotTestTypes gives each type its key
 * from here, so a type has the same key in the SI and USCS default sets and in their copies. This
 * lets lookups and SyncFrom match types across sets by key.
 */
namespace Norrilia.Common
{
	/// <summary>
	/// Unique identifiers for some common spot test types.
	/// </summary>
	public static class SpotTestTypeID
	{
		/// <summary>
		/// SpotTestTypeCollection.FindName falls back to the item with this key when no name
		/// matches.
		/// </summary>
		public const string Other = "";
		public const string Deflection = "28A867592834429E9B0B058FBDECE8A6";
		public const string LayerModuli = "A13A2D74AA2D48B288E106FED020B4A2";
		public const string DynamicConePenetrationIndex = "9BD85DBCE0294905AB70CC728C998D4C";
		public const string CaliforniaBearingRatio = "FA2278C5111342D58C81D5D7EA4DA803";
		public const string Density = "1A2BD2421FA644FEA5A67F20E97BCB60";
		public const string MoistureContent = "66FFAC43B64D4A2EB6455294A4FF0AE8";
		public const string RelativeMoistureContent = "EAAFB4AE65294ED0A8A48B85F7C0DAF6";
		public const string DensityNuclearGauge = "A6BFF76FCD1842FEAE9D961ED86153E1";
		public const string DensityCores = "F3C310A37C134F21B08EF0858946B6B1";
		public const string DensitySandCone = "B249BFBC7DB1421FB13C014B2162ADC1";
		public const string MoistureContentOvenDry = "8B2443FDC8724F529606B679D0794E19";
		public const string MoistureContentNuclearGauge = "43F215CB783C4C7AAF47A508D8F667A7";
		public const string MoistureContentSpeedy = "246B36267D564279BFF48544C944C50F";
		public const string TemperatureSurface = "DF9EA697DCB4475A8B8FAA8D96759542";
	}
}
