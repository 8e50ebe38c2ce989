namespace Norrilia.Readers
{
    /// <summary>
    /// How coverage is presented; None is zero so an unset value means no coverage.
    /// </summary>
    public enum eCoverageType
    {
        None = 0,
        RawData = 1,
        AllPasses,
        FinalCoverage,
        IndividualPass,

        // Names the readers use: a raw trace along time is RawData (heading and speed are derived for it).
        Linear = RawData, DirectRaw = RawData, Trace = RawData, Compaction = RawData, TelvorixICLog = RawData,
        Passes = AllPasses, TelvorixICGrid = AllPasses, ConstructedSurface = FinalCoverage, IndividualPasses = IndividualPass
    }
}
