' Holds the temperature part of a specification. On top of the DataSpec base it owns three parts:
' differential threshold bands, differential pricing entries and a semivariogram target. The
' constructor gives the thresholds three default bands and subscribes to change events so that
' edits in the owned parts surface as PropertyChanged of this object. SetUnitSystem converts the
' base targets to this source's unit and the differential entries to the DeltaTemperature unit.
' Read and Write keep each part in its own child element after the base data, and Read rebuilds
' the parts from numbered SpecTarget properties when those elements are missing.
Imports Norrilia.Readers

Public Class DataSpecTemperature
    Inherits DataSpec

#Region " Fields "

    ''' <summary>
    ''' These three objects are created once in the constructor and never replaced. Read fills them
    ''' in place, so the handlers attached in the constructor stay connected.
    ''' </summary>
    Private _Semivariogram As SpecTargetSemivariogram
    Private _DifferentialThresholds As SpecThresholdCollection
    Private _DifferentialPricing As SpecPricingCollection

#End Region ' Fields

#Region " Properties "

    Public Overrides ReadOnly Property HasActiveTargets() As Boolean
        Get
            Return MyBase.HasActiveTargets
        End Get
    End Property

    Public ReadOnly Property Semivariogram() As SpecTargetSemivariogram
        Get
            Return _Semivariogram
        End Get
    End Property

    Public ReadOnly Property DifferentialThresholds() As SpecThresholdCollection
        Get
            Return _DifferentialThresholds
        End Get
    End Property

    Public ReadOnly Property DifferentialPricing() As SpecPricingCollection
        Get
            Return _DifferentialPricing
        End Get
    End Property

#End Region ' Properties

