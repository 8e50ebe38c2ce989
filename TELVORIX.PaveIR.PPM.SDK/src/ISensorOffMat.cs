/*
 * Identifies by index a sensor reported as off the mat.
 */
using System;

namespace TELVORIX.PaveIR.PPM.SDK
{
	public interface ISensorOffMat
	{
		int Index
		{
			get;
		}
	}
}
