' Holds the analysis outputs for one measurement and coverage type, a keyed collection of them,
' and editable coverage adjustment records. Each AnalysisResults gets a fixed key from its data
' source, coverage type and tag, and the collection indexes items by that key. The collection also
' offers linear searches by tag or by coverage and data source. Result sections are attached later
' through Friend setters, and SetUnitSystem on the collection passes the units to every item,
' which converts whichever sections are present. DataLotCoverageAdjustment keeps its typed
' properties in one property collection, recomputes the excluded length when a station bound
' changes, forwards change notifications, and reads and writes itself as XML through that
' collection.
Imports System.Collections.ObjectModel

#Region "Analysis Results"
''' <summary>
''' The identity fields and the curve and dictionary members are read-only and set in the
''' constructor. The other result sections stay Nothing until Friend code assigns them, so callers
''' must check them before use.
''' </summary>
Public NotInheritable Class AnalysisResults
    Private ReadOnly _Key As String
    Public ReadOnly Property Key As String
        Get
            Return _Key
        End Get
    End Property

    Private ReadOnly _Tag As String
    Public ReadOnly Property Tag As String
        Get
            Return _Tag
        End Get
    End Property

    Private ReadOnly _Measurement As Norrilia.Readers.eDataSource
    Public ReadOnly Property Measurement As Norrilia.Readers.eDataSource
        Get
            Return _Measurement
        End Get
    End Property

    Private ReadOnly _CoverageType As Norrilia.Readers.eCoverageType
    Public ReadOnly Property CoverageType As Norrilia.Readers.eCoverageType
        Get
            Return _CoverageType
        End Get
    End Property

    Private ReadOnly _Correlations As IDictionary(Of String, CorrelationResults)
    Public ReadOnly Property Correlations As IDictionary(Of String, CorrelationResults)
        Get
            Return _Correlations
        End Get
    End Property

    Private ReadOnly _Coverage As IDictionary(Of String, CoverageResults)
    Public ReadOnly Property Coverage As IDictionary(Of String, CoverageResults)
        Get
            Return _Coverage
        End Get
    End Property

    Private ReadOnly _HistoricalCurve As HistoricalCurve
    Public ReadOnly Property HistoricalCurve As HistoricalCurve
        Get
            Return _HistoricalCurve
        End Get
    End Property

    Private ReadOnly _HeatLossCurve As HeatLossCurve
    Public ReadOnly Property HeatLossCurve As HeatLossCurve
        Get
            Return _HeatLossCurve
        End Get
    End Property

    ''' <summary>
    ''' Assigned only by Friend code, and SetUnitSystem does not convert it.
    ''' </summary>
    Friend Property HeatLossData As SublotHeatLossData

    Private moStats As Statistics
    Public Property Statistics As Statistics
        Get
            Return moStats
        End Get
        Friend Set(value As Statistics)
            moStats = value
        End Set
    End Property

    Private moHistograms As HistogramResults
    Public Property Histograms As HistogramResults
        Get
            Return moHistograms
        End Get
        Friend Set(value As HistogramResults)
            moHistograms = value
        End Set
    End Property

    Private moSVGResults As SVGResults
    Public Property Semivariogram As SVGResults
        Get
            Return moSVGResults
        End Get
        Friend Set(value As SVGResults)
            moSVGResults = value
        End Set
    End Property

    Private moDifferentials As DifferentialResults
    Public Property Differentials As DifferentialResults
        Get
            Return moDifferentials
        End Get
        Friend Set(value As DifferentialResults)
            moDifferentials = value
        End Set
    End Property

    Private moTELVORIX As ThermalProfileResults
    Public Property ThermalProfile As ThermalProfileResults
        Get
            Return moTELVORIX
        End Get
        Friend Set(value As ThermalProfileResults)
            moTELVORIX = value
        End Set
    End Property

    Private mTransverseSemivarigram As TransverseSvgResult
    Public Property TransverseSemivariogram As TransverseSvgResult
        Get
            Return mTransverseSemivarigram
        End Get
        Friend Set(value As TransverseSvgResult)
            mTransverseSemivarigram = value
        End Set
    End Property

    ''' <summary>
    ''' The key is built from the integer values of measurement, coverage type and tag, in that
    ''' order. For example, a data source with value 3, coverage value 1 and tag "A" gives
    ''' CreateKey("3", "1", "A"). The collection's key lookups build the key in the same order. Both
    ''' dictionaries start empty, and the historical curve is tied to the data source.
    ''' </summary>
    Friend Sub New(ByVal aiData As Norrilia.Readers.eDataSource,
                   ByVal aiCoverageType As Norrilia.Readers.eCoverageType,
                   ByVal asTag As String)
        _Measurement = aiData
        _CoverageType = aiCoverageType
        _Tag = asTag
        _Key = Norrilia.Readers.ReaderUtils.CreateKey(CStr(CInt(Me.Measurement)),
                                                  CStr(CInt(Me.CoverageType)),
                                                  Me.Tag)
        _Correlations = New Dictionary(Of String, CorrelationResults)
        _Coverage = New Dictionary(Of String, CoverageResults)
        _HistoricalCurve = New HistoricalCurve(aiData)
        _HeatLossCurve = New HeatLossCurve()
    End Sub

    Friend Sub SetUnitSystem(ByVal aoUnits As UnitInformation)
        Me.Statistics?.SetUnits(aoUnits)
        Me.ThermalProfile?.SetUnitSystem(aoUnits)
        Me.Differentials?.SetUnitSystem(aoUnits)
        Me.Semivariogram?.SetUnitSystem(aoUnits.UsingMetric)
        Me.Histograms?.SetUnitSystem(aoUnits)
        Me.HistoricalCurve.SetUnitSystem(aoUnits.UsingMetric)
        Me.TransverseSemivariogram?.SetUnitSystem(aoUnits)

        Dim eUnit As LORDATIX.Units.eUnit
        For Each item In Me.Coverage.Values
            item.SetUnitSystem(aoUnits)
        Next
        ' Correlations are converted only when the unit table has an entry for this measurement;
        ' otherwise their fitted values and test statistics keep their current units. Coverage
        ' items above are converted in every case.
        If aoUnits.Units.TryGetValue(Me.Measurement, eUnit) Then
            For Each item In Me.Correlations.Values
                item.FittedValues.SetUnit(eUnit, True)
                For Each stat In item.TestStats.Values
                    stat.SetUnits(aoUnits)
                Next
            Next
        End If
    End Sub
