using System;
using System.Xml.Serialization;
using System.Device.Location;
using TELVORIX.PaveIR.PPM.SDK.Data;
using TELVORIX.PaveIR.PPM.SDK.Modules;

namespace TELVORIX.PaveIR.PPM.SDK.Profile
{
    /// <summary>
    /// Ein ProfileChangedEventArgs-Objekt kann die Eigenschaften eines
    /// ProfileRenderer-Objekts abfragen.
    /// </summary>
    public class ProfileChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Stored through the interface, while the constructor requires the concrete ProfileInfo.
        /// </summary>
        private IProfileInfo _ProfileInfo;
        /// <summary>
        /// das Eigenschaften-Wrapper-Objekt
        /// </summary>
        public IProfileInfo ProfileInfo
        {
            get { return this._ProfileInfo; }
        }

        /// <summary>
        /// Konstruktor
        /// </summary>
        internal ProfileChangedEventArgs(ProfileInfo profileInfo)
        {
            this._ProfileInfo = profileInfo;
        }
    }
}
