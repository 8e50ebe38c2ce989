using System;
using System.Diagnostics;
using TELVORIX.PaveIR.PPM.SDK;
using TELVORIX.PaveIR.PPM.SDK.Exceptions;
using TELVORIX.PaveIR.PPM.Strings;
using SerTypes;
using NLog;

namespace TELVORIX.PaveIR.PPM.Logging
{
    /// <summary>
    /// Represents the index of the sensors which were switched off in the TIS
    /// </summary>
    [DebuggerDisplay("Index = {Index}")]
    public class SensorOffMat : ISensorOffMat
    {
        /// <summary>
        /// Zero-based sensor position taken from the sensor mask; exports show it one-based.
        /// </summary>
        private int _Index;

        public SensorOffMat(int index)
        {
            _Index = index;
        }

        #region ISensorOffMat Members

        public int Index {get{return _Index;}}

        #endregion
    }

}
