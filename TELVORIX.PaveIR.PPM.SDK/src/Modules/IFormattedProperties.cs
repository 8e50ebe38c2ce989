using System;

namespace TELVORIX.PaveIR.PPM.SDK.Modules
{
    /// <summary>
    /// This interface provides methods for getting casted or formatted data being shared in analysis results. Its purpose is to share a common way
    /// for displaying result data in one single go.
    /// </summary>
    public interface IFormattedProperties
    {
        /// <summary>
        /// The culture argument controls number and date formatting, so the same value can format
        /// differently per culture.
        /// </summary>
        String GetFormattedProperty(String propertyName, Object value, System.Globalization.CultureInfo culture);

        Object GetCastedValue(String propertyName, Object value, System.Globalization.CultureInfo culture);
    }
}
