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
        IndividualPass
    }
}
