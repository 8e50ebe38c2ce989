Imports System.Xml
Imports System.Xml.XPath
Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports Norrilia.Languages

Public Class SpecTargetSemivariogram
  Inherits SpecTarget

  Private _StdDevSevereStart As SpecThreshold
  Private _StdDevModerateStart As SpecThreshold
  Private _StdDevSpecification As SpecThresholdCollection
  Private _TsvSevereStart As SpecThreshold
  Private _TsvModerateStart As SpecThreshold
  Private _TsvSpecification As SpecThresholdCollection
  Private _TsiSpecification As SpecThresholdCollection
  Private _TsiPricing As SpecPricingCollection

  ''' <summary>
  ''' A reference pointer to the beginning of the std dev specification to make it the only possible starting point. 
  ''' </summary>
  Friend ReadOnly Property StdDevSevereStart As SpecThreshold
    Get
      Return _StdDevSevereStart
    End Get
  End Property

  ''' <summary>
  ''' A reference pointer to the lowest tier before code red of the std dev specification to make it the only possible starting point. 
  ''' </summary>
  Friend ReadOnly Property StdDevModerateStart As SpecThreshold
    Get
      Return _StdDevModerateStart
    End Get
  End Property

  Public ReadOnly Property StdDevSpecification As SpecThresholdCollection
    Get
      Return _StdDevSpecification
    End Get
  End Property

  ''' <summary>
  ''' A reference pointer to the beginning of the tsv tolerance specification to make it the only possible starting point. 
  ''' </summary>
  Friend ReadOnly Property TsvSevereStart As SpecThreshold
    Get
      Return _TsvSevereStart
    End Get
  End Property

  ''' <summary>
  ''' A reference pointer to the lowest tier before code red of the tsv tolerance specification to make it the only possible starting point. 
  ''' </summary>
  Friend ReadOnly Property TsvModerateStart As SpecThreshold
    Get
      Return _TsvModerateStart
    End Get
  End Property

  Public ReadOnly Property TsvSpecification As SpecThresholdCollection
    Get
      Return _TsvSpecification
    End Get
  End Property
  Public ReadOnly Property TsiSpecification As SpecThresholdCollection
    Get
      Return _TsiSpecification
    End Get
  End Property
  Public ReadOnly Property TsiPricing As SpecPricingCollection
    Get
      Return _TsiPricing
    End Get
  End Property

  ''' <summary>
  ''' Active state follows only the TSI specification's enabled flag, not StdDev, TSV or pricing.
  ''' </summary>
  Public Overrides ReadOnly Property IsActive As Boolean
    Get
      Return TsiSpecification.IsEnabled.GetValue
    End Get
  End Property

  ''' <summary>
  ''' Builds the default bands. Each Add re-sorts and rebuilds the lookup cache, so the insertion
  ''' order here does not decide band order.
  ''' </summary>
  Public Sub New()
    _StdDevSpecification = New SpecThresholdCollection()
    Me.StdDevSpecification.IsEnabled.SetValue(True)
    'Define the specification
    Dim loThreshold As SpecThreshold = New SpecThreshold
    loThreshold.Comparison.SetValue(Readers.eComparison.EqGt)
    loThreshold.Name.SetValue(Strings.Severe)
    loThreshold.Threshold.SetValue(9.0)
    loThreshold.Threshold.SetUnit(eUnit.DEFAULT_VELOCITY, False)
    StdDevSpecification.Add(loThreshold)
    ' Kept so SetUnitSystem can change this item's unit after construction.
    _StdDevSevereStart = loThreshold
    'Define the specification
    loThreshold = New SpecThreshold
    loThreshold.Comparison.SetValue(Readers.eComparison.EqGt)
    loThreshold.Name.SetValue(Strings.Moderate)
    loThreshold.Threshold.SetValue(4.5)
    loThreshold.Threshold.SetUnit(eUnit.DEFAULT_VELOCITY, False)
    StdDevSpecification.Add(loThreshold)
    _StdDevModerateStart = loThreshold
    'Define the specification
    loThreshold = New SpecThreshold
    loThreshold.Comparison.SetValue(Readers.eComparison.EqGt)
    loThreshold.Name.SetValue(Strings.Low)
    loThreshold.Threshold.SetValue(0)
    loThreshold.Threshold.SetUnit(eUnit.DEFAULT_VELOCITY, False)
    ' With all three at EqGt the bands are Low from 0 to below 4.5, Moderate from 4.5 to below 9,
    ' and Severe at 9 or more.
    StdDevSpecification.Add(loThreshold)

    _TsvSpecification = New SpecThresholdCollection()
    Me.TsvSpecification.IsEnabled.SetValue(True)
    'Define the specification
    loThreshold = New SpecThreshold
    loThreshold.Comparison.SetValue(Readers.eComparison.EqGt)
    loThreshold.Name.SetValue(Strings.Severe)
    loThreshold.Threshold.SetValue(25.0)
    ' TSV thresholds get no unit, so this collection keeps its constructor unit.
    TsvSpecification.Add(loThreshold)
    _TsvSevereStart = loThreshold
    'Define the specification
    loThreshold = New SpecThreshold
    loThreshold.Comparison.SetValue(Readers.eComparison.EqGt)
    loThreshold.Name.SetValue(Strings.Moderate)
    loThreshold.Threshold.SetValue(10.0)
    TsvSpecification.Add(loThreshold)
    _TsvModerateStart = loThreshold
    'Define the specification
    loThreshold = New SpecThreshold
    loThreshold.Comparison.SetValue(Readers.eComparison.EqGt)
    loThreshold.Name.SetValue(Strings.Low)
    loThreshold.Threshold.SetValue(0.0)
    TsvSpecification.Add(loThreshold)

    _TsiSpecification = New SpecThresholdCollection()
    loThreshold = New SpecThreshold
    loThreshold.Color.SetValue(System.Drawing.Color.Firebrick)
    loThreshold.Comparison.SetValue(Readers.eComparison.EqGt)
    loThreshold.Name.SetValue(Strings.Severe)
    ' Example: 55 falls in 50 to below 70 and is ModerateHigh, while exactly 70 is Severe because
    ' the comparison is EqGt.
    loThreshold.Threshold.SetValue(70)
    TsiSpecification.Add(loThreshold)

    'Define the specification
    loThreshold = New SpecThreshold
    loThreshold.Color.SetValue(System.Drawing.Color.DarkSalmon)
    loThreshold.Comparison.SetValue(Readers.eComparison.EqGt)
    loThreshold.Name.SetValue(Strings.ModerateHigh)
    loThreshold.Threshold.SetValue(50)
    TsiSpecification.Add(loThreshold)

    'Define the specification
    loThreshold = New SpecThreshold
    loThreshold.Color.SetValue(System.Drawing.Color.FromArgb(143, 188, 143))
    loThreshold.Comparison.SetValue(Readers.eComparison.EqGt)
    loThreshold.Name.SetValue(Strings.ModerateLow)
    loThreshold.Threshold.SetValue(30)
    TsiSpecification.Add(loThreshold)

    'Define the specification
    loThreshold = New SpecThreshold
    loThreshold.Color.SetValue(System.Drawing.Color.OliveDrab)
    loThreshold.Comparison.SetValue(Readers.eComparison.EqGt)
    loThreshold.Name.SetValue(Strings.Low)
    loThreshold.Threshold.SetValue(0)
    TsiSpecification.Add(loThreshold)

    Me.TsiSpecification.IsEnabled.SetValue(True)

    _TsiPricing = New SpecPricingCollection()
    Dim loPricing As SpecPricing
    loPricing = New SpecPricing
    loPricing.Comparison.SetValue(Readers.eComparison.EqGt)
    loPricing.Threshold.SetValue(0)
    TsiPricing.Add(loPricing)

    loPricing = New SpecPricing
    loPricing.Comparison.SetValue(Readers.eComparison.EqGt)
    ' Only the middle tier, starting at 10, is marked linear.
    loPricing.IsLinear.SetValue(True)
    loPricing.Threshold.SetValue(10)
    TsiPricing.Add(loPricing)

    loPricing = New SpecPricing
    loPricing.Comparison.SetValue(Readers.eComparison.EqGt)
    loPricing.Threshold.SetValue(90)
    TsiPricing.Add(loPricing)

    ' Pricing starts disabled while the TSI bands start enabled.
    Me.TsiPricing.IsEnabled.SetValue(False)

  End Sub

  ''' <summary>
  ''' Set the unit system
  ''' </summary>
  Friend Sub SetUnitSystem(ByVal aoUnits As UnitInformation)
    Dim loUnit As eUnit
    ' Both StdDev start thresholds hold a temperature spread, so they take the DeltaTemperature
    ' unit and their values are converted to it.
    loUnit = aoUnits.Units(Readers.eDataSource.DeltaTemperature)
    'Update units.
    StdDevModerateStart.Threshold.SetUnit(loUnit, True)
    StdDevSevereStart.Threshold.SetUnit(loUnit, True)
  End Sub

  Public Overrides Function CreateSummary() As String
    ' No summary text is produced for this target.
    Return String.Empty
  End Function

  ''' <summary>
  ''' A missing TsiSpecification node is ignored and the defaults stay. Only the enabled flag is
  ''' read, not the bands.
  ''' </summary>
  Friend Overrides Sub Read(aoNavigator As XPathNavigator)
    MyBase.Read(aoNavigator)
    TsiSpecification.Read(aoNavigator.SelectSingleNode("TsiSpecification"), False)
    TsiPricing.Read(aoNavigator.SelectSingleNode("TsiPricing"))

  End Sub

  ''' <summary>
  ''' Only TSI settings are written here: the specification's enabled flag without its bands, and
  ''' the pricing. StdDev and TSV are not written here.
  ''' </summary>
  Friend Overrides Sub Write(aoWriter As XmlWriter)
    MyBase.Write(aoWriter)
    'Write the threshold specifications.
    aoWriter.WriteStartElement("TsiSpecification")
    TsiSpecification.Write(aoWriter, False)
    aoWriter.WriteEndElement()
    'Write the pricing function.
    aoWriter.WriteStartElement("TsiPricing")
    TsiPricing.Write(aoWriter)
    aoWriter.WriteEndElement()
  End Sub

End Class
