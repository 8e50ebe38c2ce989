/*
 * Holds the settings for drawing a profile: its data source and four on/off display switches.
 */
namespace TELVORIX.PaveIR.PPM.SDK.Rendering
{
    public class ProfileRenderingOptions
    {
        public ProfileRenderDataSource DataSource { get; set; }
        public bool IsProfileInterpolated { get; set; }
        public bool IsIgnoredAreasVisible { get; set; }
        public bool IsMarkedAreasVisble { get; set; }
        public bool IsAreaNumbersVisible { get; set; }

        // new instance with default parameters
        public static ProfileRenderingOptions Default
        {
            // Each read returns a new object, so changing one never alters later defaults; all
            // four switches start on.
            get
            {
                return new ProfileRenderingOptions()
                {
                    DataSource = ProfileRenderDataSource.Temperature,
                    IsAreaNumbersVisible = true,
                    IsIgnoredAreasVisible = true,
                    IsMarkedAreasVisble = true,
                    IsProfileInterpolated = true
                };
            }
        }
    }
}
