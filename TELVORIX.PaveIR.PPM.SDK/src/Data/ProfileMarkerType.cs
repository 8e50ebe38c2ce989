/*
 * Tags a profile position either as a marker or as ignored.
 */
namespace TELVORIX.PaveIR.PPM.SDK.Data
{
    public enum ProfileMarkerType
    {
        Marker,
        Ignored
    }
}
