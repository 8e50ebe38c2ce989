' Holds the transverse semivariogram result for one sublot: lag distances and semivariogram
' values, sample standard deviation, the two index values with their category keys, the sublot's
' start distance and length, and a price adjustment. The constructor builds each typed entry and
' adds it to a private property collection. It then fixes display precision and units, copies
' start and length from the sublot, and applies the initial unit system. SetUnitSystem later
' converts lag distances, standard deviation, start distance and length.
Imports LORDATIX.Properties
Imports Norrilia.Readers
Imports LORDATIX.Units

Public NotInheritable Class TransverseSvgResult
#Region "Private Data Members"
  ''' <summary>
  ''' Assigned once in the constructor; each public entry below is both exposed directly and added
  ''' here, so collection-wide calls such as SetUnitSystem reach it.
  ''' </summary>
  Private ReadOnly Property Properties As PropertyCollection
  Private mPriceAdjustment As Double
#End Region

#Region "Public Properties"
  Public ReadOnly Property LagDistances As TGDoubleArray

  Public ReadOnly Property SVGValues As TGDoubleArray

  Public ReadOnly Property SampleStandardDeviation As TGSingle

  Public ReadOnly Property Tsvi As TGSingle

  Public ReadOnly Property Tsi As TGSingle

  Public ReadOnly Property StartDistance As TGSingle

  Public ReadOnly Property Length As TGSingle

  Public ReadOnly Property TsiCategoryKey As TGString

  Public ReadOnly Property TsvCategoryKey As TGString

  Public ReadOnly Property StdDevCategoryKey As TGString

  ''' <summary>
  ''' Plain field outside the property collection, so it takes no part in unit conversion; only code
  ''' in this assembly can set it.
  ''' </summary>
  Public Property PriceAdjustment As Double
    Get
      Return mPriceAdjustment
    End Get
    Friend Set(value As Double)
      mPriceAdjustment = value
    End Set
  End Property
#End Region

#Region "Friend Constructors"
  Friend Sub New(aSublot As Sublot, aUsingMetric As Boolean)
    Properties = New PropertyCollection()

    _LagDistances = New TGDoubleArray(eProperty.LagDistances, "LagDistances")
    Properties.Add(LagDistances)

    _SVGValues = New TGDoubleArray(eProperty.SVGValues, "SVGValues")
    Properties.Add(SVGValues)

    ' Tsvi and Tsi are registered under the names "TransverseIndex" and "ThermalSegregationIndex",
    ' not under their property names.
    _Tsvi = New TGSingle(eProperty.TransverseIndex, "TransverseIndex")
    Properties.Add(Me.Tsvi)

    _SampleStandardDeviation = New TGSingle(eProperty.SampleStandardDeviation, "SampleStandardDeviation")
    Properties.Add(Me.SampleStandardDeviation)

    _Tsi = New TGSingle(eProperty.ThermalSegregationIndex, "ThermalSegregationIndex")
    Properties.Add(Me.Tsi)

    _StartDistance = New TGSingle(eProperty.StartDistance, "StartDistance")
    Properties.Add(Me.StartDistance)
    _Length = New TGSingle(eProperty.Length, "Length")
    Properties.Add(Me.Length)

    _TsiCategoryKey = New TGString(eProperty.TsiCategoryKey, "TsiCategoryKey")
    Properties.Add(Me.TsiCategoryKey)

    _TsvCategoryKey = New TGString(eProperty.TsvCategoryKey, "TsvCategoryKey")
    Properties.Add(Me.TsvCategoryKey)

    _StdDevCategoryKey = New TGString(eProperty.StdDevCategoryKey, "StdDevCategoryKey")
    Properties.Add(Me.StdDevCategoryKey)

    ' Notifications stay off from here through the precision, unit and value setup and the initial
    ' unit-system switch, and are turned on only as the last step.
    Properties.AllowNotifications = False

    'Special extra number of decimals
    Me.Tsi.NumericInfo.NumberDecimalDigits = 1
    Me.Tsi.NumericInfo.EnforcePrecision = True
    Me.SampleStandardDeviation.NumericInfo.NumberDecimalDigits = 2
    Me.SampleStandardDeviation.NumericInfo.EnforcePrecision = True
    Me.Tsvi.NumericInfo.NumberDecimalDigits = 1
    Me.Tsvi.NumericInfo.EnforcePrecision = True

    'need to initialize these, as lag distance conversion will call thermal segregation
    LagDistances.NumericInfo.InitializeUnits(eUnit.FIRST_DISTANCE, eUnit.FEET, eUnit.FIRST_DISTANCE)
    ' Uses the same degrees-from-absolute-zero unit pair that Statistics picks for a MAT_TEMP
    ' standard deviation.
    SampleStandardDeviation.NumericInfo.InitializeUnits(eUnit.TEMP_CELSIUS_DEGREES_FROM_ABS_ZERO, eUnit.TEMP_FAHRENHEIT_DEGREES_FROM_ABS_ZERO, eUnit.TEMP_CELSIUS_DEGREES_FROM_ABS_ZERO)

    ' Units are copied from the sublot before its values, so each value is stored against the
    ' sublot's own unit.
    StartDistance.NumericInfo.InitializeUnits(aSublot.StartDistance.NumericInfo)
    Length.NumericInfo.InitializeUnits(aSublot.Length.NumericInfo)
    StartDistance.SetValue(aSublot.StartDistance.GetValue)
    Length.SetValue(aSublot.Length.GetValue)

    'set unit system at start
    Properties.SetUnitSystem(aUsingMetric)
    Properties.AllowNotifications = True
  End Sub
#End Region

#Region "Friend Methods"
  ''' <summary>
  ''' The metric flag drives lag distances and standard deviation, while start distance and length
  ''' follow the caller's location unit, as in PaverStopResult; SVGValues, the indices and the
  ''' category keys are left unchanged.
  ''' </summary>
  Friend Sub SetUnitSystem(ByVal aoUnits As UnitInformation)
    Me.LagDistances.SetUnitSystem(aoUnits.UsingMetric)
    Me.SampleStandardDeviation.SetUnitSystem(aoUnits.UsingMetric)
    Me.StartDistance.SetUnit(aoUnits.LocationUnit, True)
    Me.Length.SetUnit(aoUnits.LocationUnit, True)
  End Sub

#End Region

#Region "Private Enums"
  Private Enum eProperty
    LagDistances = 1
    SVGValues = 2
    TransverseIndex = 3
    SampleStandardDeviation = 4
    ThermalSegregationIndex = 5
    ThermalSegregationCategory = 6
    StartDistance = 7
    Length = 8
    StdDevCategory = 9
    TsvIndexCategory = 10
    TsiCategoryKey = 11
    TsvCategoryKey = 12
    StdDevCategoryKey = 13
  End Enum
#End Region

End Class
