using System.Linq;

namespace TELVORIX.PaveIR.PPM.SDK
{
	/// <summary>
	/// Unit labels plus conversions between metric values and the current unit system.
	/// </summary>
	public interface IUnits
	{
		string LowSpeed
		{
			get;
		}

		string HighSpeed
		{
			get;
		}

		string HighDistance
		{
			get;
		}

		string LowDistance
		{
			get;
		}

		string Degree
		{
			get;
		}

		bool IsMetric
		{
			get;
		}

		string SpecialSpeed
		{
			get;
		}

		double ConvertRelativeDegreesToCurrent(double metricDegrees);

		/// <summary>
		/// Three overloads take double, short and float. The short overload returns a short, so any
		/// fractional part is lost.
		/// </summary>
		double ConvertDegreesToCurrent(double metricDegrees);

		/// <summary>
		/// converts metric degrees to current range
		/// </summary>
		/// <param name="metricDegrees">range -180.0° to 180°</param>
		/// <returns>degrees converted from metric range to current range</returns>
		short ConvertDegreesToCurrent(short metricDegrees);

		/// <summary>
		/// converts metric degrees to current range
		/// </summary>
		float ConvertDegreesToCurrent(float metricDegrees);

		double ConvertHighDistanceToCurrent(double metricHighDistance);

		double ConvertLowDistanceToCurrent(double metricLowDistance);

		/// <summary>
		/// The "From" methods take values in current units, as the parameter names without a metric
		/// prefix show.
		/// </summary>
		double ConvertRelativeDegreesFromCurrent(double degrees);

		double ConvertDegreesFromCurrent(double degrees);


		double ConvertHighDistanceFromCurrent(double highDistance);

		double ConvertLowDistanceFromCurrent(double lowDistance);
	}
}
