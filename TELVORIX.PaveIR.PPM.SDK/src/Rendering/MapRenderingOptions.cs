namespace TELVORIX.PaveIR.PPM.SDK.Rendering
{
    /// <summary>
    /// Carries no settings yet; an instance is only a placeholder argument.
    /// </summary>
    public class MapRenderingOptions
    {
        /// <summary>
        /// Initializes a new instance of the MapRenderingOptions class
        /// </summary>
        public MapRenderingOptions()
        {
        }
    }
}