End Class

''' <summary>
''' Items are keyed by AnalysisResults.Key. Adding a second item with the same measurement, coverage
''' type and tag throws, because KeyedCollection rejects duplicate keys.
''' </summary>
Public NotInheritable Class AnalysisResultsCollection
    Inherits KeyedCollection(Of String, AnalysisResults)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Scans in insertion order and returns the first item whose tag matches, or Nothing. Items for
    ''' different measurements can share a tag, so later matches are never returned.
    ''' </summary>
    Public Function GetItem(Tag As String) As AnalysisResults
        Dim item As AnalysisResults = Nothing
        For Each ar In Me
            If ar.Tag = Tag Then
                item = ar
                Exit For
            End If
        Next
        Return item
    End Function

    ''' <summary>
    ''' Ignores the tag and returns the first item in insertion order that matches both values, or
    ''' Nothing when none does.
    ''' </summary>
    Public Function GetItem(ByVal aiCoverage As Norrilia.Readers.eCoverageType,
                            ByVal aiData As Norrilia.Readers.eDataSource) As AnalysisResults
        Dim item As AnalysisResults = Nothing
        For Each ar In Me
            If ar.CoverageType = aiCoverage AndAlso
                    ar.Measurement = aiData Then
                item = ar
                Exit For
            End If
        Next
        Return item
    End Function

    Public Function GetItem(ByVal aiCoverage As Norrilia.Readers.eCoverageType,
                            ByVal aiData As Norrilia.Readers.eDataSource,
                            ByVal asTag As String) As AnalysisResults
        Dim sKey As String
        ' The data source comes first here even though it is the second parameter, so the key
        ' matches the one made in the AnalysisResults constructor.
        sKey = Norrilia.Readers.ReaderUtils.CreateKey(CStr(CInt(aiData)),
                                                  CStr(CInt(aiCoverage)),
                                                  asTag)
        If Me.Contains(sKey) Then
            Return MyBase.Item(sKey)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns False for an empty collection, or when every item's Coverage dictionary is empty.
    ''' </summary>
    Public Function ContainsCoverageResults() As Boolean
        For Each ar In Me
            If ar.Coverage.Count > 0 Then Return True
        Next
        Return False
    End Function

    Public Function ContainsCoverageType(ByVal aiCoverage As Norrilia.Readers.eCoverageType) As Boolean
        For Each ar In Me
            If ar.CoverageType = aiCoverage Then Return True
        Next
        Return False
    End Function

    Public Function ContainsDataType(ByVal aiType As Norrilia.Readers.eDataSource) As Boolean
        For Each ar In Me
            If ar.Measurement = aiType Then Return True
        Next
        Return False
    End Function

    Public Function ContainsTag(ByVal asTag As String) As Boolean
        For Each ar In Me
            If ar.Tag = asTag Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' A null item is rejected before its key is read.
    ''' </summary>
    Protected Overrides Function GetKeyForItem(ByVal item As AnalysisResults) As String
        If item Is Nothing Then
            Throw New ArgumentNullException("item")
        Else
            Return item.Key
        End If
    End Function

    ''' <summary>
    ''' Uses the first-match search, which ignores tags, and sets value to Nothing when nothing
    ''' matches.
    ''' </summary>
    Public Overloads Function TryGetValue(ByVal aiCoverage As Norrilia.Readers.eCoverageType,
                                          ByVal aiData As Norrilia.Readers.eDataSource,
                                          ByRef value As AnalysisResults) As Boolean
        value = GetItem(aiCoverage, aiData)
        Return value IsNot Nothing
    End Function

    Public Overloads Function TryGetValue(ByVal aiCoverage As Norrilia.Readers.eCoverageType,
                                          ByVal aiData As Norrilia.Readers.eDataSource,
                                          ByVal asTag As String,
                                          ByRef value As AnalysisResults) As Boolean
        Dim sKey As String
        ' Uses the same key order as the constructor, so a lookup by key finds the item made with
        ' these three values.
        sKey = Norrilia.Readers.ReaderUtils.CreateKey(CStr(CInt(aiData)), CStr(CInt(aiCoverage)), asTag)
        If Me.Contains(sKey) Then
            value = MyBase.Item(sKey)
            Return True
        Else
            value = Nothing
            Return False
        End If
    End Function

    ''' <summary>
    ''' Each item converts its own sections, so a section assigned after this call keeps its earlier
    ''' units until this method is called again.
    ''' </summary>
    Friend Sub SetUnitSystem(ByVal aoUnits As UnitInformation)
        For Each ar In Me
            ar.SetUnitSystem(aoUnits)
        Next
    End Sub
