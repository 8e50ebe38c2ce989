/*
 * Declares the rendering contract: each IProjectRenderer method draws into a Bitmap the caller
 * supplies, and the overloads add project metadata, rendering options or a GeoFence bound for the
 * map.
 */
using System.Drawing;

using TELVORIX.PaveIR.PPM.SDK.Data;


namespace TELVORIX.PaveIR.PPM.SDK.Rendering
{
    /// <summary>
    /// Names the two quantities a profile can be drawn from.
    /// </summary>
    public enum ProfileRenderDataSource
    {
        Temperature,
        Thickness
    }

    public interface IProjectRenderer
    {
        void RenderProfile(Bitmap image);
        void RenderProfile(Bitmap image, ProfileRenderingOptions options);

        void RenderProfile(Bitmap image, ProjectMetaInformation meta);
        void RenderProfile(Bitmap image, ProjectMetaInformation meta, ProfileRenderingOptions options);
        void RenderColorScheme(Bitmap image,
                               bool showTemperatures);
        void RenderMap(Bitmap image);
        void RenderMap(Bitmap image, GeoFence bounds);
    }
}
