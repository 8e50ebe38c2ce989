/*
 * Exposes a logfile's sample rows along with its lowest and highest recorded temperatures.
 */
using System.Collections.Generic;

namespace TELVORIX.PaveIR.PPM.SDK
{
    /// <summary>
    /// Contains data.
    /// </summary>
    public interface ILogfileData
    {
        List<ISampleRow> Data
        {
            get;
        }

        float MinTemperature
        {
            get;
        }

        float MaxTemperature
        {
            get;
        }
    }
}
