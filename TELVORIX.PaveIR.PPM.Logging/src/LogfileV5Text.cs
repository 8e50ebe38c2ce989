using System;
using System.Collections.Generic;
using TELVORIX.PaveIR.PPM.SDK;

namespace TELVORIX.PaveIR.PPM.Logging
{
    /// <summary>
    /// A version 5 log converted to text: the V4 text layout plus the header line
    /// "IgnoredSensors;1, 4" with the one-based numbers of the sensors switched off in the TIS,
    /// listed as the V5 header export lists them.
    /// </summary>
    [System.Diagnostics.DebuggerDisplay("LogfileV5Text (file version = {Version})")]
    public class LogfileV5Text : LogfileV4Text, ILogfileV5
    {
        private List<ISensorOffMat> _SensorsOffMat = new List<ISensorOffMat>();

        public LogfileV5Text()
        {
            Version = new Version(5, 0);
        }

        public List<ISensorOffMat> SensorsOffMat { get { return _SensorsOffMat; } set { _SensorsOffMat = value; } }

        protected override void ApplyHeaderValue(string key, string value)
        {
            if (key != "IgnoredSensors")
            {
                base.ApplyHeaderValue(key, value);
                return;
            }
            foreach (string number in value.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                _SensorsOffMat.Add(new SensorOffMat(int.Parse(number.Trim()) - 1));
        }
    }
}
