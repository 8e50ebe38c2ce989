/*
 * Unit conversion contract: a factory builds IUnitConverter instances for distance, temperature,
 * temperature range and speed, and the distance and speed factories each take a metric and an
 * imperial unit choice.
 */
namespace TELVORIX.PaveIR.PPM.SDK.Units
{
    public enum MetricDistanceUnit
    {
        MM,
        CM,
        M,
        KM
    }

    public enum ImperialDistanceUnit
    {
        INCH,
        FOOT,
        MILES
    }

    public enum CoordinateFormat
    {
        LATITUDE,
        LONGITUDE,
        LAT_LNG
    }

    public enum MetricSpeedUnit
    {
        METER_PER_MINUTE,
        CM_PER_MINUTE,
        KMH
    }

    public enum ImperialSpeedUnit
    {
        FEET_PER_MINUTE,
        INCH_PER_MINUTE,
        MPH
    }

    /// <summary>
    /// Values pass through a base form: ToBase turns a value in the current unit back into it,
    /// ToCurrent does the reverse, and Format and Parse handle the text form.
    /// </summary>
    public interface IUnitConverter
    {
        string Unit { get; }
        string Format(double value);
        double Parse(string value);
        double ToBase(double convertedValue);
        double ToCurrent(double standardValue);
    }

    public interface IUnitConverterFactory
    {
        IUnitConverter CreateDistanceConverter(MetricDistanceUnit metricDistance, ImperialDistanceUnit imperialDistance, int precision);
        IUnitConverter CreateTemperatureConverter(int precision);
        /// <summary>
        /// This is the only factory method without a precision argument.
        /// </summary>
        IUnitConverter CreateTemperatureRangeConverter();
        IUnitConverter CreateSpeedConverter(MetricSpeedUnit metricSpeed, ImperialSpeedUnit imperialSpeed, int precision);
    }
}
