using System;

using TELVORIX.PaveIR.PPM.SDK.Profile;

namespace TELVORIX.PaveIR.PPM.SDK.Profile.ProfileActions
{

  /// <summary>
  /// Setzt die Vergrößerung und die Verschiebung eines Profils
  /// </summary>
	[System.Diagnostics.DebuggerDisplay("Zoom factor = {_Factor}, Offset factor = {_OffsetFactor}")]
  public class ProfileSetZoom : ProfileAction
  {
    //============================================================
    // member variables
    private double _Factor;
    /// <summary>
    /// The fraction of the length change that shifts the start: 0 keeps the start fixed, 0.5 keeps
    /// the centre fixed.
    /// </summary>
    private double _OffsetFactor;

    //============================================================
    // properties
		

    /// <summary>
    /// Legt den Start der Darstellung fest.
    /// </summary>
    public double OffsetFactor
    {
      get
      {
        return (_OffsetFactor);
      }

      set
      {
        _OffsetFactor = value;
      }
    }


    /// <summary>
    /// Legt die Vergrößerung des Profils auf dem Display fest.
    /// </summary>
    public double ZoomFactor
    {
      get
      {
        return (_Factor);
      }

      set
      {
        // Clamped to 0..1, so the section never exceeds the logged distance before the minimum
        // length is applied.
        _Factor = Math.Min(1.0, Math.Max(0.0, value));
      }
    }  // public double ZoomFactor

    //============================================================
    // methods
    /// <summary>
    /// Führt die Aktion aus und modifiziert das ProfileInfo Objekt
    /// </summary>
    /// <param name="profileInfo">Profil-Informationen</param>
    /// <seealso cref="ProfileAction.Perform"/>
    protected override void Perform(ref ProfileInfo profileInfo)
    {
      ProfileManager.Logger.Trace(" ProfileSetZoom (Zoom factor = {0}, Offset factor = {1}).", _Factor, _OffsetFactor);

			// Example: 200 m logged at a factor of 0.25 gives 50 m, but never less than the
			// configured minimum.
			double newLength = Math.Max(ProfileInfo.MinimumProfileLength, profileInfo.LogfileMeasuringDistance * _Factor);
      var diff = profileInfo.ProfileLength - newLength;
      // Shrinking from 100 to 50 with an offset of 0.5 moves the start forward by 25, keeping the
      // centre fixed. The result is not clamped here.
      var location = profileInfo.StartLocation + diff * _OffsetFactor;
    
      profileInfo.StartLocation = location;
      profileInfo.ProfileLength = newLength;
    }  // protected override ProfileInfo Perform(ProfileInfo profileInfo)


  }  // public class ProfileSetZoom : ProfileAction

}  // namespace TELVORIX.PaveIR.PPM.SDK.Profile.ProfileActions
