' ReportSettings holds the options for one report type in a PropertyCollection keyed by a private
' enum: a logo path string, two array settings and fourteen boolean flags. Change notifications
' from that collection are passed on through the class's own typed PropertyChanged event. Read
' takes the report type from a "key" attribute and then loads the values, and Write produces the
' matching element. ReportSettingsCollection keys these objects by report type, reads each child
' element into the item that already holds the same key, and writes every item under one root
' element.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Xml.XPath
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.Properties
Imports Norrilia.Readers

Partial Public NotInheritable Class ReportSettings
    Implements IKey(Of eReportType)
    Implements ITypedNotifyPropertyChanged(Of ReportSettings)

#Region " Events  "

    ''' <summary>
    ''' Raised only by NotifyPropertyChanged, with the name of the inner setting that changed, so
    ''' listeners see this object as sender rather than the individual setting.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As ReportSettings, ByVal e As PropertyChangedEventArgs) Implements ITypedNotifyPropertyChanged(Of ReportSettings).PropertyChanged

#End Region 'Events

#Region " Fields  "

    ''' <summary>
    ''' Report type this instance describes; it also serves as the key when the object sits in a
    ''' ReportSettingsCollection.
    ''' </summary>
    Private mKey As eReportType
    ''' <summary>
    ''' Created in the parameterless constructor, which every constructor runs, so the getters below
    ''' never find it empty after construction.
    ''' </summary>
    Private _Properties As PropertyCollection

#End Region 'Fields

#Region " Enums  "

    ''' <summary>
    ''' These values act as IDs in the collection and do not follow registration order. Each boolean
    ''' setting is registered under its member's ToString() text, so renaming a member changes that
    ''' setting's name.
    ''' </summary>
    Private Enum eProperty
        IncludeLogo = 1
        LogoPath = 2
        Coverages = 3
        Measurements = 4
        IncludeOverall = 5
        IncludeSublotSummary = 6
        IncludeSublotDetails = 7
        IncludePaverStops = 8
        IncludeThermalMap = 9
        IncludeCoverage = 10
        IncludeSignature = 11
        ImportedFiles = 12
        FilterGroupsDetails = 13
        SublotsDetails = 14
        AnalysisSetupDetails = 15
        QualityControlCharts = 16
        ImportedFilesDetails = 17
    End Enum

#End Region 'Enums

#Region " Properties  "

    Public Property Key() As eReportType Implements IKey(Of eReportType).Key
        Get
            Return mKey
        End Get
        Private Set(ByVal value As eReportType)
            mKey = value
        End Set
    End Property

    Private Property Properties() As PropertyCollection
        Get
            Return _Properties
        End Get
        Set(ByVal value As PropertyCollection)
            _Properties = value
        End Set
    End Property

    Public ReadOnly Property LogoPath() As TGString
        Get
            ' Looks up the string setting by its ID, not by position.
            Return Properties.ItemAsString(eProperty.LogoPath)
        End Get
    End Property

    Public ReadOnly Property Coverages() As CoverageTypeArray
        Get
            ' The constructor registers a CoverageTypeArray under this ID, so the cast matches
            ' what was added.
            Return CType(Properties(eProperty.Coverages), CoverageTypeArray)
        End Get
    End Property

    Public ReadOnly Property Measurements() As MeasurementArray
        Get
            Return CType(Properties(eProperty.Measurements), MeasurementArray)
        End Get
    End Property

    Public ReadOnly Property IncludeLogo() As LORDATIX.Properties.TGBoolean
        Get
            ' Returns the TGBoolean setting object itself, not a plain Boolean.
            Return Properties.ItemAsBoolean(eProperty.IncludeLogo)
        End Get
    End Property

    Public ReadOnly Property IncludeOverall() As LORDATIX.Properties.TGBoolean
        Get
            Return Properties.ItemAsBoolean(eProperty.IncludeOverall)
        End Get
    End Property

    Public ReadOnly Property IncludeSublotSummary() As LORDATIX.Properties.TGBoolean
        Get
            Return Properties.ItemAsBoolean(eProperty.IncludeSublotSummary)
        End Get
    End Property

    Public ReadOnly Property IncludeSublotDetails() As LORDATIX.Properties.TGBoolean
        Get
            Return Properties.ItemAsBoolean(eProperty.IncludeSublotDetails)
        End Get
    End Property

    Public ReadOnly Property IncludePaverStops() As LORDATIX.Properties.TGBoolean
        Get
            Return Properties.ItemAsBoolean(eProperty.IncludePaverStops)
        End Get
    End Property

    Public ReadOnly Property IncludeThermalMap() As LORDATIX.Properties.TGBoolean
        Get
            Return Properties.ItemAsBoolean(eProperty.IncludeThermalMap)
        End Get
    End Property

    Public ReadOnly Property IncludeCoverage() As LORDATIX.Properties.TGBoolean
        Get
            Return Properties.ItemAsBoolean(eProperty.IncludeCoverage)
        End Get
    End Property

    Public ReadOnly Property IncludeSignature() As LORDATIX.Properties.TGBoolean
        Get
            Return Properties.ItemAsBoolean(eProperty.IncludeSignature)
        End Get
    End Property

    Public ReadOnly Property ImportedFiles() As LORDATIX.Properties.TGBoolean
        Get
            Return Properties.ItemAsBoolean(eProperty.ImportedFiles)
        End Get
    End Property

    Public ReadOnly Property ImportedFilesDetails() As LORDATIX.Properties.TGBoolean
        Get
            Return Properties.ItemAsBoolean(eProperty.ImportedFilesDetails)
        End Get
    End Property

    Public ReadOnly Property FilterGroupsDetails() As LORDATIX.Properties.TGBoolean
        Get
            Return Properties.ItemAsBoolean(eProperty.FilterGroupsDetails)
        End Get
    End Property

    Public ReadOnly Property SublotsDetails() As LORDATIX.Properties.TGBoolean
        Get
            Return Properties.ItemAsBoolean(eProperty.SublotsDetails)
        End Get
    End Property

    Public ReadOnly Property AnalysisSetupDetails() As LORDATIX.Properties.TGBoolean
        Get
            Return Properties.ItemAsBoolean(eProperty.AnalysisSetupDetails)
        End Get
    End Property

    Public ReadOnly Property QualityControlCharts() As LORDATIX.Properties.TGBoolean
        Get
            Return Properties.ItemAsBoolean(eProperty.QualityControlCharts)
        End Get
    End Property

