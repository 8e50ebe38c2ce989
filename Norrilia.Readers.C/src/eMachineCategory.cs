namespace Norrilia.Readers
{
    /// <summary>Type of machine</summary>
    public enum eMachineCategory : int
    {
        /// <summary>Unknown</summary>
        Unknown = 0,
        /// <summary>Compactor</summary>
        Compactor = 1,
        /// <summary>Paving Thermal Profiler</summary>
        PavingThermalProfiler = 2,
        /// <summary>Inertial Profiler</summary>
        InertialProfiler = 3,
        /// <summary>Dielectric Profiler</summary>
        DielectricProfiler = 4,
        /// <summary>Laser Test Roller</summary>
        LaserTestRoller = 5,

        // Names the readers use.
        None = Unknown, NotSet = Unknown, Roller = Compactor, PaveCAT = Compactor, RollerDrum = Compactor,
        ConstructionOnly = Compactor, RollPass = Compactor, PaveIRMachine = PavingThermalProfiler,
        ThermalProfiler = PavingThermalProfiler, Paving = PavingThermalProfiler,
        /// <summary>Drilling</summary>
        Drilling = 6,
        /// <summary>As-built survey</summary>
        AsBuilt = 7,
        /// <summary>Passport</summary>
        Passport = 8,

        // Names Norrilia.Common uses: the paver-mounted thermal profiler (units, filter defaults, analyzer,
        // AASHTO control machine, multi-sensor rows) and the dielectric profiler.
        Paver = PavingThermalProfiler, C532 = PavingThermalProfiler, Pmtp = PavingThermalProfiler,
        Norrilia = PavingThermalProfiler, Mat = PavingThermalProfiler, Control = PavingThermalProfiler,
        MultiSensor = PavingThermalProfiler, Dielectric = DielectricProfiler, MillingMachine = DielectricProfiler,
        /// <summary>Legend sets: the compactor's (DataLegendCollection reads version-4 compactor keys "1|..." into it), the paver's
        /// (the two of ThermalProfilerProject: temperature and one more) and the dielectric profiler's (dielectric, density, air voids)</summary>
        Barrel = Compactor, RegularBreaker = PavingThermalProfiler, RipRap = DielectricProfiler,
        // The map search's heat-loss machines (DataSearchVM): the compactor, searched in two views, and the paver.
        C_MDP = Compactor, C_METRICS = PavingThermalProfiler,
        // Keys the WPF screens name (Norrilia.WPFContent); no reader produces them.
        Collector = 202, Common = 203, CrewPacker = 204, CrewVibe = 205, Pressure = 206
    }
}
