/*
 * Names the built-in analysis modules.
 */
namespace TELVORIX.PaveIR.PPM.SDK.Modules
{
	public enum DefaultModules
	{
		ScreedWidth,
		SingleTemperature,
		Speed,
		Thickness,
		TemperatureClasses,
		ThermalHomogeneity,
		Weather,
		Time
	}
}
