using TELVORIX.PaveIR.PPM.SDK.Data;

namespace TELVORIX.PaveIR.PPM.SDK.Profile.ProfileActions
{
	/// <summary>
	/// Moves the profile view to the start of the logfile.
	/// </summary>
	public class ProfileScrollToStart : ProfileAction
	{
		protected override void Perform(ref ProfileInfo profileInfo)
		{
			// This assumes the logfile implements ILogfileData and has at least one data point.
			// Otherwise the cast or the index throws.
			double start = ((ILogfileData)profileInfo.Logfile).Data[0].Distance;
			ProfileManager.Logger.Trace(" ProfileScrollToStart (start = {0}).", start);
			profileInfo.StartLocation = start;
		}
	}
}
