' Holds summary statistics for one data source: mean, min, max, standard deviation, variance,
' coefficient of variation, sample size and acceptance figures, each an entry in a private
' property collection. The friend constructor chains to the private one, which registers the
' entries, and then chooses units. Mean, min and max take the data unit, while the standard
' deviation gets a unit and a data source suited to a spread. SetUnits later converts those four
' through the caller's unit table and recomputes Variance from the converted standard deviation.
Imports LORDATIX.Units
Imports LORDATIX.Properties
Imports Norrilia.Readers

Public NotInheritable Class Statistics
  Private _Properties As New PropertyCollection
  Private _DataSource As eDataSource
  ''' <summary>
  ''' Data source whose unit SetUnits looks up for StandardDeviation; the friend constructor sets it
  ''' to a spread-specific source for temperatures and to the data source itself otherwise.
  ''' </summary>
  Private _StandardDeviationDataSource As eDataSource

#Region "Private Properties"
  Private ReadOnly Property Properties As PropertyCollection
    Get
      Return Me._Properties
    End Get
  End Property

  Private ReadOnly Property DataSource As eDataSource
    Get
      Return Me._DataSource
    End Get
  End Property

  Private ReadOnly Property StandardDeviationDataSource As eDataSource
    Get
      Return Me._StandardDeviationDataSource
    End Get
  End Property
#End Region

#Region "Private Constructors"
  Private Sub New()
    ' CStr on an enum gives its numeric value, so these entries are named "1", "2" and so on,
    ' while Variance below is named "Variance" through ToString.
    Me.Properties.Add(eProperty.Mean, CStr(eProperty.Mean), eDataType.tdgSingle)
    Me.Properties.Add(eProperty.StandardDeviation, CStr(eProperty.StandardDeviation), eDataType.tdgSingle)
    Me.Properties.Add(eProperty.CoefficientOfVariation, CStr(eProperty.CoefficientOfVariation), eDataType.tdgSingle)
    Me.Properties.Add(eProperty.Max, CStr(eProperty.Max), eDataType.tdgSingle)
    Me.Properties.Add(eProperty.Min, CStr(eProperty.Min), eDataType.tdgSingle)
    Me.Properties.Add(eProperty.SampleSize, CStr(eProperty.SampleSize), eDataType.tdgSingle)
    Me.Properties.Add(eProperty.AcceptancePercentage, CStr(eProperty.AcceptancePercentage), eDataType.tdgSingle)
    Me.Properties.Add(eProperty.AcceptancePassed, CStr(eProperty.AcceptancePassed), eDataType.tdgBoolean)
    Me.Properties.Add(eProperty.IncludeAcceptance, CStr(eProperty.IncludeAcceptance), eDataType.tdgBoolean)
    Me.Properties.Add(eProperty.Variance, eProperty.Variance.ToString, eDataType.tdgSingle)

    ' Sample size and coefficient of variation are shown with no decimal places.
    Me.SampleSize.NumericInfo.NumberDecimalDigits = 0
    Me.CoefficientOfVariation.NumericInfo.NumberDecimalDigits = 0
  End Sub
#End Region

#Region "Friend Constructors"
  Friend Sub New(ByVal aDataSource As eDataSource, aDataUnit As Unit)
    Me.New()

    ' A null aDataUnit leaves dataUnit at the default value of eUnit instead of failing here.
    Dim dataUnit As eUnit = Nothing
    If aDataUnit IsNot Nothing Then dataUnit = aDataUnit.ID
    Me._DataSource = aDataSource

    Dim standardDeviationUnit As eUnit
    ' For MAT_TEMP only Fahrenheit and Celsius are accepted; each maps to the matching
    ' degrees-from-absolute-zero unit for the standard deviation, and any other unit throws
    ' ArgumentException.
    If Me.DataSource = eDataSource.MAT_TEMP Then
      If dataUnit = eUnit.FAHRE Then
        standardDeviationUnit = eUnit.TEMP_FAHRENHEIT_DEGREES_FROM_ABS_ZERO
      ElseIf dataUnit = eUnit.CELSI Then
        standardDeviationUnit = eUnit.TEMP_CELSIUS_DEGREES_FROM_ABS_ZERO
      Else
        Throw New ArgumentException("Unsupported temperature unit.", "aDataUnit")
      End If
      Me._StandardDeviationDataSource = eDataSource.COMP_TEMP_STDDEV
    ElseIf dataUnit = eUnit.Temperature Then
      ' The readers store temperatures (SurfaceTemperature) in the Temperature quantity: their
      ' spread is a difference too.
      standardDeviationUnit = eUnit.DeltaTemperature
      Me._StandardDeviationDataSource = eDataSource.DeltaTemperature
    Else
      ' Any other unit is used unchanged for the spread, and the standard deviation reads from the
      ' same data source.
      standardDeviationUnit = dataUnit
      Me._StandardDeviationDataSource = aDataSource
    End If

    'Give units
    Me.Mean.SetUnit(dataUnit, False)
    Me.Max.SetUnit(dataUnit, False)
    Me.Min.SetUnit(dataUnit, False)
    ' StandardDeviation takes the spread unit chosen above; Variance, coefficient of variation,
    ' sample size and the acceptance entries get no unit here.
    Me.StandardDeviation.SetUnit(standardDeviationUnit, False)
  End Sub
