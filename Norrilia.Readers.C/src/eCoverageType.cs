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
        Passes = AllPasses, TelvorixICGrid = AllPasses, ConstructedSurface = FinalCoverage, IndividualPasses = IndividualPass,

        // Names Norrilia.Common uses: views over all passes, the final coverage, one pass; a paver's and a
        // dielectric profiler's data are their raw traces.
        All = AllPasses, PlacementDate = AllPasses, ExistingDataCoverage = AllPasses, FullCoverage = FinalCoverage,
        Pass = IndividualPass, PaverCoverage = RawData, CMV = RawData, Standard = RawData,
        // The analysis setup's one source for machines that are not gridded (pavers, dielectric profilers).
        Full = RawData,
        /// <summary>Area totals (always compatible with a compactor's files)</summary>
        AreaTotal = 5,
        /// <summary>Spatial coverage analysis</summary>
        Spatial = 6,
        /// <summary>Analysis key of compaction (historical) curves</summary>
        HistoricalCurve = 7,
        /// <summary>Analysis key of coverage polygons</summary>
        CoveragePoly = 8,
        // The report screen's data sources (MachineReportVM): a compactor's all passes, final coverage and
        // individual passes (not offered for text), and the raw trace of any other machine.
        Gridding = AllPasses, Grid = FinalCoverage, Autocalibration = IndividualPass, Project = RawData,
        // The map search's views (DataSearchVM): a compactor's all passes (pass counts for the heat-loss curve) and
        // final coverage, and any other machine's raw trace.
        C_PASSANDCOUNT = AllPasses, C_MDP = FinalCoverage, C_SUMMARY = RawData,
        // First-commit names of the WPF screens: the compactor's three analysis sources (Layers, Standards, Gridded),
        // the sublot page's lookups, and the paver's thermal profile, which is on its raw data.
        Layers = AllPasses, Standards = FinalCoverage, Gridded = IndividualPass, ProductionData = AllPasses, FinalDrivenData = FinalCoverage, PassData = IndividualPass, Computed = RawData,
        // The sublot pages' keys, each page trying both: a compactor's sublot analyses (all passes), a paver's or dielectric profiler's (raw data).
        Normal = AllPasses, SpotCoverage = RawData, eEntire = AllPasses, eDevice = RawData, Sublot = AllPasses, Large = RawData,
        // The data-lot temperature page's TSI chart and IC tab: the paver's raw data, as DataLotReports reads it.
        Temperature = RawData, PassCount = RawData,
        // Keys the WPF screens name (Norrilia.WPFContent); no reader produces them.
        Combined = 211
    }
}
