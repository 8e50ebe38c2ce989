namespace LORDATIX.Reports.PDF
{
    /// <summary>Paragraph styles of a report, from the page heading down to body text.</summary>
    public enum eStyle
    {
        Heading,
        Title,
        SubTitle,
        Bullet,
        Normal
    }
}
