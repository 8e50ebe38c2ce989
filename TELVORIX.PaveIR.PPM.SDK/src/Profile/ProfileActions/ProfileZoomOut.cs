using TELVORIX.PaveIR.PPM.SDK.Profile;


namespace TELVORIX.PaveIR.PPM.SDK.Profile.ProfileActions
{
  /// <summary>
  /// Set zoom function of the profile view
  /// </summary>
  public class ProfileZoomOut : ProfileSetZoom
  {
    //============================================================
    // methods
    /// <summary>
    /// Perform the ProfileAction and modifies the ProfileInfo object given.
    /// </summary>
    /// <param name="profileInfo">The profile info.</param>
    /// <seealso cref="ProfileAction.Perform"/>
    protected sealed override void Perform(ref ProfileInfo profileInfo)
    {
      // Widening the visible share by 20 percent, e.g. 0.5 becomes 0.6; the setter caps the result
      // at 1.0.
      this.ZoomFactor = profileInfo.ZoomFactor * 1.2;
      base.Perform(ref profileInfo);
    }  // protected override ProfileInfo Perform(ProfileInfo profileInfo)


  }  // public class ProfileZoomOut : ProfileSetZoom

}  // namespace TELVORIX.PaveIR.PPM.SDK.Profile.ProfileActions
