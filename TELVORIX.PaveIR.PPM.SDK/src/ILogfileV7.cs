/*
 * Version 7 adds GPS antenna offsets measured from the outer left sensor, per-sensor info, report,
 * crew and job fields, quality levels and time-zone data. The two GetLocalTime overloads take a
 * UTC value as either DateTime or TimeSpan.
 */
using System;

namespace TELVORIX.PaveIR.PPM.SDK
{
	public interface ILogfileV7
	{
		double GPSAntennaOffsetFromOuterLeftSensorY
		{
			get;
			set;
		}

		double GPSAntennaOffsetFromOuterLeftSensorX
		{
			get;
			set;
		}

		ThermalSensorInfo[] SensorInfos
		{
			get;
		}

		string GeneratedBy
		{
			get;
		}



		string ReportName
		{
			get;
		}

		short QualityModerate
		{
			get;
		}

		short QualityNoSegregation
		{
			get;
		}

		string TimeZoneID
		{
			get;
		}

		string CrewID
		{
			get;
		}

		string JobID
		{
			get;
		}

		double LayerThickness2
		{
			get;
		}

		int TimeZoneBias
		{
			get;
		}

		DateTime GetLocalTime(DateTime utc);

		TimeSpan GetLocalTime(TimeSpan utc);
	}
}
