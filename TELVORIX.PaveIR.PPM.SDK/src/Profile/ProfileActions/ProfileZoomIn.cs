/*
 * Sets ZoomFactor to 80% of the current value before ProfileSetZoom applies it, e.g. 1.0 becomes
 * 0.8 and then 0.64.
 */
using System.Device.Location;

namespace TELVORIX.PaveIR.PPM.SDK.Profile.ProfileActions
{
    public class ProfileZoomIn : ProfileSetZoom
    {
        protected sealed override void Perform (ref ProfileInfo profileInfo)
        {
            this.ZoomFactor = profileInfo.ZoomFactor * 0.8;
            base.Perform(ref profileInfo);
        }
    }
}
