' Holds the targets for one data source: an overall percentage range, an optional quality-control
' range, coverage thresholds and coverage pricing, all created and owned by the constructor. Each
' child's PropertyChanged is forwarded as this object's own event, so a listener on the spec hears
' any edit below it. SetUnitSystem applies units by key, and Read and Write load and save the
' children through an XPath navigator and an XmlWriter.
Imports LORDATIX.Collections

Imports Norrilia.Readers

''' <summary>Contains coverage and quality control targets for one device type.</summary>
Public Class DataSpec
    Implements LORDATIX.Collections.IKey(Of eDataSource), System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#Region " Members "
    Private _Key As eDataSource
    Private _Overall As SpecTargetRangePercent
    Private _QualityControl As SpecTargetRange

    Private _CoverageThresholds As SpecThresholdCollection
    Private _CoveragePricing As SpecPricingCollection
#End Region

#Region " Accessors "
    Public ReadOnly Property Key() As eDataSource Implements LORDATIX.Collections.IKey(Of eDataSource).Key
        Get
            Return _Key
        End Get
    End Property

    ''' <summary>Defines pass criteria used for target production.</summary>
    Public ReadOnly Property Overall() As SpecTargetRangePercent
        Get
            Return _Overall
        End Get
    End Property

    ''' <summary>Defines pass criteria used for target confirmation and site acceptance.</summary>
    Public ReadOnly Property QualityControl() As SpecTargetRange
        Get
            Return _QualityControl
        End Get
    End Property

    Public ReadOnly Property CoverageThresholds() As SpecThresholdCollection
        Get
            Return _CoverageThresholds
        End Get
    End Property

    Public ReadOnly Property CoveragePricing() As SpecPricingCollection
        Get
            Return _CoveragePricing
        End Get
    End Property

    Public Overridable ReadOnly Property HasActiveTargets() As Boolean
        Get
            ' QualityControl is Nothing when the spec was built without it; the null-conditional
            ' then yields an empty Boolean? that GetValueOrDefault turns into False, so only
            ' Overall decides.
            Return (Me.Overall.IsActive OrElse (Me.QualityControl?.IsActive).GetValueOrDefault)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' When abQualityControlAllowed is False, _QualityControl stays Nothing for the life of the
    ''' object, which is why every later use goes through ?. or a null check.
    ''' </summary>
    Friend Sub New(ByVal aiKey As eDataSource, ByVal abQualityControlAllowed As Boolean)
        _Key = aiKey
        _Overall = New SpecTargetRangePercent
        AddHandler Overall.PropertyChanged, AddressOf Me.PropertyChangedHandler
        If abQualityControlAllowed Then
            _QualityControl = New SpecTargetRange
            AddHandler QualityControl.PropertyChanged, AddressOf Me.PropertyChangedHandler
        End If
        _CoverageThresholds = New SpecThresholdCollection
        AddHandler CoverageThresholds.PropertyChanged, AddressOf Me.PropertyChangedHandler
        _CoveragePricing = New SpecPricingCollection
        AddHandler CoveragePricing.PropertyChanged, AddressOf Me.PropertyChangedHandler
    End Sub

    ''' <summary>
    ''' Re-raises the child's event from this object with Nothing as the arguments, so listeners get
    ''' no property name and must accept a null e.
    ''' </summary>
    Private Sub PropertyChangedHandler(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Me.OnPropertyChanged(Nothing)
    End Sub

    Protected Sub OnPropertyChanged(ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub

    ''' <summary>Defines the unit system to be used for each target.</summary>
    Friend Overridable Sub SetUnitSystem(ByVal aoUnits As UnitInformation)
        Dim eUnit As LORDATIX.Units.eUnit

        ' A data source missing from the unit table leaves the targets in their current units;
        ' thresholds and pricing are never given a unit here.
        If aoUnits.Units.TryGetValue(Me.Key, eUnit) Then
            Me.Overall.SetUnitSystem(eUnit)
            Me.QualityControl?.SetUnitSystem(eUnit)
        End If
    End Sub

    Friend Overridable Sub Read(ByVal aoNavigator As System.Xml.XPath.XPathNavigator)
        Dim oSpecTargetNav As System.Xml.XPath.XPathNavigator

        ' Two layouts are accepted: separate Overall, QualityControl, CoverageThresholds and
        ' CoveragePricing nodes, or a single SpecTarget node holding both the overall and
        ' quality-control properties.
        oSpecTargetNav = aoNavigator.SelectSingleNode("SpecTarget")
        If oSpecTargetNav Is Nothing Then
            'Load in each individually

            Me.Overall.Read(aoNavigator.SelectSingleNode("Overall"))
            ' Overall is enabled after its read in this layout; the SpecTarget branch does not set
            ' it.
            Me.Overall.IsEnabled.SetValue(True)

            Me.QualityControl?.Read(aoNavigator.SelectSingleNode("QualityControl"))

            Me.CoverageThresholds.Read(aoNavigator.SelectSingleNode("CoverageThresholds"), True)

            Me.CoveragePricing.Read(aoNavigator.SelectSingleNode("CoveragePricing"))
        Else
            ' In the single-node layout Overall reads the SpecTarget node itself, while thresholds
            ' and pricing are not read and keep their current contents.
            Me.Overall.Read(oSpecTargetNav)

            If Me.QualityControl IsNot Nothing Then
                ' The quality-control values are picked one by one from SpecTarget Property
                ' elements selected by their ID attribute.
                LORDATIX.Properties.PropertiesXmlReader.LoadData(Me.QualityControl.MinComparison, aoNavigator.SelectSingleNode("SpecTarget/Property[@ID=19]"))
                LORDATIX.Properties.PropertiesXmlReader.LoadData(Me.QualityControl.MinValue, aoNavigator.SelectSingleNode("SpecTarget/Property[@ID=20]"))
                LORDATIX.Properties.PropertiesXmlReader.LoadData(Me.QualityControl.MaxComparison, aoNavigator.SelectSingleNode("SpecTarget/Property[@ID=21]"))
                LORDATIX.Properties.PropertiesXmlReader.LoadData(Me.QualityControl.MaxValue, aoNavigator.SelectSingleNode("SpecTarget/Property[@ID=22]"))
                LORDATIX.Properties.PropertiesXmlReader.LoadData(Me.QualityControl.IsEnabled, aoNavigator.SelectSingleNode("SpecTarget/Property[@ID=24]"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the four sections in a fixed order, each wrapped in an element named as Read selects
    ''' it in its separate-node layout.
    ''' </summary>
    Friend Overridable Sub Write(ByVal aoWriter As System.Xml.XmlWriter)
        'Save coverage targets
        aoWriter.WriteStartElement("Overall")
        Me.Overall.Write(aoWriter)
        aoWriter.WriteEndElement()

        'Save Quality Control
        aoWriter.WriteStartElement("QualityControl")
        ' The QualityControl element is written even without a quality-control target and then
        ' stays empty.
        Me.QualityControl?.Write(aoWriter)
        aoWriter.WriteEndElement()

        aoWriter.WriteStartElement("CoverageThresholds")
        Me.CoverageThresholds?.Write(aoWriter, True)
        aoWriter.WriteEndElement()

        aoWriter.WriteStartElement("CoveragePricing")
        Me.CoveragePricing?.Write(aoWriter)
        aoWriter.WriteEndElement()
    End Sub
End Class
