/*
 * One IR reading, with its index and a link back to its row.
 */
using System;
using System.Windows;

namespace TELVORIX.PaveIR.PPM.SDK
{
	public interface ISampleSpot
	{
		float IRValue
		{
			get;
		}

		int Index
		{
			get;
		}

		ISampleRow SampleRow
		{
			get;
		}
	}
}
