namespace Norrilia.Common;

/// <summary>
/// Holds shared zip settings.
/// </summary>
public class ZipHelpers
{
	/// <summary>
	/// Used as the default compression level.
	/// </summary>
	public const int DefaultCompressionLevel = 3;
}
