/*
 * Shifts the profile's start location by a fraction of the profile length, relative to the start
 * location's current value.
 */
using System.Diagnostics;
using TELVORIX.PaveIR.PPM.SDK;

namespace TELVORIX.PaveIR.PPM.SDK.Profile.ProfileActions
{
    [DebuggerDisplay("Offset factor = {_OffsetFactor}")]
    public class ProfileScroll : ProfileAction
    {
        #region Member variables
        private double _OffsetFactor;

        #endregion

        public ProfileScroll(double offsetFactor)
        {
            _OffsetFactor = offsetFactor;
        }


        protected override void Perform(ref ProfileInfo profileInfo)
        {
            // The offset scales with ProfileLength: a length of 200 with a factor of 0.25 moves
            // the start forward by 50, and a negative factor moves it back.
            double offsetMeters = profileInfo.ProfileLength * _OffsetFactor;

            ProfileManager.Logger.Trace(" ProfileScroll (OffsetFactor = {0}, Meter offset = {1}).", _OffsetFactor, offsetMeters);
            profileInfo.StartLocation += offsetMeters;
        }
    }
}
