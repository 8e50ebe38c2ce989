namespace Telvorix.WebAccess.Configuration
{
    /// <summary>
    /// Web access configuration entry of a fleet; ProjectMetaInformation only stores and hands it on.
    /// </summary>
    public class UrlConfigEntry
    {
    }
}
