/*
 * Groups the profile info, units and displayed sensors that analyses read.
 */
namespace TELVORIX.PaveIR.PPM.SDK
{
	public interface IDataAccess
	{
		IProfileInfo ProfileInfo
		{
			get;
		}

		IUnits Units
		{
			get;
		}

		DisplayedSensor[] DisplayedSensors
		{
			get;
		}
	}
}