#Region " Events "

    ''' <summary>
    ''' Shared by every subscription in the constructor, it hands the child's event arguments
    ''' unchanged to the base OnPropertyChanged.
    ''' </summary>
    Private Sub ThresholdsChangedHandler(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        OnPropertyChanged(e)
    End Sub

#End Region ' Events

#Region " Methods/Functions "

    Friend Sub New()
        MyBase.New(eDataSource.Temperature, True)

        ' Default bands all use Greater in delta-temperature units: Severe above 50, Moderate
        ' above 25 and Low above 0. A difference of 30 passes the Moderate and Low tests but not
        ' Severe.
        _DifferentialThresholds = New SpecThresholdCollection(LORDATIX.Units.eUnit.DeltaTemperature)

        Dim loThreshold As New SpecThreshold()
        loThreshold.Color.SetValue(Drawing.Color.Firebrick)
        loThreshold.Comparison.SetValue(eComparison.Greater)
        loThreshold.Name.SetValue(Norrilia.Languages.Strings.Severe)
        loThreshold.Threshold.SetUnit(LORDATIX.Units.eUnit.DeltaTemperature, False)
        loThreshold.Threshold.SetValue(50)
        DifferentialThresholds.Add(loThreshold)

        loThreshold = New SpecThreshold()
        loThreshold.Color.SetValue(Drawing.Color.Orange)
        loThreshold.Comparison.SetValue(eComparison.Greater)
        loThreshold.Name.SetValue(Norrilia.Languages.Strings.Moderate)
        loThreshold.Threshold.SetUnit(LORDATIX.Units.eUnit.DeltaTemperature, False)
        loThreshold.Threshold.SetValue(25)
        DifferentialThresholds.Add(loThreshold)

        loThreshold = New SpecThreshold()
        loThreshold.Color.SetValue(Drawing.Color.OliveDrab)
        loThreshold.Comparison.SetValue(eComparison.Greater)
        loThreshold.Name.SetValue(Norrilia.Languages.Strings.Low)
        loThreshold.Threshold.SetUnit(LORDATIX.Units.eUnit.DeltaTemperature, False)
        loThreshold.Threshold.SetValue(0)
        DifferentialThresholds.Add(loThreshold)

        ' The handler is attached only after the defaults are added, so building them raises
        ' nothing from this object.
        AddHandler DifferentialThresholds.PropertyChanged, AddressOf ThresholdsChangedHandler

        _DifferentialPricing = New SpecPricingCollection(LORDATIX.Units.eUnit.DeltaTemperature)

        AddHandler DifferentialPricing.PropertyChanged, AddressOf ThresholdsChangedHandler

        _Semivariogram = New SpecTargetSemivariogram()

        ' Only TsiSpecification and TsiPricing of the semivariogram are subscribed here. Other
        ' changes inside Semivariogram are not forwarded by this class.
        AddHandler Semivariogram.TsiSpecification.PropertyChanged, AddressOf ThresholdsChangedHandler
        AddHandler Semivariogram.TsiPricing.PropertyChanged, AddressOf ThresholdsChangedHandler
    End Sub

    ''' <summary>
    ''' The base conversion runs first. Overall and QualityControl then take the unit mapped to this
    ''' spec's Key, while thresholds and pricing take the unit mapped to DeltaTemperature, the unit
    ''' they were built with.
    ''' </summary>
    Friend Overrides Sub SetUnitSystem(ByVal aoUnits As UnitInformation)
        MyBase.SetUnitSystem(aoUnits)
        Dim lenTargetUnit As LORDATIX.Units.eUnit = aoUnits.Units(Key)
        Overall.SetUnitSystem(lenTargetUnit)
        QualityControl.SetUnitSystem(lenTargetUnit)

        lenTargetUnit = aoUnits.Units(eDataSource.DeltaTemperature)
        For Each loThreshold As SpecThreshold In DifferentialThresholds
            loThreshold.Threshold.SetUnit(lenTargetUnit, True)
        Next loThreshold

        For Each loPricing As SpecPricing In DifferentialPricing
            loPricing.Threshold.SetUnit(lenTargetUnit, True)
        Next loPricing
    End Sub

    ''' <summary>
    ''' MyBase.Read runs first so the base targets are loaded before the differential parts.
    ''' </summary>
    Friend Overrides Sub Read(aoNavigator As Xml.XPath.XPathNavigator)
        Dim loChildNavigator As Xml.XPath.XPathNavigator = aoNavigator.SelectSingleNode("@Version")
        Dim liVersion As Integer = If(loChildNavigator IsNot Nothing, loChildNavigator.ValueAsInt, 0)

        MyBase.Read(aoNavigator)

        loChildNavigator = aoNavigator.SelectSingleNode("DifferentialThresholds")
        ' Without a DifferentialThresholds element the default bands are discarded and rebuilt
        ' from SpecTarget properties: IsEnabled comes from property 6, the Severe value from
        ' property 5 and the Moderate value from property 4.
        If loChildNavigator Is Nothing Then

            DifferentialThresholds.Clear()
            LORDATIX.Properties.PropertiesXmlReader.LoadData(DifferentialThresholds.IsEnabled, aoNavigator.SelectSingleNode("SpecTarget/Property[@ID=6]"))
            Dim loThreshold As SpecThreshold = New SpecThreshold()
            loThreshold.Color.SetValue(Drawing.Color.Firebrick)
            loThreshold.Comparison.SetValue(eComparison.Greater)
            loThreshold.Name.SetValue(Norrilia.Languages.Strings.Severe)
            LORDATIX.Properties.PropertiesXmlReader.LoadData(loThreshold.Threshold, aoNavigator.SelectSingleNode("SpecTarget/Property[@ID=5]"))
            DifferentialThresholds.Add(loThreshold)

            loThreshold = New SpecThreshold
            loThreshold.Color.SetValue(Drawing.Color.Orange)
            loThreshold.Comparison.SetValue(eComparison.Greater)
            loThreshold.Name.SetValue(Norrilia.Languages.Strings.Moderate)
            LORDATIX.Properties.PropertiesXmlReader.LoadData(loThreshold.Threshold, aoNavigator.SelectSingleNode("SpecTarget/Property[@ID=4]"))
            DifferentialThresholds.Add(loThreshold)

            loThreshold = New SpecThreshold
            loThreshold.Color.SetValue(Drawing.Color.OliveDrab)
            loThreshold.Comparison.SetValue(eComparison.Greater)
            loThreshold.Name.SetValue(Norrilia.Languages.Strings.Low)
            ' Low has no stored property, so it is fixed at 0 and takes the unit of First(), the
            ' Severe band just loaded.
            loThreshold.Threshold.SetUnit(DifferentialThresholds.First().Threshold.NumericInfo.Unit.ID, False)
            loThreshold.Threshold.SetValue(0)
            DifferentialThresholds.Add(loThreshold)
        Else
            ' The True argument matches the one Write passes for this collection.
            DifferentialThresholds.Read(loChildNavigator, True)
        End If

        loChildNavigator = aoNavigator.SelectSingleNode("DifferentialPricing")
        ' When no pricing element exists, the collection keeps what it already holds.
        If loChildNavigator IsNot Nothing Then DifferentialPricing.Read(loChildNavigator)


        loChildNavigator = aoNavigator.SelectSingleNode("Semivariogram")
        ' Without a Semivariogram element only TsiSpecification.IsEnabled is taken, from property
        ' 10, and all other semivariogram settings keep their constructed values.
        If loChildNavigator Is Nothing Then
            LORDATIX.Properties.PropertiesXmlReader.LoadData(Semivariogram.TsiSpecification.IsEnabled, aoNavigator.SelectSingleNode("SpecTarget/Property[@ID=10]"))
        Else
            Semivariogram.Read(loChildNavigator)
        End If
    End Sub

    ''' <summary>
    ''' All three child elements are always written, so data saved here takes the element branches
    ''' of Read rather than the SpecTarget fallback.
    ''' </summary>
    Friend Overrides Sub Write(ByVal aoWriter As Xml.XmlWriter)
        MyBase.Write(aoWriter)

        'DifferentialThresholds
        aoWriter.WriteStartElement("DifferentialThresholds")
        DifferentialThresholds.Write(aoWriter, True)
        aoWriter.WriteEndElement()

        'DifferentialPricing
        aoWriter.WriteStartElement("DifferentialPricing")
        DifferentialPricing.Write(aoWriter)
        aoWriter.WriteEndElement()

        'Semivariogram
        aoWriter.WriteStartElement("Semivariogram")
        Semivariogram.Write(aoWriter)
        aoWriter.WriteEndElement()
    End Sub

#End Region ' Methods/Functions

End Class
