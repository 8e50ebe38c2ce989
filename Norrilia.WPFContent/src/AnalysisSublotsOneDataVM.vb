' View model for a sublot analysis report. It locks each child map to one data source, draws every
' sublot that has a summary row as a polygon with a tooltip, and outlines the chosen sublot.
' Update must run before CreateMapShapes, because shapes are built only for sublots whose key
' appears in the SummaryTable that Update rebuilds. Both CurrentSublotKey and CreateMapShapes end
' in HighlightCurrentSublot, which copies the matching static polygon into the map's dynamic
' layer. Read and Write persist only the map view model's state.
Option Strict On
Option Explicit On
Option Infer Off


Imports System.ComponentModel
Imports System.Windows
Imports Telerik.Windows.Controls.Map
Imports Norrilia.Common
Imports Norrilia.Reports
Imports Norrilia.Readers
Imports System.Xml.XPath
Imports System.Windows.Media
Imports LORDATIX.GeoFramework
Imports LORDATIX.UI.Win

Public NotInheritable Class AnalysisSublotsOneDataVM
    Inherits Norrilia.Reports.ContentVM
    Implements IDisposable


#Region "Private Storage"

    ''' <summary>
    ''' Outline for every sublot polygon. Its fill has alpha 1 of 255, so the interior is almost
    ''' see-through while the DodgerBlue stroke stays visible.
    ''' </summary>
    Private _UnselectedFill As MapShapeFill
    Private ReadOnly Property UnselectedFill As MapShapeFill
        Get
            Return Me._UnselectedFill
        End Get
    End Property

    ''' <summary>
    ''' Same near-transparent fill as UnselectedFill but with an OrangeRed stroke. It is applied
    ''' only to the highlighter copy in the dynamic layer.
    ''' </summary>
    Private _SelectedFill As MapShapeFill
    Private ReadOnly Property SelectedFill As MapShapeFill
        Get
            Return Me._SelectedFill
        End Get
    End Property

    Private _MapVM As MapParentVM
    Public ReadOnly Property MapVM As MapParentVM
        Get
            Return Me._MapVM
        End Get
    End Property

    Private _CurrentProject As Project
    Public ReadOnly Property CurrentProject As Norrilia.Common.Project
        Get
            Return _CurrentProject
        End Get
    End Property

    Private _CurrentMachineProject As Norrilia.Common.MachineProject
    Public ReadOnly Property CurrentMachineProject As Norrilia.Common.MachineProject
        Get
            Return Me._CurrentMachineProject
        End Get
    End Property

    Private _MapSublotViewModels As Dictionary(Of String, PolygonVM)
    Private ReadOnly Property MapSublotViewModels As Dictionary(Of String, PolygonVM)
        Get
            Return Me._MapSublotViewModels
        End Get
    End Property


    '''When the Sublots Analysis is changed, this field will be used to undo the previous sublot highlight change and highlight the new selection.
    Private mCurrentSublotKey As String = String.Empty

    Private disposedValue As Boolean ' To detect redundant calls
#End Region

#Region "Construction and Disposal"

    ''' <summary>
    ''' Builds both fills, then locks every child map: the data source is read-only, its picker is
    ''' hidden and data selection is off. Compactor projects show FinalCoverage and all others show
    ''' Raw. SingleOrDefault yields Nothing when no entry matches and throws when more than one
    ''' does.
    ''' </summary>
    Public Sub New(aMapParentViewModel As MapParentVM, aoProject As Norrilia.Common.Project, aoMachineProject As Norrilia.Common.MachineProject)
        Me._UnselectedFill = New MapShapeFill()
        Me.UnselectedFill.Fill = New SolidColorBrush(Color.FromArgb(1, 0, 0, 0))
        Me.UnselectedFill.StrokeThickness = 2
        Me.UnselectedFill.Stroke = Brushes.DodgerBlue

        Me._SelectedFill = New MapShapeFill()
        Me.SelectedFill.Fill = New SolidColorBrush(Color.FromArgb(1, 0, 0, 0))
        Me.SelectedFill.StrokeThickness = 2
        Me.SelectedFill.Stroke = Brushes.OrangeRed

        Me._CurrentProject = aoProject
        Me._CurrentMachineProject = aoMachineProject
        Me._MapVM = aMapParentViewModel

        Me._MapSublotViewModels = New Dictionary(Of String, PolygonVM)

        For Each lChild As MapChildVM In Me.MapVM.MapViewModels
            lChild.DataSourceReadOnly = True
            lChild.DataSourcesVisibility = Visibility.Collapsed
            lChild.AllowDataSelection = False

            If Me.CurrentMachineProject.Category = eMachineCategory.Compactor Then
                lChild.SelectedDataSource = lChild.DataSourceList.SingleOrDefault(Function(item) item.Value = MapChildVM.eSource.FinalCoverage)
            Else
                lChild.SelectedDataSource = lChild.DataSourceList.SingleOrDefault(Function(item) item.Value = MapChildVM.eSource.Raw)
            End If

        Next lChild

    End Sub

    ''' <summary>
    ''' Disposes the MapVM passed to the constructor as well as SummaryTable, so that map view model
    ''' is unusable afterwards. The flag is set even when disposing is False.
    ''' </summary>
    Private Overloads Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me.SummaryTable?.Dispose()
                Me.MapVM.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub

#End Region

#Region "Reports Data"

    Private mSelectedResults As AnalysisResultsCollection
    Public Property SelectedResults As AnalysisResultsCollection
        Get
            Return Me.mSelectedResults
        End Get
        Private Set(value As AnalysisResultsCollection)
            Me.mSelectedResults = value
        End Set
    End Property

    Private mSpecTarget As DataSpec
    Public Property SpecTarget As DataSpec
        Get
            Return Me.mSpecTarget
        End Get
        Private Set(value As DataSpec)
            Me.mSpecTarget = value
        End Set
    End Property

    Private mOperationSublots As Sublots
    Public Property OperationSublots As Sublots
        Get
            Return Me.mOperationSublots
        End Get
        Private Set(value As Sublots)
            Me.mOperationSublots = value
        End Set
    End Property

    Public Property SummaryTable As DataTable


#End Region

    ''' <summary>
    ''' Map layout is loaded from a fixed entry in the project reader. When aoParentNode is Nothing,
    ''' or has no AnalysisSublotsOneDataVM child, MapVM.Read receives Nothing for the node.
    ''' </summary>
    Public Overrides Sub Read(aoReader As IProjectReader2, aoParentNode As XPathNavigator)


        Dim loHTML As XPathNavigator = aoReader.OpenXPathNavigator("Current Analysis/SublotDetailsMapView.xml.xml")

        Dim loNode As XPathNavigator = Nothing
        If aoParentNode IsNot Nothing Then
            loNode = aoParentNode.SelectSingleNode("AnalysisSublotsOneDataVM")
        End If


        Me.MapVM.Read(loNode, loHTML)


    End Sub

    Public Overrides Sub Write(aoWriter As Xml.XmlWriter)
        aoWriter.WriteStartElement("AnalysisSublotsOneDataVM")
        ' Read does not inspect this Version attribute.
        aoWriter.WriteAttributeString("Version", "1")

        Me.MapVM.Write(aoWriter)

        aoWriter.WriteEndElement() '//end of AnalysisSublotsOneDataVM
    End Sub

    Private mMeasurement As eDataSource '//the current metric that is being displayed
    Public Property Measurement As eDataSource
        Get
            Return Me.mMeasurement
        End Get
        Private Set(value As eDataSource)
            If Not Me.mMeasurement = value Then
                Me.mMeasurement = value

                For Each lMapChildVM As MapChildVM In Me.MapVM.MapViewModels
                    For Each lLegend As LegendVM In lMapChildVM.LegendsView
                        If lLegend.Measurement = value AndAlso lLegend.MachineCategory = Me.CurrentMachineProject.Category Then
                            lMapChildVM.SelectedLegendVM = lLegend
                        End If
                    Next lLegend
                Next lMapChildVM

            End If
        End Set
    End Property

    ''' <summary>
    ''' Highlights the Current Sublot on the Map
    ''' </summary>
    Public Property CurrentSublotKey As String
        Get
            Return Me.mCurrentSublotKey
        End Get
        Set(value As String)
            ' Ordinal comparison, so setting the same key again does not re-highlight or recenter
            ' the map.
            If Not String.Equals(Me.mCurrentSublotKey, value, StringComparison.Ordinal) Then
                Me.mCurrentSublotKey = value

                Me.HighlightCurrentSublot()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order matters. The data view is pushed first, then Measurement switches the legends, and
    ''' then SpecTarget and SelectedResults are looked up with that measurement. The summary table
    ''' is built last, from all of them.
    ''' </summary>
    Public Sub Update(aoSublots As Sublots, aiData As eDataSource)
        Dim loMapping As DataSpec = Nothing

        Me.OperationSublots = aoSublots

        For Each lMapChildVM As MapChildVM In Me.MapVM.MapViewModels
            lMapChildVM.SelectedDataView = aoSublots.DataView
            ' UpdateModels runs once per child map, inside the loop.
            Me.MapVM.UpdateModels()
        Next


        Me.Measurement = aiData

        '//set the target
        If Me.CurrentMachineProject.AnalysisSettings.Specification.TryGetValue(Me.Measurement, loMapping) Then
            Me.SpecTarget = loMapping
        Else
            Me.SpecTarget = Nothing
        End If

        '//set the analysis
        If Not Me.OperationSublots.TryGetAnalysis(Norrilia.Readers.eCoverageType.FinalDrivenData, Me.Measurement, Me.SelectedResults) Then
            If Not Me.OperationSublots.TryGetAnalysis(Norrilia.Readers.eCoverageType.PassData, Me.Measurement, Me.SelectedResults) Then
                Me.OperationSublots.TryGetAnalysis(Norrilia.Readers.eCoverageType.ProductionData, Me.Measurement, Me.SelectedResults)
            End If
        End If
        ' A paver's sublots are on its raw data.
        If Me.SelectedResults Is Nothing Then Me.OperationSublots.TryGetAnalysis(Norrilia.Readers.eCoverageType.RawData, Me.Measurement, Me.SelectedResults)

        '//setup the output data table
        If Me.SummaryTable IsNot Nothing Then
            Me.SummaryTable.Dispose()
        End If
        Me.SummaryTable = New DataTable

        ' The targets flag is True only when a specification exists and it has active targets.
        SublotReports.SummaryToTable(Me.CurrentMachineProject.AnalysisSettings,
                             Me.SpecTarget IsNot Nothing AndAlso Me.SpecTarget.HasActiveTargets,
                             Me.OperationSublots.Definitions,
                             Me.SelectedResults,
                             Me.SummaryTable,
                             False)

    End Sub


    ''' <summary>
    ''' Rebuilds the static sublot polygons from OperationSublots and SummaryTable, then reapplies
    ''' the highlight.
    ''' </summary>
    Public Sub CreateMapShapes()

        Me.MapVM.StaticItems.Clear()
        Me.MapSublotViewModels.Clear()

        Dim loDataTemplate As DataTemplate = WpfResources.TryGetResource(Of DataTemplate)("SublotDetailsTooltip")

        Dim loExtendedSet As New ExtendedPropertySet()
        ' Registers a "values" slot that each polygon's ExtendedData uses to carry its list of
        ' tooltip lines.
        Call loExtendedSet.RegisterProperty("values", "values", GetType(List(Of String)), Nothing)

        Dim loFromSRS As SpatialReferenceSystem = Me.OperationSublots.SpatialReference
        Dim loToSRS As SpatialReferenceSystem = Me.MapVM.MapSRS

        If Me.OperationSublots IsNot Nothing Then
            For Each lSublot As Sublot In Me.OperationSublots.Definitions
                Dim liIndex As Integer
                Dim lfound As Boolean = False
                ' Linear search for the summary row whose SublotKey equals this sublot's key. The
                ' cost grows as sublots times rows.
                For liIndex2 As Integer = 0 To Me.SummaryTable.Rows.Count - 1
                    If CStr(Me.SummaryTable.Rows(liIndex2)("SublotKey")) = lSublot.Key.GetValue Then
                        liIndex = liIndex2
                        lfound = True
                        Exit For
                    End If

                Next liIndex2

                ' A sublot with no summary row gets no polygon.
                If lfound Then

                    Dim loData As New List(Of String)

                    Dim loExtendedData As New ExtendedData(loExtendedSet)

                    ' Column 0 is skipped. Each other column becomes "Caption: value", with line
                    ' breaks in the caption turned into spaces; for example, caption "Mean" + CRLF
                    ' + "Temp" with value 142 gives "Mean Temp: 142".
                    For liColumn As Integer = 1 To Me.SummaryTable.Columns.Count - 1
                        Dim lstemp As String
                        lstemp = Me.SummaryTable.Columns(liColumn).Caption.Replace(vbCrLf, " ")
                        lstemp = lstemp & ": " & Convert.ToString(Me.SummaryTable.Rows(liIndex).Item(liColumn), Globalization.CultureInfo.CurrentCulture)
                        loData.Add(lstemp)
                    Next

                    Call loExtendedData.SetValue("values", loData)

                    ' Converts the sublot's actual easting and northing arrays from the sublots'
                    ' spatial reference to the map's spatial reference.
                    Dim loConvertedValues As ArrayResult =
                        Projection.ArrayConversion(lSublot.ActualEastings.GetValues(),
                                               lSublot.ActualNorthings.GetValues(),
                                               loFromSRS,
                                               loToSRS)

                    ' If the conversion fails, the sublot is silently left off the map.
                    If loConvertedValues.Result = eConversionResult.Success Then
                        Dim loSubLotViewModel As New PolygonVM(WpfUtils.CreateMapLocations(loConvertedValues.X, loConvertedValues.Y), lSublot.Key.GetValue)

                        '//set the PolygonViewModel properties
                        loSubLotViewModel.ExtendedData = loExtendedData
                        loSubLotViewModel.ShapeFill = Me.UnselectedFill
                        ' Center is the plain average of the vertex coordinates, with Y passed as
                        ' latitude and X as longitude. For example, X {10,20,30} and Y {1,2,3}
                        ' give Location(2, 20).
                        loSubLotViewModel.Center = New Telerik.Windows.Controls.Map.Location(loConvertedValues.Y.Average(), loConvertedValues.X.Average())
                        loSubLotViewModel.ToolTipTemplate = loDataTemplate

                        '//add it to the map
                        Me.MapVM.StaticItems.Add(loSubLotViewModel)
                    End If

                End If

            Next lSublot

        End If


        ' The static items were just replaced, so the highlighter must be rebuilt from the new
        ' polygons.
        Call Me.HighlightCurrentSublot()
    End Sub

    Private Sub HighlightCurrentSublot()

        ' The dynamic layer is cleared first, so at most one highlighter exists. An empty or
        ' unmatched key leaves no highlight and the map center unchanged.
        Me.MapVM.DynamicItems.Clear()

        '//find the PolygonVM of the current sublot in the static items
        Dim loCurrentSublotPoly As PolygonVM = Nothing
        For Each lItem As Object In Me.MapVM.StaticItems
            Dim loPointsVM As PolygonVM = TryCast(lItem, PolygonVM)
            If loPointsVM IsNot Nothing Then
                If loPointsVM.ID = Me.CurrentSublotKey Then
                    loCurrentSublotPoly = loPointsVM
                    Exit For
                End If
            End If
        Next lItem

        '//make a copy of it as the highlighter
        If loCurrentSublotPoly IsNot Nothing Then
            ' The copy shares Points and ExtendedData with the original, so it shows the same
            ' tooltip. Only its fill and its fixed ID differ.
            Dim loPolyVM As New PolygonVM(loCurrentSublotPoly.Points, "highlighter")
            loPolyVM.Center = loCurrentSublotPoly.Center
            loPolyVM.ExtendedData = loCurrentSublotPoly.ExtendedData

            loPolyVM.ShapeFill = Me.SelectedFill

            Me.MapVM.DynamicItems.Add(loPolyVM)

            ' Recenters the map on the selected sublot each time the highlight is rebuilt.
            Me.MapVM.Center = loCurrentSublotPoly.Center
        End If

    End Sub


End Class 'end of AnalysisSublotsOneDataVM
