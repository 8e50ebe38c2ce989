/*
 * Numeric codes for where motion data came from, with 0 meaning none.
 */
namespace TELVORIX.PaveIR.PPM.SDK
{
	public enum MotionDataProviders
	{
		None			= 0x0000,
		Odo				= 0x0001,
		GPS				= 0x0002,
		/// <summary>
		/// @internal
		/// </summary>
		Odo_Dummy		= 0x0003,
		DF135			= 0x0004
	}
}