#End Region 'Properties

#Region " Methods  "

    ''' <summary>
    ''' CallerMemberName supplies the caller's name when no argument is given; the handler below
    ''' always passes the inner setting's name explicitly.
    ''' </summary>
    Private Sub NotifyPropertyChanged(<System.Runtime.CompilerServices.CallerMemberName()> Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Relays a change inside the collection as a change on this object, keeping the setting's
    ''' name.
    ''' </summary>
    Private Sub Properties_PropertyChanged(ByVal sender As PropertyBase, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        NotifyPropertyChanged(e.PropertyName)
    End Sub

    ''' <summary>
    ''' Key has a private setter, so this constructor and Read are the only places shown that
    ''' assign it.
    ''' </summary>
    ''' <summary>
    ''' Registers every setting; the report type comes from the typed constructor or from Read.
    ''' </summary>
    Public Sub New()
        _Properties = New PropertyCollection
        Properties.Add(eProperty.LogoPath, "LogoPath", eDataType.String)
        Properties.Add(New CoverageTypeArray(eProperty.Coverages, "Coverages"))
        Properties.Add(New MeasurementArray(eProperty.Measurements, "Measurements"))
        ' Fourteen flags, which together with the three settings added above cover all seventeen
        ' enum members.
        For Each liID In {eProperty.IncludeLogo, eProperty.IncludeOverall, eProperty.IncludeSublotSummary, eProperty.IncludeSublotDetails,
                          eProperty.IncludePaverStops, eProperty.IncludeThermalMap, eProperty.IncludeCoverage, eProperty.IncludeSignature,
                          eProperty.ImportedFiles, eProperty.FilterGroupsDetails, eProperty.SublotsDetails, eProperty.AnalysisSetupDetails,
                          eProperty.QualityControlCharts, eProperty.ImportedFilesDetails}
            Properties.Add(liID, liID.ToString(), eDataType.Boolean)
        Next
        ' Hooked only after every setting is added, so registering the settings raises nothing
        ' through this object.
        AddHandler Properties.PropertyChanged, AddressOf Properties_PropertyChanged
    End Sub

    Public Sub New(ByVal aiType As eReportType)
        ' Chains to the parameterless constructor so the collection exists before the key is set.
        Me.New()
        Key = aiType
    End Sub

    Public Sub Read(ByVal aoNavigator As XPathNavigator)

        If aoNavigator Is Nothing Then
            Throw New ArgumentNullException("aoNavigator")
        End If

        ' The attribute holds integer text, and CType converts it numerically; for example "3"
        ' becomes report type 3. A missing attribute gives Nothing here and fails on .Value, while
        ' non-numeric text fails in the conversion.
        Key = CType(aoNavigator.SelectSingleNode("@key").Value, eReportType)

        ' The key is set before the values load, so it does not depend on anything the loader
        ' does.
        PropertiesXmlReader.LoadData(Properties, aoNavigator)
    End Sub

    Friend Sub Write(ByVal aoWriter As Xml.XmlWriter)
        aoWriter.WriteStartElement("ReportSettings")
        ' Writes the numeric enum value with the invariant culture, so the text reads back through
        ' the numeric conversion in Read.
        aoWriter.WriteAttributeString("key", Convert.ToInt32(Key).ToString(CultureInfo.InvariantCulture))
        PropertiesXmlWriter.Write(Properties, aoWriter)

        aoWriter.WriteEndElement()
    End Sub

#End Region 'Methods

End Class

''' <summary>
''' Keyed by each item's report type through IKey.
''' </summary>
Public NotInheritable Class ReportSettingsCollection
    Inherits ObservableKeyedCollection(Of eReportType, ReportSettings)

#Region " Methods  "

    Public Sub Read(ByVal aoNavigator As XPathNavigator)
        If aoNavigator IsNot Nothing Then
            ' Every child element is treated as one report setting, whatever its element name.
            For Each loNav As XPathNavigator In aoNavigator.SelectChildren(Xml.XPath.XPathNodeType.Element)
                Dim msSetting As eReportType = CType(loNav.SelectSingleNode("@key").Value, eReportType)

                ' Updates the instance already held for that key instead of adding a new one, so
                ' the collection must already contain a setting for every key in the input.
                Me.Item(msSetting).Read(loNav)
            Next loNav
        End If
    End Sub

    Friend Sub Write(ByVal aoWriter As Xml.XmlWriter)
        aoWriter.WriteStartElement("ReportSettingsCollection")
        ' Read does not check this version attribute.
        aoWriter.WriteAttributeString("Version", "1")
        ' Items are written in the collection's own order, each as one child element.
        For Each loItem As ReportSettings In Me
            loItem.Write(aoWriter)
        Next
        aoWriter.WriteEndElement()
    End Sub

#End Region 'Methods

End Class
