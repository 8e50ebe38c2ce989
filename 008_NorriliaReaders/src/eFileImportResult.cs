namespace Norrilia.Readers
{
    /// <summary>
    /// Outcome of importing a data file; Success is 1 so zero stays Undefined.
    /// </summary>
    public enum eFileImportResult
    {
        Undefined = 0,
        Success = 1,
        Failed,
        InvalidSignature,
        UnrecognizedVersion,
        NoValidData,
        LookupTableFull,
        CoordinateProcessingFailed,
        Redundant,
        Canceled,
        Incompatible,
        NotFound
    }
}
