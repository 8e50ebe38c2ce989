using System;
using System.Collections.Generic;
using System.Linq;
using SerTypes;

namespace TELVORIX.PaveIR.PPM.SDK
{
	/// <summary>
	/// Read-only: every member is a getter or a query, so nothing here changes the profile.
	/// </summary>
	public interface IProfileInfo
	{
		double ZoomFactor
		{
			get;
		}

		double StartLocation
		{
			get;
		}

		double ProfileLength
		{
			get;
		}

		int DataIndexStart
		{
			get;
		}

		int DataIndexCount
		{
			get;
		}

		double LogfileMeasuringDistance
		{
			get;
		}

		ILogfile Logfile
		{
			get;
		}

        /// <summary>
        /// Determines the <see cref="ISampleRow"/> and <see cref="ISampleSpot"/> from a given relative position.
        /// </summary>
        /// <param name="locationFactorX">X position within the range 0..1.</param>
        /// <param name="locationFactorY">Y position within the range 0..1.</param>
        /// <returns>The <see cref="ISampleSpot"/>.</returns>
        ISampleSpot GetSampleSpot(double locationFactorX, double locationFactorY);

        /// <summary>
        /// Determines the <see cref="ISampleRow"/> from a given relative position.
        /// </summary>
        /// <param name="locationFactor">X position within the range 0..1.</param>
        /// <returns>The <see cref="ISampleRow"/>.</returns>
        ISampleRow GetSampleRow(double locationFactor);

		ISampleRow[] GetProfileSampleRows();

        /// <summary>
        /// retrieves the weather data collection from the profile data segment object.
        /// </summary>
		WeatherData[] GetProfileWeatherData();

		/// <summary>
		/// Keyed by byte, so there can be at most 256 distinct keys.
		/// </summary>
		Dictionary<Byte, List<SingleIRSpot>> GetProfileSingleIRSpots();

		List<Tuple<double, double>> GetSPoIsGPSProfiledAndVisible();
	}
}
