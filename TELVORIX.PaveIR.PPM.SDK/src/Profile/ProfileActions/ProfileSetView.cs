namespace TELVORIX.PaveIR.PPM.SDK.Profile.ProfileActions
{
	/// <summary>
	/// Sets the profile view to the given profile info.
	/// </summary>
	public class ProfileSetView : ProfileAction
	{
		ProfileInfo _ProfileInfo;

		public ProfileSetView(ProfileInfo profileInfo)
		{
			_ProfileInfo = profileInfo;
		}

		protected override void Perform(ref ProfileInfo profileInfo)
		{
			ProfileManager.Logger.Trace(" ProfileSetView (Profile start = {0}, Profile length = {1}).", _ProfileInfo.StartLocation, _ProfileInfo.ProfileLength);
			// The caller's reference is replaced with the stored instance, so both now share one
			// ProfileInfo object.
			profileInfo = _ProfileInfo;
		}
	}
}
