using NLog;

namespace TELVORIX.PaveIR.PPM.SDK.Profile
{
    /// <summary>
    /// Profile navigation: the logger the profile actions and ProfileInfo trace to.
    /// </summary>
    public static class ProfileManager
    {
        public static readonly Logger Logger = LogManager.GetLogger("ProfileManager");
    }
}
