/*
 * Sets the profile's start location to a fixed value and discards whatever value it held before.
 */
using System.Diagnostics;
using TELVORIX.PaveIR.PPM.SDK;

namespace TELVORIX.PaveIR.PPM.SDK.Profile.ProfileActions
{
    [DebuggerDisplay("Location = {_profileStartLocation}")]
    public class ProfileSetScroll : ProfileAction
    {
        #region Member variables
        private double _ProfileStartLocation;

        #endregion

        public ProfileSetScroll(double profileStartLocation)
        {
            _ProfileStartLocation = profileStartLocation;
        }

        protected override void Perform(ref ProfileInfo profileInfo)
        {
            ProfileManager.Logger.Trace(" ProfileSetScroll (Start location = {0}).", _ProfileStartLocation);
            // This assigns rather than adds, so any scroll performed earlier in the chain has no
            // effect on the start location once this action runs.
            profileInfo.StartLocation = _ProfileStartLocation;
        }
    }
}
