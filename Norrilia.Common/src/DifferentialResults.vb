' Holds the results of a temperature differential over a stretch: start distance, length, minimum,
' maximum, differential value and category key. Each of these is a typed auto-property that the
' constructor registers in a private PropertyCollection. InitializeUnits takes the source's
' NumericInfo. It gives minimum and maximum the source unit with one enforced decimal, and gives
' the differential one decimal and Fahrenheit and Celsius delta units. SetUnitSystem later maps
' the temperature items to the machine-temperature and temperature-differential units of a chosen
' system, and maps distances to its location unit.
Imports LORDATIX
Imports LORDATIX.Units
Imports LORDATIX.Properties
Imports Norrilia.Readers

Public NotInheritable Class DifferentialResults

  ''' <summary>
  ''' Explicit values keep each key fixed no matter how the members are ordered or added.
  ''' </summary>
  Private Enum eProperty
    StartDistance = 2
    MinValue = 5
    MaxValue = 6
    DifferentialValue = 7
    DifferentialCategory = 8
    Length = 11
    CategoryKey = 12
  End Enum

#Region " Declarations "
  Private _Properties As New PropertyCollection
  Private mPriceAdjustment As Double
#End Region

#Region " Properties "


  Private ReadOnly Property Properties As PropertyCollection
    Get
      Return (Me._Properties)
    End Get
  End Property

  ''' <summary>
  ''' NameOf yields the property name, which matches the enum member name, so the two naming styles
  ''' used below give the same strings.
  ''' </summary>
  Public ReadOnly Property StartDistance As TGSingle = New TGSingle(CUInt(eProperty.StartDistance), NameOf(StartDistance))
  Public ReadOnly Property Length As TGSingle = New TGSingle(CUInt(eProperty.Length), NameOf(Length))
  Public ReadOnly Property MinValue As TGSingle = New TGSingle(CUInt(eProperty.MinValue), NameOf(MinValue))
  Public ReadOnly Property MaxValue As TGSingle = New TGSingle(CUInt(eProperty.MaxValue), NameOf(MaxValue))
  Public ReadOnly Property DifferentialValue As TGSingle = New TGSingle(CUInt(eProperty.DifferentialValue), eProperty.DifferentialValue.ToString())
  Public ReadOnly Property CategoryKey As TGString = New TGString(CUInt(eProperty.CategoryKey), eProperty.CategoryKey.ToString())

  Public Property PriceAdjustment As Double
    Get
      Return (Me.mPriceAdjustment)
    End Get
    Friend Set(ByVal value As Double)
      Me.mPriceAdjustment = value
    End Set
  End Property

#End Region

  Friend Sub New()

    With Me.Properties
      .Add(Me.StartDistance)
      .Add(Me.Length)
      .Add(Me.MinValue)
      .Add(Me.MaxValue)
      .Add(Me.DifferentialValue)
      .Add(Me.CategoryKey)
    End With

  End Sub

  ''' <summary>
  ''' Minimum and maximum take the source unit ID directly. The differential gets the source unit's
  ''' Metric value with a Fahrenheit and Celsius delta pair, because a temperature difference uses
  ''' delta units rather than the absolute units of the readings.
  ''' </summary>
  Friend Sub InitializeUnits(ByVal aoProperty As NumericInfo)

    Me.MinValue.SetUnit(aoProperty.Unit.ID, False)
    Me.MaxValue.SetUnit(aoProperty.Unit.ID, False)

    With Me.MinValue.NumericInfo
      .EnforcePrecision = True
      .NumberDecimalDigits = 1
    End With

    With Me.MaxValue.NumericInfo
      .EnforcePrecision = True
      .NumberDecimalDigits = 1
    End With

    With Me.DifferentialValue.NumericInfo
      .EnforcePrecision = True
      .NumberDecimalDigits = 1
      .InitializeUnits(aoProperty.Unit.Metric, eUnit.FahrenheitDelta, eUnit.CelsiusDelta)
    End With

  End Sub

  ''' <summary>
  ''' Indexes the system's Units table directly for MachineTemp and TemperatureDifferential, whereas
  ''' HistogramResults uses TryGetValue.
  ''' </summary>
  Friend Sub SetUnitSystem(ByVal aoUnits As UnitInformation)

    Me.MinValue.SetUnit(aoUnits.Units(eDataSource.MachineTemp), True)
    Me.MaxValue.SetUnit(aoUnits.Units(eDataSource.MachineTemp), True)
    Me.DifferentialValue.SetUnit(aoUnits.Units(eDataSource.TemperatureDifferential), True)
    Me.StartDistance.SetUnit(aoUnits.LocationUnit, True)
    Me.Length.SetUnit(aoUnits.LocationUnit, True)

  End Sub

End Class
