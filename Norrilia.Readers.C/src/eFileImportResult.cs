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
        NotFound,

        // Names the readers use.
        FileImported = Success, Cancelled = Canceled, UserCanceled = Canceled, FileNotFound = NotFound,
        FileNotDetected = Failed, InvalidFile = Incompatible, NoData = NoValidData, NoDataFound = NoValidData,
        FileIsEmpty = NoValidData, DataFilteredOut = NoValidData, FailedNoDataInSelectedTimeRange = NoValidData,
        NoResult = Undefined, InvalidGpsQuality = NoValidData, InvalidCoordinateSystem = CoordinateProcessingFailed,
        InvalidData = Failed, EncodingError = Failed, ReadError = Failed, Exception = Failed, ErrorOccured = Failed,
        FailedUnhandledException = Failed, DataSourceNotExisting = Failed, ProjectCreationExtentsTooLarge = Failed,

        // Alignment import states (Norrilia.Common): read but not yet taken, coordinates rejected, not readable.
        None = Undefined, Read = 100, Converted = 101, UnableToRead = 102,
        // Keys the WPF screens name (Norrilia.WPFContent); no reader produces them.
        FileExists = 200, ProjectCreated = 201
    }
}
