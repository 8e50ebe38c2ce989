/*
 * Report plot enumerations: nine anchors on a three-by-three grid, and three series drawing
 * styles.
 */
using System.Xml.Serialization;

namespace TELVORIX.PaveIR.PPM.SDK.ReportCreation
{
    public enum Anchor
    {
        TopLeft,
        TopCenter,
        TopRight,
        CenterLeft,
        Center,
        CenterRight,
        BottomLeft,
        BottomCenter,
        BottomRight
    }

    public enum SeriesType
    {
        Graph,
        Bar,
        VLine
    }
}