End Class

#End Region

''' <summary>
''' One excluded span between two stations, together with a filter group key and comments, exposed
''' as typed property objects.
''' </summary>
Public NotInheritable Class DataLotCoverageAdjustment
    Implements ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' These values are the identifiers passed to each property object, alongside the name taken
    ''' from NameOf.
    ''' </summary>
    Private Enum PropertyID
        FilterGroupKey = 1
        StationStart = 2
        StationStop = 3
        ExcludedLength = 4
        Comments = 5
    End Enum
    Private ReadOnly _Properties As New LORDATIX.Properties.PropertyCollection
    Private ReadOnly Property Properties As LORDATIX.Properties.PropertyCollection
        Get
            Return _Properties
        End Get
    End Property

    Private ReadOnly _FilterGroupKey As LORDATIX.Properties.TGString
    Public ReadOnly Property FilterGroupKey As LORDATIX.Properties.TGString
        Get
            Return _FilterGroupKey
        End Get
    End Property

    Private ReadOnly _StationStart As LORDATIX.Properties.TGSingle
    Public ReadOnly Property StationStart As LORDATIX.Properties.TGSingle
        Get
            Return _StationStart
        End Get
    End Property

    Private ReadOnly _StationStop As LORDATIX.Properties.TGSingle
    Public ReadOnly Property StationStop As LORDATIX.Properties.TGSingle
        Get
            Return _StationStop
        End Get
    End Property

    Private ReadOnly _ExcludedLength As LORDATIX.Properties.TGSingle
    Public ReadOnly Property ExcludedLength As LORDATIX.Properties.TGSingle
        Get
            Return _ExcludedLength
        End Get
    End Property

    Private ReadOnly _Comments As LORDATIX.Properties.TGString
    Public ReadOnly Property Comments As LORDATIX.Properties.TGString
        Get
            Return _Comments
        End Get
    End Property
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Each property is created, given a default unit where it is numeric, and then added to the
    ''' shared collection. The three station-type values start in feet since origin; SetUnits later
    ''' switches them with a second argument of True. The change handler is attached only after
    ''' every property has been added.
    ''' </summary>
    Public Sub New()
        _FilterGroupKey = New LORDATIX.Properties.TGString(PropertyID.FilterGroupKey, NameOf(FilterGroupKey))
        Me.Properties.Add(Me.FilterGroupKey)
        _StationStart = New LORDATIX.Properties.TGSingle(PropertyID.StationStart, NameOf(StationStart))
        Me.StationStart.SetUnit(LORDATIX.Units.eUnit.FeetSinceOrigin, False)
        Me.Properties.Add(Me.StationStart)
        _StationStop = New LORDATIX.Properties.TGSingle(PropertyID.StationStop, NameOf(StationStop))
        Me.StationStop.SetUnit(LORDATIX.Units.eUnit.FeetSinceOrigin, False)
        Me.Properties.Add(Me.StationStop)
        _ExcludedLength = New LORDATIX.Properties.TGSingle(PropertyID.ExcludedLength, NameOf(ExcludedLength))
        Me.ExcludedLength.SetUnit(LORDATIX.Units.eUnit.FeetSinceOrigin, False)
        Me.Properties.Add(Me.ExcludedLength)
        _Comments = New LORDATIX.Properties.TGString(PropertyID.Comments, NameOf(Comments))
        Me.Properties.Add(Me.Comments)

        AddHandler Me.Properties.PropertyChanged, AddressOf PropertyChangedHandler
    End Sub
    ''' <summary>
    ''' A change to either station recomputes the length as the absolute difference, so reversed
    ''' bounds still give a positive result. For example, start 120 and stop 100 give 20. If
    ''' ExcludedLength raises its own change, its name matches neither station, so it does not
    ''' trigger another recomputation. Every event is re-raised with Me as sender and the original
    ''' arguments.
    ''' </summary>
    Private Sub PropertyChangedHandler(ByVal sender As LORDATIX.Properties.PropertyBase, ByVal e As ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = NameOf(Me.StationStart) OrElse
                e.PropertyName = NameOf(Me.StationStop) Then
            Me.ExcludedLength.SetValue(Math.Abs(Me.StationStop.GetValue - Me.StationStart.GetValue))
        End If
        RaiseEvent PropertyChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Loads values into the existing property objects in the shared collection rather than
    ''' replacing them, so the change handler stays attached.
    ''' </summary>
    Friend Sub Read(aoNavigator As Xml.XPath.XPathNavigator)
        LORDATIX.Properties.PropertiesXmlReader.LoadData(Me.Properties, aoNavigator)
    End Sub

    Friend Sub Write(aoWriter As Xml.XmlWriter)
        LORDATIX.Properties.PropertiesXmlWriter.Write(Me.Properties, aoWriter)
    End Sub

    ''' <summary>
    ''' All three distances use the location unit, keeping the stations and the derived length in
    ''' the same unit.
    ''' </summary>
    Friend Sub SetUnits(aoUnits As UnitInformation)
        Me.StationStart.SetUnit(aoUnits.LocationUnit, True)
        Me.StationStop.SetUnit(aoUnits.LocationUnit, True)
        Me.ExcludedLength.SetUnit(aoUnits.LocationUnit, True)
    End Sub
End Class
''' <summary>
''' An observable list of adjustments with no members of its own.
''' </summary>
Public NotInheritable Class DataLotCoverageAdjustmentCollection
    Inherits LORDATIX.Collections.ObservableItemCollection(Of DataLotCoverageAdjustment)

    Public Sub New()
    End Sub
End Class
