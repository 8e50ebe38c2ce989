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
        OriginalRoadWidth = 75,

        // Names Norrilia.Common uses: measurements of its own (legends, specs, units), numbered from 100.
        Accel_TotalRMS = 100, AccumulatedTemperature = 101, Ai = 102, AllPass100PercentCoveredArea = 103, AllPassAverageCoverage = 104,
        AmplitudeObermayer = 106, Average_SpatialDepth_dZ1 = 110, Bool1 = 111,
        Bv = 112, CANNetworkID = 113, CCVBench = 114, COMP_TEMP_STDDEV = 117,
        Calculated = 118, CaliforniaBearingRatio = 119, CaliforniaBearingRatioPercentChange = 120, CmvValidity = 121, ColdEdgeAndMatSegments = 122, CompactionEnergy = 123,
        Dcp = 127, DcpPercentChange = 128, DeltaTemperature = 129,
        Density = 130, DielectricAverage = 131, DielectricDensityPercentChange = 132, DielectricInterval = 133, DielectricMce = 134, DielectricPermittivity = 135,
        DielectricTemperature = 136, DielectricTemperaturePercentChange = 137,
        ElectricalConductivity = 145, Elevation = 146, ElnoxDepth = 147,
        ExternalTemperature = 149, ExternalTemperature1 = 150, ExternalTemperature1PercentChange = 151, ExternalTemperaturePercentChange = 152,
        GpsX = 154, GpsY = PassCount /* the compactor legend of levels 1 to 8 passes */, GpsYSection = 157,
        HingeLeftRight = 160, HingeLeftRightPercentChange = 161,
        IncrementalCmv = 171,
        IncrementalCmv1PercentChange = 172, IncrementalCmv2PercentChange = 173, InternalTemperature = 174, InternalTemperaturePercentChange = 175,
        LiftThickness = 179,
        MAT_TEMP = 184, MachineTemp = SurfaceTemperature /* the mat temperature the machine measures (heat loss, differentials) */, MoMo = 186, MoMoA0CalibrationPercentChange = 187, Moisture = 188,
        OmegadPOT = 191, OverburdenThickness = 192, PathLength = Distance /* the distance along the lane (MachineDataView) */,
        PlaneA = 214, PlaneAPercentChange = 215, PlaneB = 216, RangeCalibrationOffset = 217, RangeCalibrationOffsetPercentChange = 218, RangeCalibrationSlope = 219,
        RangeCalibrationSlopePercentChange = 220, RawData = 221,
        Roller = 227, RotationCount = 228,
        Settlement = 233, SettlementPercentChange = 234, SpatialAirVoid = 235, SpatialDepthSingleLine = 236,
        SpotDensityWithOffset = 238, SpotSprayFlag = 239, Strain = 240, SwathSpacing = 241, TargetSpeedCmdSec = 242,
        TemperatureDifferential = DeltaTemperature /* a temperature difference */, TemperatureIR = 245, ThermalProfile = 246, TotalRoundsPerPosition = 249,
        ValueFromReference = 250, Vibration = 251, Vibration1 = 252, Vibration1PercentChange = 253, VibrationPercentChange = 254,
        Voltage = 259, WeightLift1 = 260, Yield = 261,
        dZ1OverburdenThickness = 262, dZ1WaterContent = 263, dZ2OverburdenThickness = 264, dZ2WaterContent = 265,
        // Legend names of DataLegendCollection for the readers' sources. ICMV: the version-4 keys "1|6|<display name>"
        // that Read moves onto them (DataSourceType.ToString gives the same names).
        VibrationRMVBand1 = EvibIcmv, ConstantCategory1 = CcvIcmv, RmvMAS = CatIcmv, VibrationRMVBand3 = LeicaIcmv,
        AmplitudeObermayerBand2 = TopconIcmv, AmplitudeObermayerBand3 = TrimbleIcmv, MovingObjects = VolvoIcmv,
        ConstantCategory2 = DynapacIcmv, ConstantCategory3 = DynapacEvib1Icmv, GapSpeedVariationIcmv = DynapacEvib2Icmv,
        VibrationRMVRAW = EdvIcmv, VibrationRMVBand2 = HmvIcmv, AmplitudeObermayerBand1 = MciIcmv,
        // The 17 compactor legends with no styling of their own, styled as IcmvPercentChangeSources, one per ICMV change
        // (the version-6 reader needs a compactor legend for each); all get the same default, the pairing past the
        // maker names is in list order.
        IcmvMDPCaterpillar = CatIcmvChange, IcmvMDPLeica = LeicaIcmvChange, IcmvMDPTopcon = TopconIcmvChange,
        IcmvMDPTrimble = TrimbleIcmvChange, IcmvMDPCCV = CcvIcmvChange, IcmvMDPVolvo = VolvoIcmvChange,
        RmvFour = BomagIcmvChange, IcmvMDPAncona = DynapacIcmvChange, IcmvMDPCombination = DynapacEvib1IcmvChange,
        IcmvMDPCombination2 = DynapacEvib2IcmvChange, CCVCompaction = EconomizerIcmvChange, LmvFFT = EdvIcmvChange,
        RmvGPSChange = EvibIcmvChange, LmvSpectrogram = HmvIcmvChange, LmvTimeSeries = MciIcmvChange,
        HammerFrequency = VolkelIcmvChange,
        // The 150-350 (deg F) legend all three machines share; the roller's vibration frequency (0-3500 per minute)
        // and amplitude (0-3, two decimals); the dielectric profiler's dielectric (4-6), density (% of Gmm, 100 down
        // to 85) and air voids (0-15 %, the same colours mirrored: 100 - density).
        Rdv = SurfaceTemperature, GpsZ = Frequency, RmvPass = Amplitude,
        GpsXSection = Dielectric, RoundsNbValidityRatio = DensityVsGmm, EvenPasses = AirVoids,
        // Names Norrilia.Reports uses that nothing else defines.
        ExperimentalPoints = 266, PCI_Elevation = 267, Sidepin = 268, Bearings = 269, BandwidthPercentage = 270, HeadingCount = 271,
        MachineValue = 272, HSValue = 273, CCValue = 274,
        // Names Norrilia.Common uses for members above (same meaning).
        Undefined = None, NoData = None, PassCNT = PassCount, Pass = PassCount, DES_NAME = DesignName, SNSR_AMU_ID =
        SensorID, SNSR_OFFSET = SensorOffset, Height = DielectricHeight, ModelQuality = DielectricQuality, VehicleID =
        MachineID, Time = Timestamp, IcmvTrimbleCMV = IcmvBrimetoCMV, CoordinateX = Easting, CoordinateY = Northing,
        TSen = SurfaceTemperature, CCV = IcmvCCV, MDP = IcmvMDP, Evib = IcmvEVIB,
        LiftThick = LiftThickness,
        // The compactor's ICMV specs (CompactorProject), one per reader ICMV source, in the order of both lists.
        EVS2 = BomagIcmv, EVS1 = CatIcmv, EVS3 = DynapacIcmv, EVS4 = DynapacEvib1Icmv, EVS5 = DynapacEvib2Icmv, EVS6 = EconomizerIcmv,
        EVS_Modulus_2 = EdvIcmv, PTF = HmvIcmv, CMV = LeicaIcmv, KBI = MciIcmv, SpotDensity = TopconIcmv, RollerFrequency = TrimbleIcmv,
        Ks = VolkelIcmv, Omega = VolvoIcmv, PctEVS2 = BomagIcmvChange, PctEVS1 = CatIcmvChange, PctEVS3 = DynapacIcmvChange,
        PctEVS4 = DynapacEvib1IcmvChange, PctEVS5 = DynapacEvib2IcmvChange, PctEVS6 = EconomizerIcmvChange, PctEVS_Modulus_2 = EdvIcmvChange,
        PctPtf = HmvIcmvChange, PctCmv = LeicaIcmvChange, PctKbi = MciIcmvChange, PctSpotDensity = TopconIcmvChange,
        PctRollerFrequency = TrimbleIcmvChange, PctKs = VolkelIcmvChange, PctOmega = VolvoIcmvChange, PctCcv = CcvIcmvChange,
        PctMdp = MdpIcmvChange, PctEvib = EvibIcmvChange,
        // The measured surface (mat) temperature: specs, filters, units and the paver's index; the paver's distance along its rows.
        Temperature = SurfaceTemperature, PavementTemperature = SurfaceTemperature, MatTemperature = SurfaceTemperature, ThermalProfileIndex = SurfaceTemperature, PaverX = PathLength,
        // A record's position and time as the views read them.
        Latitude = Northing, Longitude = Easting, TimestampTicks = Timestamp,
        // The pass count of all-passes data.
        AllPassesPassCount = PassCount,
        // A multi-point record's row: its raw record index and that record's recorded position.
        RowId = OriginalIndex, RowCoordinateX = RecordedEasting, RowCoordinateY = RecordedNorthing,
        // The unit of the map search's heat-loss curve (DataSearchVM): the mat temperature's.
        C_GPS = SurfaceTemperature,
        // The mat temperature of the QC and data-lot temperature pages (QCSublotsVM, AnalysisDataLotTemperatureVM); the QC speed chart's speed.
        All = SurfaceTemperature, TemperatureProbe = SurfaceTemperature, Machine = Speed,
        // Keys the WPF screens name (Norrilia.WPFContent); no reader produces them.
        CMVETR = 901, CMVOTMR = 902, CollectorCoverage = 904, PassingEvents = 906, PaverCoverage = 907, RawVibe = 908, SpeedCodeCoverage = 909, TelvorixBigMeter = 910
    }
}