#End Region

#Region "Public Properties"
  Public ReadOnly Property Max As TGSingle
    Get
      Return Me.Properties.ItemAsSingle(eProperty.Max)
    End Get
  End Property

  Public ReadOnly Property Min As TGSingle
    Get
      Return Me.Properties.ItemAsSingle(eProperty.Min)
    End Get
  End Property

  Public ReadOnly Property Mean As TGSingle
    Get
      Return Me.Properties.ItemAsSingle(eProperty.Mean)
    End Get
  End Property

  Public ReadOnly Property SampleSize As TGSingle
    Get
      Return Me.Properties.ItemAsSingle(eProperty.SampleSize)
    End Get
  End Property

  Public ReadOnly Property StandardDeviation As TGSingle
    Get
      Return Me.Properties.ItemAsSingle(eProperty.StandardDeviation)
    End Get
  End Property

  Public ReadOnly Property CoefficientOfVariation As TGSingle
    Get
      Return Me.Properties.ItemAsSingle(eProperty.CoefficientOfVariation)
    End Get
  End Property

  Public ReadOnly Property AcceptancePercentage As TGSingle
    Get
      Return Me.Properties.ItemAsSingle(eProperty.AcceptancePercentage)
    End Get
  End Property

  Public ReadOnly Property Variance As TGSingle
    Get
      Return Me.Properties.ItemAsSingle(eProperty.Variance)
    End Get
  End Property

  Public ReadOnly Property AcceptancePassed As TGBoolean
    Get
      Return Me.Properties.ItemAsBoolean(eProperty.AcceptancePassed)
    End Get
  End Property

  Public ReadOnly Property IncludeAcceptance As TGBoolean
    Get
      Return Me.Properties.ItemAsBoolean(eProperty.IncludeAcceptance)
    End Get
  End Property
#End Region

#Region "Friend Methods"
  ''' <summary>
  ''' Does nothing when the unit table has no entry for the data source, and Variance then keeps its
  ''' last value. Otherwise mean, min, max and standard deviation are converted, and Variance is
  ''' recomputed as the square of the converted standard deviation: a deviation of 2.5 gives 6.25.
  ''' </summary>
  Friend Sub SetUnits(ByVal aUnits As UnitInformation)
    Dim dataUnit As eUnit
    If aUnits.Units.TryGetValue(Me.DataSource, dataUnit) Then
      Me.Mean.SetUnit(dataUnit, True)
      Me.Min.SetUnit(dataUnit, True)
      Me.Max.SetUnit(dataUnit, True)
      Me.StandardDeviation.SetUnit(aUnits.Units(Me.StandardDeviationDataSource), True)
      ' Has to follow the StandardDeviation conversion so the squared value matches the unit just
      ' applied.
      Me.Variance.SetValue(CSng(Math.Pow(Me.StandardDeviation.GetValue(), 2)))
    End If
  End Sub
#End Region

#Region "Private Enums"
  ''' <summary>
  ''' None = 0 is not registered as an entry; the registered ids run from 1 to 10.
  ''' </summary>
  Private Enum eProperty
    None = 0
    Mean = 1
    StandardDeviation = 2
    CoefficientOfVariation = 3
    Min = 4
    Max = 5
    SampleSize = 6
    AcceptancePercentage = 7
    AcceptancePassed = 8
    IncludeAcceptance = 9
    Variance = 10
  End Enum
#End Region

End Class
