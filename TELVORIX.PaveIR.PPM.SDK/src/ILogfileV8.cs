/*
 * Version 8 adds per-sensor information for single IR sensors.
 */
namespace TELVORIX.PaveIR.PPM.SDK
{
	public interface ILogfileV8
	{
		SerTypes.SingleIRSensorInfo[] SingleIRSensorInfos
		{
			get;
		}
	}
}
