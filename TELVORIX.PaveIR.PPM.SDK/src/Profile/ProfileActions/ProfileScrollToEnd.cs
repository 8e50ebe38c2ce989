using TELVORIX.PaveIR.PPM.SDK.Profile;



namespace TELVORIX.PaveIR.PPM.SDK.Profile.ProfileActions
{
  /// <summary>
  /// Springt zum Ende des Profils
  /// </summary>
  public class ProfileScrollToEnd : ProfileAction
  {
    //============================================================
    // methods
    /// <summary>
    /// Perform the ProfileAction and modifies the ProfileInfo object given.
    /// </summary>
    /// <param name="profileInfo">The profile info.</param>
    /// <seealso cref="ProfileAction.Perform"/>
    protected override void Perform(ref ProfileInfo profileInfo)
    {
      // Sets the start to the last row's distance; the length is not adjusted, and the bounds
      // applied in Validate pull the start back so that the section ends at the last row.
      var data = ((ILogfileData)profileInfo.Logfile).Data;
      var loc = data[data.Count-1].Distance;
      ProfileManager.Logger.Trace(" ProfileScrollToStart (start = {0}).", loc);
      profileInfo.StartLocation = loc;
    }  // protected override ProfileInfo Perform(ProfileInfo profileInfo)


  }  // public class ProfileScrollToEnd : ProfileAction

}  // namespace TELVORIX.PaveIR.PPM.SDK.Profile.ProfileActions
