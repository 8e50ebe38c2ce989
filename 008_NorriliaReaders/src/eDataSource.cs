namespace Norrilia.Readers
{
    /// <summary>Set grid points to display the specified data</summary>
    public enum eDataSource
    {
        /// <summary>No data associated with this Grid Data Source</summary>
        None = 0,
        /// <summary>Pass Count</summary>
        PassCount,
        /// <summary>Speed</summary>
        Speed,
        /// <summary>Frequency</summary>
        Frequency,
        /// <summary>Amplitude</summary>
        Amplitude,
        /// <summary>Surface Temperature</summary>
        SurfaceTemperature,
        /// <summary>Unadjusted Deflection</summary>
        UnadjustedDeflection = 8,
        /// <summary>Adjusted Deflection</summary>
        AdjustedDeflection,
        /// <summary>IC Impacts</summary>
        ICImpacts,
        /// <summary>Direction of Travel</summary>
        DirectionOfTravel,
        /// <summary>Design Name</summary>
        DesignName,
        /// <summary>Machine ID</summary>
        MachineID,
        /// <summary>Compaction Mode</summary>
        CompactionMode,
        /// <summary>Sensor Index</summary>
        SensorIndex,
        /// <summary>Timestamp</summary>
        Timestamp,
        /// <summary>Easting</summary>
        Easting,
        /// <summary>Northing</summary>
        Northing,
        /// <summary>Original Index</summary>
        OriginalIndex,
        /// <summary>Distance</summary>
        Distance,
        /// <summary>File ID</summary>
        FileID,
        /// <summary>ICMV-%change</summary>
        IcmvPercentChange,
        /// <summary>Temperature Change</summary>
        TemperatureChange,
        /// <summary>Dielectric</summary>
        Dielectric,
        /// <summary>Air Voids</summary>
        AirVoids,
        /// <summary>Dielectric Height</summary>
        DielectricHeight,
        /// <summary>Dielectric Quality</summary>
        DielectricQuality,
        /// <summary>Sensor Offset</summary>
        SensorOffset,
        /// <summary>Sensor ID</summary>
        SensorID,
        /// <summary>Heading</summary>
        Heading,
        /// <summary>WebEasting</summary>
        WebEasting,
        /// <summary>WebNorthing</summary>
        WebNorthing,
        /// <summary>ICMV-CaterpillarCMV</summary>
        IcmvCaterpillarCMV,
        /// <summary>ICMV-CCV</summary>
        IcmvCCV,
        /// <summary>ICMV-DynapacCMV</summary>
        IcmvDynapacCMV,
        /// <summary>ICMV-DynapacEVIB1</summary>
        IcmvDynapacEVIB1,
        /// <summary>ICMV-DynapacEVIB2</summary>
        IcmvDynapacEVIB2,
        /// <summary>ICMV-EDV</summary>
        IcmvEDV,
        /// <summary>ICMV-EVIB</summary>
        IcmvEVIB,
        /// <summary>ICMV-HMV</summary>
        IcmvHMV,
        /// <summary>ICMV-MCI</summary>
        IcmvMCI,
        /// <summary>ICMV-TopconCMV</summary>
        IcmvTopconCMV,
        /// <summary>ICMV-BrimetoCMV</summary>
        IcmvBrimetoCMV,
        /// <summary>ICMV-VolvoCMV</summary>
        IcmvVolvoCMV,
        /// <summary>Dielectric - Density</summary>
        DielectricDensity,
        /// <summary>ICMV-LeicaCMV</summary>
        IcmvLeicaCMV,
        /// <summary>Recorded Northing</summary>
        RecordedNorthing = 49,
        /// <summary>Recorded Easting</summary>
        RecordedEasting = 50,
        /// <summary>ICMV-%change-CaterpillarCMV</summary>
        IcmvPercentChangeCaterpillarCMV = 51,
        /// <summary>ICMV-%change-CCV</summary>
        IcmvPercentChangeCCV = 52,
        /// <summary>ICMV-%change-DynapacCMV</summary>
        IcmvPercentChangeDynapacCMV = 53,
        /// <summary>ICMV-%change-DynapacEVIB1</summary>
        IcmvPercentChangeDynapacEVIB1 = 54,
        /// <summary>ICMV-%change-DynapacEVIB2</summary>
        IcmvPercentChangeDynapacEVIB2 = 55,
        /// <summary>ICMV-%change-EDV</summary>
        IcmvPercentChangeEDV = 56,
        /// <summary>ICMV-%change-EVIB</summary>
        IcmvPercentChangeEVIB = 57,
        /// <summary>ICMV-%change-HMV</summary>
        IcmvPercentChangeHMV = 58,
        /// <summary>ICMV-%change-MCI</summary>
        IcmvPercentChangeMCI = 59,
        /// <summary>ICMV-%change-TopconCMV</summary>
        IcmvPercentChangeTopconCMV = 60,
        /// <summary>ICMV-%change-BrimetoCMV</summary>
        IcmvPercentChangeBrimetoCMV = 61,
        /// <summary>ICMV-%change-VolvoCMV</summary>
        IcmvPercentChangeVolvoCMV = 62,
        /// <summary>ICMV-%change-LeicaCMV</summary>
        IcmvPercentChangeLeicaCMV = 64,
        /// <summary>ICMV-MDP</summary>
        IcmvMDP = 66,
        /// <summary>ICMV-%change-MDP</summary>
        IcmvPercentChangeMDP = 67,
        /// <summary>ICMV-VoelkelCMV</summary>
        IcmvVoelkelCMV = 68,
        /// <summary>ICMV-%change-VoelkelCMV</summary>
        IcmvPercentChangeVoelkelCMV = 69,
        /// <summary>ICMV-Economizer</summary>
        IcmvEconomizer = 70,
        /// <summary>ICMV-%change-Economizer</summary>
        IcmvPercentChangeEconomizer = 71,
        /// <summary>ICMV-BomagCmv</summary>
        IcmvBomagCmv = 72,
        /// <summary>ICMV-%change-BomagCmv</summary>
        IcmvPercentChangeBomagCmv = 73,

        // Names the readers and wrappers use for the members above (same value, same meaning).
        BomagIcmv = IcmvBomagCmv, CatIcmv = IcmvCaterpillarCMV, CcvIcmv = IcmvCCV, DynapacIcmv = IcmvDynapacCMV,
        DynapacEvib1Icmv = IcmvDynapacEVIB1, DynapacEvib2Icmv = IcmvDynapacEVIB2, EconomizerIcmv = IcmvEconomizer,
        EdvIcmv = IcmvEDV, EvibIcmv = IcmvEVIB, HmvIcmv = IcmvHMV, LeicaIcmv = IcmvLeicaCMV, MciIcmv = IcmvMCI,
        MdpIcmv = IcmvMDP, TopconIcmv = IcmvTopconCMV, TrimbleIcmv = IcmvBrimetoCMV, VolkelIcmv = IcmvVoelkelCMV,
        VolvoIcmv = IcmvVolvoCMV,
        BomagIcmvChange = IcmvPercentChangeBomagCmv, CatIcmvChange = IcmvPercentChangeCaterpillarCMV,
        CcvIcmvChange = IcmvPercentChangeCCV, DynapacIcmvChange = IcmvPercentChangeDynapacCMV,
        DynapacEvib1IcmvChange = IcmvPercentChangeDynapacEVIB1, DynapacEvib2IcmvChange = IcmvPercentChangeDynapacEVIB2,
        EconomizerIcmvChange = IcmvPercentChangeEconomizer, EdvIcmvChange = IcmvPercentChangeEDV,
        EvibIcmvChange = IcmvPercentChangeEVIB, HmvIcmvChange = IcmvPercentChangeHMV, LeicaIcmvChange = IcmvPercentChangeLeicaCMV,
        MciIcmvChange = IcmvPercentChangeMCI, MdpIcmvChange = IcmvPercentChangeMDP, TopconIcmvChange = IcmvPercentChangeTopconCMV,
        TrimbleIcmvChange = IcmvPercentChangeBrimetoCMV, VolkelIcmvChange = IcmvPercentChangeVoelkelCMV,
        VolvoIcmvChange = IcmvPercentChangeVolvoCMV,
        IcmvAmplitude = Amplitude, IcmvFrequency = Frequency, EdvICImpact = ICImpacts, IcmvSpeed = Speed,
        IcmvSurfaceTemperature = SurfaceTemperature, IcmvDielectric = Dielectric, IcmvSoilElevation = DielectricHeight,
        IcmvSoilQuality = DielectricQuality,
        ImpactsPerFoot = ICImpacts, PassNumber = PassCount, RollerSpeed = Speed, FilterDesignName = DesignName,
        FilterImportedFileName = FileID, FilterMachineID = MachineID, RollerDirection = DirectionOfTravel,
        SensorNumber = SensorID, DensityVsGmm = DielectricDensity,
        /// <summary>Sensor Location</summary>
        SensorLocation = 74,
        /// <summary>Original road width</summary>
        OriginalRoadWidth = 75
    }
}
