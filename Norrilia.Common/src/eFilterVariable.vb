''' <summary>
'''  List of possible variables (columns) that a filter can be configured to filter against.
''' </summary>
Public Enum eFilterVariable
  Undefined

  ' roller yaw to ground
  RollerDirection

  ''' <summary>
  ''' Undefined is 0 and RollerDirection takes 1 implicitly; from here on every value is explicit,
  ''' so 2 is unused.
  ''' </summary>
  Frequency = 3
  Amplitude = 4
  SurfaceTemperature = 5
  PrimaryRMV = 6
  ''' <summary>
  ''' Values 7 to 9 are skipped here, and 13 is skipped before PassCount.
  ''' </summary>
  SensorLocation = 10
  MachineID = 11
  CompactionMode = 12
  PassCount = 14
  DesignName = 15
  FileID = 16
  Speed = 17
  ICImpacts = 18
  Circle = 19
  Distance = 20
  Dielectric = 21
  AirVoids = 22
  DielectricQuality = 23
  DielectricHeight = 24
  SensorID = 25
  SensorOffset = 26
  ColdEdgeAndBracket = 27
  Time = 28
  Location = 29
  IcmvCaterpillarCMV = 30
  IcmvCCV = 31
  IcmvDynapacCMV = 32
  IcmvDynapacEVIB1 = 33
  IcmvDynapacEVIB2 = 34
  IcmvEDV = 35
  IcmvEVIB = 36
  IcmvHMV = 37
  IcmvMCI = 38
  IcmvTopconCMV = 39
  IcmvTrimbleCMV = 40
  IcmvVolvoCMV = 41
  DielectricDensity = 42
  IcmvLeicaCMV = 43
  IcmvSakaiCMV = 44
  IcmvMDP = 45
  IcmvVoelkelCMV = 46
  IcmvEconomizer = 47
  IcmvBomagCmv = 48
  PassType = 49
    ''' <summary>
    ''' A second block starts at 100 and leaves 50 to 99 unused, so a new member added to either
    ''' block needs a number not already taken.
    ''' </summary>
    Calibration = 100
    ContractNumber = 101
    CustomBlock1 = 102
    CustomBlock2 = 103
    CustomLayerField1 = 104
    DataGroupingGroup = 105
    DataGroupingTitle = 106
    ''' <summary>
    ''' NumberOfRollers is the largest value, 107.
    ''' </summary>
    NumberOfRollers = 107
End Enum
