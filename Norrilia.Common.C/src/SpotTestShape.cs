namespace Norrilia.Common
{
	/// <summary>
	/// Enumerated values used to control the shape of the spot tests that are plotted in the test location layer.
	/// </summary>
	public enum SpotTestShape
	{
		/// <summary>
		/// None means no marker shape is drawn.
		/// </summary>
		None = 0,
		Circle = 1,
		Square = 2
	}
}
