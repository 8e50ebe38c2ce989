/*
 * One sample row: distance, GPS latitude and longitude, speed, spots, time stamp, index and UTC
 * time; only Distance can be set.
 */
using System;

namespace TELVORIX.PaveIR.PPM.SDK
{
	public interface ISampleRow
	{
        double Distance {get; set;}
		double GPSLatitude
		{
			get;
		}

		double GPSLongitude
		{
			get;
		}

		double Speed
		{
			get;
		}

		ISampleSpot[] Spots
		{
			get;
		}

		TimeSpan TimeStamp
		{
			get;
		}

		int Index
		{
			get;
		}

		DateTime UtcDateTime
		{
			get;
		}
	}
}
