' Holds the output of a semivariogram calculation: measured lag distances and semivariogram
' values, the fitted curve with its coefficients, and scalar range, variance, vertical scale and
' sampling error. All of these live in one private property collection keyed by eProperty and
' named after the enum members. Only the two lag-distance arrays and Range are given distance
' units in the constructor. SetUnitSystem hands the metric flag to the whole collection in one
' call.
Imports LORDATIX.Properties
Imports LORDATIX.Units

'SVG - Semivariogram
Public NotInheritable Class SVGResults
  Private ReadOnly Property Properties As New PropertyCollection

#Region "Public Properties"
  Public ReadOnly Property LagDistances As TGDoubleArray
    Get
      Return Properties.ItemAsDoubleArray(eProperty.LagDistances)
    End Get
  End Property

  Public ReadOnly Property SVGValues As TGDoubleArray
    Get
      Return Properties.ItemAsDoubleArray(eProperty.SVGValues)
    End Get
  End Property

  Public ReadOnly Property FittedCoefficients As TGDoubleArray
    Get
      Return Properties.ItemAsDoubleArray(eProperty.FittedCoefficients)
    End Get
  End Property

  Public ReadOnly Property FittedLagDistances As TGDoubleArray
    Get
      Return Properties.ItemAsDoubleArray(eProperty.FittedLagDistances)
    End Get
  End Property

  Public ReadOnly Property FittedSVGValues As TGDoubleArray
    Get
      Return Properties.ItemAsDoubleArray(eProperty.FittedSVGValues)
    End Get
  End Property

  Public ReadOnly Property Range As TGSingle
    Get
      Return Properties.ItemAsSingle(eProperty.Range)
    End Get
  End Property

  Public ReadOnly Property Variance As TGSingle
    Get
      Return Properties.ItemAsSingle(eProperty.Variance)
    End Get
  End Property

  Public ReadOnly Property VerticalScale As TGSingle
    Get
      Return Properties.ItemAsSingle(eProperty.VerticalScale)
    End Get
  End Property

  'could also use Lag Distance * SVGValue
  Public ReadOnly Property SamplingError As TGSingle
    Get
      Return Properties.ItemAsSingle(eProperty.SamplingError)
    End Get
  End Property
#End Region

#Region "Constructors"
  Friend Sub New()
    ' Each entry is registered with its enum member name as text, for example "LagDistances", so
    ' entry names stay aligned with the ids.
    Properties.Add(eProperty.FittedCoefficients, eProperty.FittedCoefficients.ToString, eDataType.tdgDoubleArray)
    Properties.Add(eProperty.FittedLagDistances, eProperty.FittedLagDistances.ToString, eDataType.tdgDoubleArray)
    Properties.Add(eProperty.FittedSVGValues, eProperty.FittedSVGValues.ToString, eDataType.tdgDoubleArray)
    Properties.Add(eProperty.LagDistances, eProperty.LagDistances.ToString, eDataType.tdgDoubleArray)
    Properties.Add(eProperty.SVGValues, eProperty.SVGValues.ToString, eDataType.tdgDoubleArray)
    Properties.Add(eProperty.Range, eProperty.Range.ToString, eDataType.tdgSingle)
    Properties.Add(eProperty.SamplingError, eProperty.SamplingError.ToString, eDataType.tdgSingle)
    Properties.Add(eProperty.Variance, eProperty.Variance.ToString, eDataType.tdgSingle)
    Properties.Add(eProperty.VerticalScale, eProperty.VerticalScale.ToString, eDataType.tdgSingle)

    'Giving the unitsystem when using a numeric info with two units
    FittedLagDistances.NumericInfo.InitializeUnits(eUnit.FIRST_DISTANCE, eUnit.FEET, eUnit.FIRST_DISTANCE)
    ' LagDistances and Range take the same unit triple as FittedLagDistances, so measured lags,
    ' fitted lags and the range change units together and stay comparable.
    LagDistances.NumericInfo.InitializeUnits(eUnit.FIRST_DISTANCE, eUnit.FEET, eUnit.FIRST_DISTANCE)
    Range.NumericInfo.InitializeUnits(eUnit.FIRST_DISTANCE, eUnit.FEET, eUnit.FIRST_DISTANCE)
  End Sub
#End Region

#Region "Friend Methods"
  Friend Sub SetUnitSystem(abMetric As Boolean)
    ' One call covers every entry, including the three distance entries given units in the
    ' constructor.
    Properties.SetUnitSystem(abMetric)
  End Sub
#End Region

#Region "Private Enums"
  ''' <summary>
  ''' Ids start at 1; the constructor uses ToString on each member as the entry name, so renaming a
  ''' member also renames its entry.
  ''' </summary>
  Private Enum eProperty
    LagDistances = 1
    SVGValues = 2
    FittedCoefficients = 3
    FittedLagDistances = 4
    FittedSVGValues = 5
    Range = 6
    Variance = 7
    VerticalScale = 8
    SamplingError = 9
  End Enum
#End Region

End Class
