/*
 * Version 5 adds the list of sensors reported as off the mat.
 */
using System.Collections.Generic;

namespace TELVORIX.PaveIR.PPM.SDK
{
	public interface ILogfileV5
	{
		List<ISensorOffMat> SensorsOffMat
		{
			get;
		}
	}
}
