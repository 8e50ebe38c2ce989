namespace TELVORIX.PaveIR.PPM.SDK.Exceptions
{
    /// <summary>
    /// Result codes of the PaveDataLoggerPC reader functions (PDLO_*); every non-zero code is an error.
    /// </summary>
    public enum PDLOErrorsFileContents : uint
    {
        NoError = 0
    }
}
