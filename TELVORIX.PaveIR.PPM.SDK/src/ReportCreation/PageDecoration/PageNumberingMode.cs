/*
 * Selects whether the page number, the page count, or both are shown.
 */
namespace TELVORIX.PaveIR.PPM.SDK.ReportCreation.PageDecoration
{
    public enum PageNumberingMode
    {
        PageNumber,
        PageAmount,
        PageNumberAndAmount
    }
}
