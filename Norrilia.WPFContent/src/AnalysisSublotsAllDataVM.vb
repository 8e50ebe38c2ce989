' Shows compaction analysis results for sublots on a map and in a table. Update takes a Sublots
' result and stores it. It points every child map at the result's data view, works out axis ranges
' for the compaction curves, and rebuilds the detail DataTable along with the list of ICMV sources
' that have columns. CreateMapShapes must run after Update, because it reads SublotResults and
' SourceTable to build one tooltip polygon per sublot in the static layer. Setting
' CurrentSublotKey, or finishing CreateMapShapes, copies the matching polygon into the dynamic
' layer with the selected outline and centres the map on it.
Imports Telerik.Windows.Controls.Map
Imports LORDATIX.UI.Win

Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.Reports

Public NotInheritable Class AnalysisSublotsAllDataVM
    Inherits ContentVM
    Implements IDisposable

    Private disposedValue As Boolean
    Private ReadOnly _MapVM As MapParentVM
    Private ReadOnly _CurrentProject As Project
    Private ReadOnly _CurrentMachineProject As MachineProject

    ''' <summary>
    ''' The two fills differ only in stroke colour. Both use a black fill with alpha 1 of 255, so
    ''' the interior is almost invisible.
    ''' </summary>
    Private ReadOnly _UnselectedFill As MapShapeFill
    Private ReadOnly _SelectedFill As MapShapeFill
    Private _SourceTable As DataTable

    ''' <summary>
    ''' Holds one min/max pair per ICMV source that has a compaction analysis. Update clears it and
    ''' refills it.
    ''' </summary>
    Private ReadOnly _CompactionCurvesIcmvRange As Dictionary(Of eDataSource, Tuple(Of Double, Double))
    Private _CompactionCurvesTemperatureRange As Tuple(Of Double, Double)
    Private _CompactionCurvesElapsedRange As Tuple(Of Double, Double)
    Private mAnalysisFilterGroup As CombinedFilterGroup
    Private mSublotResults As Sublots

    Private mMeasurement As eDataSource
    ''' <summary>
    ''' IcmvAvailable wraps this same collection, so when Update clears and refills it, the change
    ''' shows through the read-only view.
    ''' </summary>
    Private ReadOnly _IcmvAvailableSource As Collections.ObjectModel.Collection(Of eDataSource)
    Private ReadOnly _IcmvAvailable As Collections.ObjectModel.ReadOnlyCollection(Of eDataSource)

    Private mCurrentSublotKey As String = String.Empty

    Public ReadOnly Property MapVM As MapParentVM
        Get
            Return Me._MapVM
        End Get
    End Property

    Public ReadOnly Property CurrentProject As Project
        Get
            Return Me._CurrentProject
        End Get
    End Property

    Public ReadOnly Property CurrentMachineProject As MachineProject
        Get
            Return Me._CurrentMachineProject
        End Get
    End Property

    Private ReadOnly Property UnselectedFill As MapShapeFill
        Get
            Return Me._UnselectedFill
        End Get
    End Property

    Private ReadOnly Property SelectedFill As MapShapeFill
        Get
            Return Me._SelectedFill
        End Get
    End Property

    Public Property SourceTable As DataTable
        Get
            Return Me._SourceTable
        End Get
        Set(value As DataTable)
            Me._SourceTable = value
        End Set
    End Property

    Public ReadOnly Property CompactionCurvesIcmvRange As Generic.Dictionary(Of eDataSource, Tuple(Of Double, Double))
        Get
            Return Me._CompactionCurvesIcmvRange
        End Get
    End Property

    Public Property CompactionCurvesTemperatureRange As Tuple(Of Double, Double)
        Get
            Return Me._CompactionCurvesTemperatureRange
        End Get
        Set(value As Tuple(Of Double, Double))
            Me._CompactionCurvesTemperatureRange = value
        End Set
    End Property

    Public Property CompactionCurvesElapsedRange As Tuple(Of Double, Double)
        Get
            Return Me._CompactionCurvesElapsedRange
        End Get
        Set(value As Tuple(Of Double, Double))
            Me._CompactionCurvesElapsedRange = value
        End Set
    End Property

    Public Property AnalysisFilterGroup As CombinedFilterGroup
        Get
            Return Me.mAnalysisFilterGroup
        End Get
        Private Set(aValue As CombinedFilterGroup)
            Me.mAnalysisFilterGroup = aValue
        End Set
    End Property

    Public Property SublotResults As Sublots
        Get
            Return Me.mSublotResults
        End Get
        Private Set(aValue As Sublots)
            Me.mSublotResults = aValue
        End Set
    End Property

    Public Property Measurement As eDataSource
        Get
            Return Me.mMeasurement
        End Get
        Set(value As eDataSource)
            ' Returning early on an unchanged value avoids scanning every legend again.
            If Me.mMeasurement = value Then Return
            Me.mMeasurement = value
            For Each s As MapChildVM In Me.MapVM.MapViewModels
                For Each leg As LegendVM In s.LegendsView
                    ' A legend is chosen only when both its measurement and its machine category
                    ' match. If several legends in one child match, the last one stays selected.
                    If Not (leg.Measurement = value AndAlso leg.MachineCategory = Me.CurrentMachineProject.Category) Then Continue For
                    s.SelectedLegendVM = leg
                    s.DataSourcesVisibility = Windows.Visibility.Collapsed
                Next leg
            Next s
        End Set
    End Property

    Private ReadOnly Property IcmvAvailableSource As Collections.ObjectModel.Collection(Of eDataSource)
        Get
            Return Me._IcmvAvailableSource
        End Get
    End Property

    Public ReadOnly Property IcmvAvailable As Collections.ObjectModel.ReadOnlyCollection(Of eDataSource)
        Get
            Return Me._IcmvAvailable
        End Get
    End Property

    Public Property CurrentSublotKey As String
        Get
            Return Me.mCurrentSublotKey
        End Get
        Set(value As String)
            ' Compares ordinally, so keys differing only in case count as different. The highlight
            ' is redrawn only when the key really changes.
            If Not String.Equals(Me.mCurrentSublotKey, value, StringComparison.Ordinal) Then
                Me.mCurrentSublotKey = value
                Me.HighlightCurrentSublot()
            End If
        End Set
    End Property

    Public Sub New(aMapParentViewModel As MapParentVM, aoProject As Project, aoMachineProject As MachineProject)

        Me._UnselectedFill = New MapShapeFill
        Me.UnselectedFill.Fill = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromArgb(1, 0, 0, 0))
        Me.UnselectedFill.StrokeThickness = 2
        Me.UnselectedFill.Stroke = Windows.Media.Brushes.DodgerBlue

        Me._SelectedFill = New MapShapeFill
        Me.SelectedFill.Fill = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromArgb(1, 0, 0, 0))
        Me.SelectedFill.StrokeThickness = 2
        Me.SelectedFill.Stroke = Windows.Media.Brushes.OrangeRed

        Me._CurrentProject = aoProject
        Me._CurrentMachineProject = aoMachineProject

        Me._IcmvAvailableSource = New Collections.ObjectModel.Collection(Of eDataSource)
        ' The wrapper is built over IcmvAvailableSource, not over a copy, so consumers of
        ' IcmvAvailable see later changes.
        Me._IcmvAvailable = New Collections.ObjectModel.ReadOnlyCollection(Of eDataSource)(Me.IcmvAvailableSource)

        Me._CompactionCurvesIcmvRange = New Dictionary(Of eDataSource, Tuple(Of Double, Double))

        Me._MapVM = aMapParentViewModel
        ' Each child map is locked to one fixed source: the data source cannot be edited, its
        ' picker is hidden, and selection is off. Rollers show final coverage and other machines
        ' show raw data. SingleOrDefault throws if the list holds two entries with that value.
        For Each s In Me.MapVM.MapViewModels
            s.DataSourceReadOnly = True
            s.DataSourcesVisibility = Windows.Visibility.Collapsed
            s.AllowDataSelection = False
            If Me.CurrentMachineProject.Category = eMachineCategory.Roller Then
                s.SelectedDataSource = s.DataSourceList.SingleOrDefault(Function(item) item.Value = MapChildVM.eSource.FinalCoverage)
            Else
                s.SelectedDataSource = s.DataSourceList.SingleOrDefault(Function(item) item.Value = MapChildVM.eSource.Raw)
            End If
        Next s
    End Sub

