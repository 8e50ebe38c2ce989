/*
 * Version 6 adds single IR spots, a GPS position, weather snapshots, pave events, device and paver
 * IDs, a unique ID and provider information. The provider properties use the DraraRen.SDK enums,
 * not the enums of the same name in this namespace.
 */
using System;
using System.Collections.Generic;
using SerTypes;

namespace TELVORIX.PaveIR.PPM.SDK
{
	public interface ILogfileV6
	{
		List<SingleIRSpot> SingleIRSpots
		{
			get;
		}

		GPSPosition GPSCoordinates
		{
			get;
		}

		List<WeatherData> WeatherSnapshots
		{
			get;
        }

		List<PaveEvent> PaveEvents
		{
			get;
		}

		string DeviceID
		{
			get;
		}

		string PaverID
		{
			get;
		}

		Guid UniqueID
		{
			get;
		}

		bool ShouldIgnoreSensors
		{
			get;
		}

		DraraRen.SDK.MotionDataProviders MotionDataProviderUsed
		{
			get;
		}

		DraraRen.SDK.ThermalDataProviders ThermalDataProviderUsed
		{
			get;
		}

		bool UseMINDSUpload
		{
			get;
		}
	}
}
