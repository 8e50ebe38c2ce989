' Carries the figures read for one paver stop: its position, the row-stop position, distance,
' duration in seconds, and start and stop times, each held as a typed entry in a private property
' collection. The constructor registers the entries with notifications turned off and sets the
' initial units. SetUnitSystem later moves Distance to the location unit supplied by the caller.
' The position entries get no units in this class.
Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports Norrilia.Readers

'This class is just a pass-through for a reader.
'It will not contain logic, just types of data.
'It will also decorate types of data for convenience.
Public NotInheritable Class PaverStopResult

#Region "Private Data Members"
  Private ReadOnly Property Properties As New PropertyCollection
#End Region

#Region "Public Properties"
  ''' <summary>
  ''' Produced by ReaderUtils.CreateKey once, when the instance is constructed, and never
  ''' reassigned.
  ''' </summary>
  Public ReadOnly Property Key As String = ReaderUtils.CreateKey

  Public ReadOnly Property X As TGDouble
    Get
      Return Properties.ItemAsDouble(eProperty.X)
    End Get
  End Property

  Public ReadOnly Property Y As TGDouble
    Get
      Return Properties.ItemAsDouble(eProperty.Y)
    End Get
  End Property

  Public ReadOnly Property Distance As TGSingle
    Get
      Return Properties.ItemAsSingle(eProperty.Distance)
    End Get
  End Property

  Public ReadOnly Property Duration As TGInt32
    Get
      Return Properties.ItemAsInt32(eProperty.Duration)
    End Get
  End Property

  Public ReadOnly Property StartTime As TGDateTime
    Get
      Return Properties.ItemAsDateTime(eProperty.StartTime)
    End Get
  End Property

  Public ReadOnly Property StopTime As TGDateTime
    Get
      Return Properties.ItemAsDateTime(eProperty.StopTime)
    End Get
  End Property

  Public ReadOnly Property RowStopX As TGDouble
    Get
      Return Properties.ItemAsDouble(eProperty.RowStopX)
    End Get
  End Property

  Public ReadOnly Property RowStopY As TGDouble
    Get
      Return Properties.ItemAsDouble(eProperty.RowStopY)
    End Get
  End Property

#End Region

#Region "Constructors"
  Friend Sub New()
    ' Notifications are disabled before any entry is added and are not turned back on in this
    ' class.
    Properties.AllowNotifications = False
    Properties.Add(eProperty.X, "X", eDataType.tdgDouble)
    Properties.Add(eProperty.Y, "Y", eDataType.tdgDouble)
    Properties.Add(eProperty.Distance, "Distance", eDataType.tdgSingle)
    Properties.Add(eProperty.Duration, "Duration", eDataType.tdgInt32)
    Properties.Add(eProperty.StartTime, "StartTime", eDataType.tdgDateTime)
    Properties.Add(eProperty.StopTime, "StopTime", eDataType.tdgDateTime)
    Properties.Add(eProperty.RowStopX, "RowStopX", eDataType.tdgDouble)
    Properties.Add(eProperty.RowStopY, "RowStopY", eDataType.tdgDouble)

    ' Distance starts in FIRST_DISTANCE and Duration in seconds; the constructor passes False as
    ' the second argument where SetUnitSystem passes True.
    Distance.SetUnit(eUnit.FIRST_DISTANCE, False)
    Duration.NumericInfo.InitializeUnits(eUnit.SECON)
  End Sub
#End Region

#Region "Friend Methods"
  ''' <summary>
  ''' Only Distance follows the unit system; X, Y, RowStopX and RowStopY are not touched here.
  ''' </summary>
  Friend Sub SetUnitSystem(aoUnits As UnitInformation)
    Distance.SetUnit(aoUnits.LocationUnit, True)
  End Sub

#End Region

#Region "Private Enums"
  ''' <summary>
  ''' Ids start at 0 here; each is registered with a name and type in the constructor.
  ''' </summary>
  Private Enum eProperty
    X = 0
    Y = 1
    Distance = 2
    Duration = 3
    StartTime = 4
    [StopTime] = 5
    RowStopX = 6
    RowStopY = 7
  End Enum
#End Region

End Class
