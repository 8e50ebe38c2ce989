using System;
using System.Device.Location;

namespace TELVORIX.PaveIR.PPM.SDK.Data
{
	/// <summary>
	/// Weather conditions recorded at a position of the profile.
	/// </summary>
	public class WeatherInfo
	{
		/// <summary>
		/// All fields are set only in the constructor, so an instance is immutable. Units are not
		/// fixed by this class, and the location is stored as passed, including null.
		/// </summary>
		double humidity, pressure, temperature, windSpeed, distance;
		DateTime timeStamp;
		GeoCoordinate location;

		/// <summary>
		/// The humidity.
		/// </summary>
		public double Humidity
		{
			get
			{
				return humidity;
			}
		}

		/// <summary>
		/// The air pressure.
		/// </summary>
		public double Pressure
		{
			get
			{
				return pressure;
			}
		}

		/// <summary>
		/// The air temperature.
		/// </summary>
		public double Temperature
		{
			get
			{
				return temperature;
			}
		}

		/// <summary>
		/// The wind speed.
		/// </summary>
		public double WindSpeed
		{
			get
			{
				return windSpeed;
			}
		}

		/// <summary>
		/// The distance at which the weather was recorded.
		/// </summary>
		public double Distance
		{
			get
			{
				return distance;
			}
		}

		/// <summary>
		/// The time the weather was recorded.
		/// </summary>
		public DateTime TimeStamp
		{
			get
			{
				return timeStamp;
			}
		}

		/// <summary>
		/// The location the weather was recorded.
		/// </summary>
		public GeoCoordinate Location
		{
			get
			{
				return location;
			}
		}

		/// <summary>
		/// Creates a new instance of the WeatherInfo class.
		/// </summary>
		public WeatherInfo(double hmdt, double prsr, double tmp, double wnspd, double dist, DateTime time, GeoCoordinate loc)
		{
			// The parameter order is humidity, pressure, temperature, wind speed, distance, time,
			// location; the abbreviated parameter names make a swapped call easy to miss.
			humidity = hmdt;
			pressure = prsr;
			temperature = tmp;
			windSpeed = wnspd;
			distance = dist;
			timeStamp = time;
			location = loc;
		}
	}
}