#Region "IDisposable Support"

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
    End Sub

    Private Sub Dispose(disposing As Boolean)
        ' Once disposedValue is set, later calls do nothing, so the table and map view model are
        ' disposed at most once.
        If Not Me.disposedValue Then
            If disposing Then
                If Me.SourceTable IsNot Nothing Then
                    Me.SourceTable.Dispose()
                End If
                Me.MapVM.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

#End Region

    Public Overrides Sub Read(aoReader As IProjectReader2, aoParentNode As Xml.XPath.XPathNavigator)
        Dim lMapNode As Xml.XPath.XPathNavigator = Nothing
        Dim lReader As Xml.XPath.XPathNavigator = Nothing

        ' The map view state is read from a separate entry in the project. The inline node is
        ' optional, so lMapNode stays Nothing when no parent node is given.
        lReader = aoReader.OpenXPathNavigator("Current Analysis/SublotSummaryMapView.xml.xml")
        If aoParentNode IsNot Nothing Then
            lMapNode = aoParentNode.SelectSingleNode("AnalysisSublotsAllDataVM")
        End If
        Me.MapVM.Read(lMapNode, lReader)

    End Sub

    Public Overrides Sub Write(aoWriter As Xml.XmlWriter)
        ' The element name matches the one Read selects from the parent node. Read does not check
        ' the Version attribute.
        aoWriter.WriteStartElement("AnalysisSublotsAllDataVM")
        aoWriter.WriteAttributeString("Version", "1")
        Me.MapVM.Write(aoWriter)

        aoWriter.WriteEndElement()
    End Sub

    Public Sub Update(aoSublots As Sublots)
        ' Rejecting Nothing here keeps SublotResults from being cleared by a bad call.
        If aoSublots Is Nothing Then Throw New ArgumentNullException("aoSublots")

        Dim loMin As Double
        Dim loMax As Double
        Dim loAnalyses As AnalysisResultsCollection = Nothing

        Me.SublotResults = aoSublots
        Me.AnalysisFilterGroup = aoSublots.DataView.CombinedGroup

        ' Each child gets the new data view, and the models are refreshed after each assignment.
        For Each s In Me.MapVM.MapViewModels
            s.SelectedDataView = aoSublots.DataView
            Me.MapVM.UpdateModels()
        Next s

        ' Clearing stops sources that are missing from the new sublots from keeping ranges from an
        ' earlier Update.
        Me.CompactionCurvesIcmvRange.Clear()

        For Each lSource As eDataSource In DataSourceType.IcmvSources
            ' Only curves with at least one pass count. For example, mean ranges 2..5 and 3..8
            ' give 2..8 before ExpandRange. If no curve has passes, ExpandRange receives
            ' Double.MaxValue and Double.MinValue unchanged.
            If aoSublots.TryGetAnalysis(eCoverageType.Compaction, lSource, loAnalyses) Then
                loMin = Double.MaxValue
                loMax = Double.MinValue
                For Each lAnalysis As AnalysisResults In loAnalyses
                    If lAnalysis.HistoricalCurve.NumPasses > 0 Then
                        loMin = Math.Min(loMin, lAnalysis.HistoricalCurve.MeanValue.Min)
                        loMax = Math.Max(loMax, lAnalysis.HistoricalCurve.MeanValue.Max)
                    End If
                Next lAnalysis

                Me.CompactionCurvesIcmvRange.Add(lSource, ReportUtils.ExpandRange(loMin, loMax))
            End If

        Next lSource

        ' Uses the same min/max scan as ICMV. When there is no temperature analysis, the previous
        ' temperature range is kept instead of being reset.
        loMin = Double.MaxValue
        loMax = Double.MinValue
        If aoSublots.TryGetAnalysis(eCoverageType.Compaction, eDataSource.Temperature, loAnalyses) Then
            For Each lAnalysis As AnalysisResults In loAnalyses
                If lAnalysis.HistoricalCurve.NumPasses > 0 Then
                    loMin = Math.Min(loMin, lAnalysis.HistoricalCurve.MeanValue.Min)
                    loMax = Math.Max(loMax, lAnalysis.HistoricalCurve.MeanValue.Max)
                End If
            Next lAnalysis
            Me.CompactionCurvesTemperatureRange = ReportUtils.ExpandRange(loMin, loMax)
        End If

        ' The elapsed range starts at zero, and only its upper end comes from the data. It is
        ' taken from the temperature analyses, so a largest elapsed time of 42 minutes gives
        ' ExpandRange(0, 42).
        loMin = 0.0#
        loMax = Double.MinValue
        If aoSublots.TryGetAnalysis(eCoverageType.Compaction, eDataSource.Temperature, loAnalyses) Then
            For Each lAnalysis As AnalysisResults In loAnalyses
                If lAnalysis.HistoricalCurve.NumPasses > 0 Then
                    loMax = Math.Max(loMax, lAnalysis.HistoricalCurve.ElapsedMinutes.Max)
                End If
            Next lAnalysis
            Me.CompactionCurvesElapsedRange = ReportUtils.ExpandRange(loMin, loMax)
        End If
        ' The previous table is disposed before it is replaced, because each Update builds a new
        ' one.
        Me.SourceTable?.Dispose()
        Me.SourceTable = New DataTable
        SublotReports.DetailsToTable(Me.CurrentMachineProject, Me.SublotResults, Me.SourceTable, True)

        Me.IcmvAvailableSource.Clear()
        If Me.SourceTable IsNot Nothing Then

            ' Collects each column tagged with an ICMV data source, in column order. Two columns
            ' tagged with the same source add it twice.
            For Each colum As DataColumn In Me.SourceTable.Columns
                If colum.ExtendedProperties.ContainsKey(SublotReports.eKey.eDataSource) Then
                    Dim leSource As eDataSource = CType(colum.ExtendedProperties(SublotReports.eKey.eDataSource), eDataSource)
                    If DataSourceType.IcmvSources.Contains(leSource) Then

                        Me.IcmvAvailableSource.Add(leSource)

                    End If

                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the static layer from scratch, so calling it again after a new Update replaces the
    ''' old polygons.
    ''' </summary>
    Public Sub CreateMapShapes()
        Me.MapVM.StaticItems.Clear()
        Dim loTemplate = WpfResources.TryGetResource(Of Windows.DataTemplate)("SublotDetailsTooltip")
        Dim oExtendedPropertySet As ExtendedPropertySet
        oExtendedPropertySet = New ExtendedPropertySet
        ' The single "values" property carries the tooltip lines that are passed to the
        ' SublotDetailsTooltip template.
        oExtendedPropertySet.RegisterProperty("values", "values", GetType(List(Of String)), Nothing)
        Dim laLines As List(Of String)
        Dim loExtendedData As ExtendedData
        Dim loSrsSource As LORDATIX.GeoFramework.SpatialReferenceSystem
        Dim loSrsTarget As LORDATIX.GeoFramework.SpatialReferenceSystem
        Dim loResult As LORDATIX.GeoFramework.ArrayResult
        Dim laiSourceRow As Integer
        Dim labSublotFound As Boolean


        If Me.SublotResults IsNot Nothing Then
            loSrsSource = Me.SublotResults.SpatialReference
            loSrsTarget = Me.MapVM.MapSRS
            For Each loSublot As Norrilia.Common.Sublot In Me.SublotResults.Definitions
                labSublotFound = False
                ' A linear search finds the first row whose SublotKey matches. A sublot with no
                ' row in the table gets no polygon.
                For intRowIndex As Integer = 0 To SourceTable.Rows.Count - 1
                    If CStr(SourceTable.Rows(intRowIndex).Item("SublotKey")) = loSublot.Key.GetValue() Then
                        laiSourceRow = intRowIndex
                        labSublotFound = True
                        Exit For
                    End If
                Next
                If labSublotFound Then
                    laLines = New List(Of String)
                    loExtendedData = New ExtendedData(oExtendedPropertySet)
                    ' Starts at column 1, so column 0 is left out of the tooltip. Each line is
                    ' "Caption: value" in the current culture, for example a caption "Passes" with
                    ' value 4 gives "Passes: 4".
                    For iColumn As Integer = 1 To SourceTable.Columns.Count - 1
                        laLines.Add(SourceTable.Columns(iColumn).Caption & ": " & Convert.ToString(SourceTable.Rows(laiSourceRow).Item(iColumn), Globalization.CultureInfo.CurrentCulture))
                    Next iColumn
                    loExtendedData.SetValue("values", laLines)

                    ' Projects the outline vertices from the sublot's reference system to the
                    ' map's. If the conversion fails, the sublot is skipped without an error.
                    loResult = LORDATIX.GeoFramework.Projection.ArrayConversion(loSublot.ActualEastings.GetValues, loSublot.ActualNorthings.GetValues, loSrsSource, loSrsTarget)
                    If loResult.Result = LORDATIX.GeoFramework.eConversionResult.Ok Then
                        Dim loPolygonVM As PolygonVM
                        ' The polygon ID is the sublot key. HighlightCurrentSublot matches
                        ' CurrentSublotKey against this ID.
                        loPolygonVM = New PolygonVM(WpfUtils.CreateMapLocations(loResult.X, loResult.Y), loSublot.Key.GetValue)
                        loPolygonVM.ExtendedData = loExtendedData
                        loPolygonVM.ShapeFill = Me.UnselectedFill
                        ' Location takes Y before X. The centre is the plain average of the
                        ' vertices, not an area centroid.
                        loPolygonVM.Center = New Telerik.Windows.Controls.Map.Location(loResult.Y.Average, loResult.X.Average)
                        loPolygonVM.ToolTipTemplate = loTemplate
                        Me.MapVM.StaticItems.Add(loPolygonVM)
                    End If
                End If
            Next loSublot
        End If

        ' Runs again so a key set before the shapes existed is highlighted once they are built.
        Me.HighlightCurrentSublot()

    End Sub

    Private Sub HighlightCurrentSublot()
        Dim loPoly As PolygonVM = Nothing
        Dim loHighlighted As PolygonVM = Nothing

        ' The dynamic layer is cleared first, so it never holds more than one highlighter. When no
        ' polygon matches, it stays empty.
        Me.MapVM.DynamicItems.Clear()
        For Each loObj In Me.MapVM.StaticItems
            ' TryCast skips static items that are not polygons.
            loPoly = TryCast(loObj, PolygonVM)
            If loPoly IsNot Nothing Then
                If loPoly.ID = Me.CurrentSublotKey Then
                    loHighlighted = loPoly
                    Exit For
                End If
            End If
        Next
        If loHighlighted IsNot Nothing Then
            Dim loNewPoly As PolygonVM

            ' The highlighter is built from the matched polygon's points and extended data and
            ' drawn in the dynamic layer with the selected outline. Its ID "highlighter" keeps it
            ' apart from sublot keys.
            loNewPoly = New PolygonVM(loHighlighted.Points, "highlighter")
            loNewPoly.Center = loHighlighted.Center
            loNewPoly.ExtendedData = loHighlighted.ExtendedData
            loNewPoly.ShapeFill = Me.SelectedFill
            Me.MapVM.DynamicItems.Add(loNewPoly)
            ' The map is recentred only when a match is found; otherwise it keeps its current
            ' view.
            Me.MapVM.Center = loHighlighted.Center
        End If
    End Sub

End Class
