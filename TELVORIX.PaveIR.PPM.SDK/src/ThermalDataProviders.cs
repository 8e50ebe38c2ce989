/*
 * Numeric codes for where thermal data came from, with 0 meaning none.
 */
namespace TELVORIX.PaveIR.PPM.SDK
{
	public enum ThermalDataProviders
	{
		None			= 0x0000,
		Bars			= 0x0001,
		MTPS			= 0x0002,
		/// <summary>
		/// @internal
		/// </summary>
		MTPS_Dummy		= 0x0003,
		DigitalSensors  = 0x0004
	}
}
