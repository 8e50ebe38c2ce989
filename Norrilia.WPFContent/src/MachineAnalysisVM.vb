' Builds and serves the analysis section for one machine project. The constructor creates the
' child view models from the project. The two navigation builders turn the machine project's
' measurements, analyses and sublots into tree nodes that carry AnalysisNavigationKey values, and
' CreateViewModel maps a selected key back to the content to display. Some children are created
' once and returned on every matching selection, while others are built fresh per request.
' Persistence covers only the paver-stop and the two sublot children, which are written and read
' inside one Analysis element in the same order.
Imports LORDATIX.Collections
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Readers
Imports Norrilia.Reports
Imports Norrilia.WPFContent.Map
Imports System.Xml
Imports System.Xml.XPath

''' <summary>
''' View model for one machine category's analysis branch. Instances compare equal by machine
''' category alone, so two of them for different projects of the same category count as duplicates.
''' </summary>
Public NotInheritable Class MachineAnalysisVM
    Inherits ContentVM
    Implements IDisposable

    ''' <summary>
    ''' Set by the first Dispose call so that a second call does not dispose the children again.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls
    ''' <summary>
    ''' Kept so that each map-based child gets its own map parent from the same factory during
    ''' construction.
    ''' </summary>
    Private ReadOnly _MapParentFactory As MapParentViewModelFactory

    Public ReadOnly Property ProjectFilterLibrary As FilterLibrary

    Public ReadOnly Property AnalysisSetup As AnalysisMachineSetupVM
    Public ReadOnly Property PaverStops As AnalysisPaverStopsVM
    Public ReadOnly Property SublotsAllData As AnalysisSublotsAllDataVM
    Public ReadOnly Property SublotsOneData As AnalysisSublotsOneDataVM
    Public ReadOnly Property SublotsCoverage As AnalysisSublotsCoverageVM
    Public ReadOnly Property QualityControlVM As QCSublotsVM
    Public ReadOnly Property CompactionCurves As AnalysisCompactionCurvesVM
    Public ReadOnly Property FilterReview As FilterReviewVM


    ''' <summary>
    ''' Created once with the instance and handed out by CreateViewModel for every ThermalProfile
    ''' selection, so all such selections share one view model.
    ''' </summary>
    Private ReadOnly Property ThermalProfileVM As New AnalysisThermalProfileVM
    ''' <summary>
    ''' Shared the same way as ThermalProfileVM: every Coverage selection receives this one
    ''' instance.
    ''' </summary>
    Private ReadOnly Property CoverageVM As New AnalysisCoverageVM


    ''' <summary>
    ''' Node text in the navigation tree
    ''' </summary>
    Public ReadOnly Property Name As String = String.Empty

    ''' <summary>
    ''' Y-axis granularity
    ''' </summary>
    Public ReadOnly Property StationInterval As LORDATIX.Properties.TGSingle

    ''' <summary>
    ''' The rest of the class reads it on each call, for Category and Analyses, so replacing it
    ''' changes later navigation and content but does not rebuild the children created in the
    ''' constructor.
    ''' </summary>
    Public Property SelectedMachineProject As MachineProject


    ''' <summary>
    ''' Creates every child view model before calling Update. Update touches AnalysisSetup and
    ''' FilterReview, so it must stay the last step.
    ''' </summary>
    Public Sub New(ByVal aMapParentFactory As MapParentViewModelFactory, ByVal aoProject As Project, ByVal aoMachineProject As MachineProject)
        Me._MapParentFactory = aMapParentFactory
        SelectedMachineProject = aoMachineProject
        ' Each map-based child (paver stops, all-data sublots, one-data sublots, sublot coverage)
        ' calls the factory separately and so receives its own map parent instead of sharing one.
        Me._PaverStops = New AnalysisPaverStopsVM(Me._MapParentFactory.Create(aoProject), aoProject, SelectedMachineProject)
        Me._SublotsAllData = New AnalysisSublotsAllDataVM(Me._MapParentFactory.Create(aoProject), aoProject, aoMachineProject)
        Me._SublotsOneData = New AnalysisSublotsOneDataVM(Me._MapParentFactory.Create(aoProject), aoProject, aoMachineProject)
        Me._AnalysisSetup = New AnalysisMachineSetupVM(aoMachineProject)
        Me._QualityControlVM = New QCSublotsVM
        Me._SublotsCoverage = New AnalysisSublotsCoverageVM(Me._MapParentFactory.Create(aoProject), aoProject, aoMachineProject)
        Me._CompactionCurves = New AnalysisCompactionCurvesVM
        Me._FilterReview = New FilterReviewVM(aoProject, aoMachineProject)
        Me._ProjectFilterLibrary = aoProject.FilterLibrary
        ' The tree text comes from the category, so Name matches the machine node text produced by
        ' both navigation builders.
        Me._Name = MachineCategory.ToString(SelectedMachineProject.Category)
        Me._StationInterval = aoProject.StationInterval
        Update()
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

    ''' <summary>
    ''' Only the four map-based children are disposed; the other children are left alone. The flag
    ''' is set even when disposing is False, so a later Dispose(True) call would then skip the
    ''' children.
    ''' </summary>
    Private Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me.PaverStops.Dispose()
                Me.SublotsAllData.Dispose()
                Me.SublotsOneData.Dispose()
                Me.SublotsCoverage.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Expects the same Analysis child element that Write produces. When the parent node is
    ''' Nothing, or has no Analysis child, each child reader receives Nothing and handles that case
    ''' itself.
    ''' </summary>
    Public Overrides Sub Read(ByVal aoReader As Common.IProjectReader2, ByVal aoParentNode As XPathNavigator)
        Dim loParentNode As XPathNavigator = Nothing
        If aoParentNode IsNot Nothing Then
            loParentNode = aoParentNode.SelectSingleNode("Analysis")
        End If
        ' The children are read in the same order Write emits them: paver stops, all-data sublots,
        ' then one-data sublots.
        Me.PaverStops.Read(aoReader, loParentNode)
        Me.SublotsAllData.Read(aoReader, loParentNode)
        Me.SublotsOneData.Read(aoReader, loParentNode)
    End Sub
    ''' <summary>
    ''' Wraps the three persisted children in an Analysis element tagged Version 1. Setup, coverage,
    ''' QC, compaction-curve and filter-review children are not written here.
    ''' </summary>
    Public Overrides Sub Write(ByVal aoWriter As XmlWriter)
        aoWriter.WriteStartElement("Analysis")
        aoWriter.WriteAttributeString("Version", "1")
        Me.PaverStops.Write(aoWriter)
        Me.SublotsAllData.Write(aoWriter)
        Me.SublotsOneData.Write(aoWriter)
        aoWriter.WriteEndElement()
    End Sub
    ''' <summary>
    ''' Adds one machine node under the given parent, with one child for each checked entry in the
    ''' setup measurement list. The machine node's key carries no measurement, which CreateViewModel
    ''' treats as the request for the AnalysisSetup page.
    ''' </summary>
    Friend Sub CreateSetupNavigation(ByVal aoParent As TreeNodeVMBase)
        Dim loKey As New AnalysisNavigationKey(AnalysisNavigationLevel.MachineSetup, Me.SelectedMachineProject.Category)
        Dim loMachineNode As New AnalysisNavigationNode(loKey)
        loMachineNode.Text = MachineCategory.ToString(Me.SelectedMachineProject.Category)
        For Each loItem In Me.AnalysisSetup.MeasurementList
            If loItem.Checked Then
                ' The measurement value goes into the key so that CreateViewModel can look up that
                ' measurement's DataSpec and choose a matching editor.
                loKey = New AnalysisNavigationKey(AnalysisNavigationLevel.MachineSetup, Me.SelectedMachineProject.Category, loItem.Value)
                Dim loChild As New AnalysisNavigationNode(loKey)
                loChild.Text = MachineProject.MeasurementToString(loItem.Value)
                loMachineNode.Children.Add(loChild)
            End If
        Next
        aoParent.Children.Add(loMachineNode)
    End Sub
    ''' <summary>
    ''' Returns a machine node without attaching it anywhere. Any category-wide Lot, Lift or Sublot
    ''' nodes come first, followed by one results node for each analysis whose filter group still
    ''' exists in the library.
    ''' </summary>
    Friend Function CreateResultsNavigation() As TreeNodeVMBase
        Dim loKey As New AnalysisNavigationKey(AnalysisNavigationLevel.Results, Me.SelectedMachineProject.Category)
        Dim loMachineNode As New AnalysisNavigationNode
        loMachineNode.Text = MachineCategory.ToString(Me.SelectedMachineProject.Category)
        ' A compactor that has any combined-coverage temperature result takes a shorter path. It
        ' may add only the Lot node, then jumps to the per-analysis loop and skips the Lift, Lot
        ' and Sublot block below. Without the jump, a compactor with DRS or TSI results could also
        ' receive a duplicate Lot node.
        If Me.SelectedMachineProject.Category = eMachineCategory.Compactor Then
            ' The temperature Lot node is offered only when at least one analysis's source filter
            ' group sits in the folder whose ID matches this fixed string.
            If Me.SelectedMachineProject.Analyses.Values.Any(Function(item) item.OverallResults.GetItem(eCoverageType.Combined, eDataSource.Temperature) IsNot Nothing) Then
                'Check to make sure that lot must be displayed
                If Me.SelectedMachineProject.Analyses.Values.Any(Function(item) Me.ProjectFilterLibrary.GetFilterGroup(item.SourceFilterGroupKey)?.FolderID.GetValue() = "3363BC5ED724437287C205E58D10A277") Then
                    'Add Lot
                    loKey = New AnalysisNavigationKey(AnalysisNavigationLevel.ResultsMachineDataLot, Me.SelectedMachineProject.Category)
                    Dim loLotNode As New AnalysisNavigationNode(loKey)
                    loLotNode.Text = Strings.Lot
                    loKey = New AnalysisNavigationKey(AnalysisNavigationLevel.ResultsMachineDataLot, Me.SelectedMachineProject.Category, eDataSource.Temperature)
                    Dim loTemperatureNode As New AnalysisNavigationNode(loKey)
                    loTemperatureNode.Text = DataSourceType.ToString(eDataSource.Temperature)
                    loLotNode.Children.Add(loTemperatureNode)
                    loMachineNode.Children.Add(loLotNode)
                End If
                GoTo machine
            End If
        End If
        ' Category-wide nodes for machines with DRS or TSI results. Lift, Lot and Sublot are each
        ' added independently, depending on which folder the analyses' filter groups belong to.
        If Me.SelectedMachineProject.Analyses.Values.Any(Function(item) item.HasDrsResults OrElse item.HasTsiResults) Then
            ' Lift compares against a different folder ID than the Lot and Sublot checks below, so
            ' a project can show Lift, Lot, both, or neither.
            If Me.SelectedMachineProject.Analyses.Values.Any(Function(item) Me.ProjectFilterLibrary.GetFilterGroup(item.SourceFilterGroupKey)?.FolderID.GetValue() = "1649ECBF6950445BB3F1F50C257E270C") Then
                'Add Lift
                loKey = New AnalysisNavigationKey(AnalysisNavigationLevel.ResultsMachineLift, Me.SelectedMachineProject.Category)
                Dim loLiftNode As New AnalysisNavigationNode(loKey)
                loLiftNode.Text = Strings.Lift
                loKey = New AnalysisNavigationKey(AnalysisNavigationLevel.ResultsMachineLift, Me.SelectedMachineProject.Category, eDataSource.Temperature)
                Dim loTemperatureNode As New AnalysisNavigationNode(loKey)
                loTemperatureNode.Text = DataSourceType.ToString(eDataSource.Temperature)
                loLiftNode.Children.Add(loTemperatureNode)
                loMachineNode.Children.Add(loLiftNode)
            End If
            If Me.SelectedMachineProject.Analyses.Values.Any(Function(item) Me.ProjectFilterLibrary.GetFilterGroup(item.SourceFilterGroupKey)?.FolderID.GetValue() = "3363BC5ED724437287C205E58D10A277") Then
                'Add Lot
                loKey = New AnalysisNavigationKey(AnalysisNavigationLevel.ResultsMachineDataLot, Me.SelectedMachineProject.Category)
                Dim loLotNode As New AnalysisNavigationNode(loKey)
                loLotNode.Text = Strings.Lot
                loKey = New AnalysisNavigationKey(AnalysisNavigationLevel.ResultsMachineDataLot, Me.SelectedMachineProject.Category, eDataSource.Temperature)
                Dim loTemperatureNode As New AnalysisNavigationNode(loKey)
                loTemperatureNode.Text = DataSourceType.ToString(eDataSource.Temperature)
                loLotNode.Children.Add(loTemperatureNode)
                loMachineNode.Children.Add(loLotNode)
            End If
            'Add Sublot
            If Me.SelectedMachineProject.Analyses.Values.Any(Function(item) item.Sublots.Count > 0 AndAlso Me.ProjectFilterLibrary.GetFilterGroup(item.SourceFilterGroupKey)?.FolderID.GetValue() = "3363BC5ED724437287C205E58D10A277") Then
                loKey = New AnalysisNavigationKey(AnalysisNavigationLevel.ResultsSublot, Me.SelectedMachineProject.Category)
                Dim loSublotNode As New AnalysisNavigationNode(loKey)
                loSublotNode.Text = Strings.Sublot
                loKey = New AnalysisNavigationKey(AnalysisNavigationLevel.ResultsSublot, Me.SelectedMachineProject.Category, eDataSource.Temperature)
                Dim loTemperatureNode As New AnalysisNavigationNode(loKey)
                loTemperatureNode.Text = DataSourceType.ToString(eDataSource.Temperature)
                loSublotNode.Children.Add(loTemperatureNode)
                loMachineNode.Children.Add(loSublotNode)
            End If
        End If
' Jump target for the compactor path above. Every category reaches this per-analysis loop.
machine:
        For Each loItem In Me.SelectedMachineProject.Analyses.Values
            Dim loGroup = Me.ProjectFilterLibrary.GetFilterGroup(loItem.SourceFilterGroupKey)
            ' Analyses whose filter group has been removed from the library get no results node,
            ' because the group name is needed for the node text.
            If loGroup Is Nothing Then
                Continue For
            End If
            loKey = New AnalysisNavigationKey(AnalysisNavigationLevel.Results, Me.SelectedMachineProject.Category, loItem.Key)
            Dim loResultsNode As New AnalysisNavigationNode(loKey)
            loResultsNode.Text = loGroup.Name

            ' Compaction curves are offered only for compactors, and only when at least one
            ' overall result records more than zero historical passes.
            If Me.SelectedMachineProject.Category = eMachineCategory.Compactor AndAlso
               loItem.OverallResults.Any(Function(item) item.HistoricalCurve.NumPasses > 0) Then
                loKey = New AnalysisNavigationKey(AnalysisNavigationLevel.CompactionCurves, Me.SelectedMachineProject.Category, loItem.Key)
                Dim loCurvesNode As New AnalysisNavigationNode(loKey)
                loCurvesNode.Text = Strings.CompactionCurves
                loResultsNode.Children.Add(loCurvesNode)
            End If

            If loItem.OverallResults.ContainsCoverageResults Then
                loKey = New AnalysisNavigationKey(AnalysisNavigationLevel.Coverage, Me.SelectedMachineProject.Category, loItem.Key)
                Dim loCoverageNode As New AnalysisNavigationNode(loKey)
                loCoverageNode.Text = Strings.Coverage
                loResultsNode.Children.Add(loCoverageNode)
            End If
            'Add Thermal profile for Paver
            Dim loResults = loItem.OverallResults.GetItem(eCoverageType.Computed, eDataSource.Temperature)
            ' A thermal profile exists only for a paver's computed-coverage temperature result.
            ' The paver-stop node is tied to the same condition, so stops never appear without a
            ' profile.
            If Me.SelectedMachineProject.Category = eMachineCategory.Paver AndAlso
               loResults IsNot Nothing AndAlso
               loResults.ThermalProfile IsNot Nothing Then
                loKey = New AnalysisNavigationKey(AnalysisNavigationLevel.ThermalProfile, Me.SelectedMachineProject.Category, loItem.Key)
                Dim loProfileNode As New AnalysisNavigationNode(loKey)
                loProfileNode.Text = Strings.ThermalProfile
                loResultsNode.Children.Add(loProfileNode)

                'Paver Stops
                loKey = New AnalysisNavigationKey(AnalysisNavigationLevel.PaverStop, Me.SelectedMachineProject.Category, loItem.Key)
                ' The profile node variable is reused for the stop node. The profile node was
                ' already added to the results node, so this does not replace it.
                loProfileNode = New AnalysisNavigationNode(loKey)
                loProfileNode.Text = Strings.PaverStops
                loResultsNode.Children.Add(loProfileNode)
            End If
            'Add the Overall Results
            Dim loOverall As New AnalysisNavigationNode
            loOverall.Expanded = False
            loOverall.Text = Strings.OverallResults
            ' Enum.GetValues returns one entry per name, so members that share a value would
            ' appear twice. Distinct keeps at most one data node per underlying value.
            For Each loD As eDataSource In System.Enum.GetValues(GetType(eDataSource)).Cast(Of eDataSource)().Distinct()
                If loItem.OverallResults.ContainsDataType(loD) Then
                    loKey = New AnalysisNavigationKey(AnalysisNavigationLevel.Overall, Me.SelectedMachineProject.Category, loD, loItem.Key)
                    Dim loDataNode As New AnalysisNavigationNode(loKey)
                    loDataNode.Text = Norrilia.Common.MachineProject.MeasurementToString(loD)
                    loOverall.Children.Add(loDataNode)
                End If
            Next
            loResultsNode.Children.Add(loOverall)
            'Sublot mode by filter
            If loItem.Sublots.Count > 0 Then
                Dim loSublotResultsNode As New AnalysisNavigationNode
                loSublotResultsNode.Expanded = False
                loSublotResultsNode.Text = "Sublot Results"
                ' Each sublot entry is keyed by an operation filter key. Entries with no analyses,
                ' or whose key is no longer in the library's operation filters, are skipped so
                ' that no filter node appears without a name.
                For Each item In loItem.Sublots
                    Dim oFilter As OperationFilter = Nothing
                    If item.Value.Analyses.Count = 0 OrElse
                       Not Me.ProjectFilterLibrary.OperationFilters.TryGetValue(item.Key, oFilter) Then
                        Continue For
                    End If
                    Dim loSublots As New AnalysisNavigationNode
                    loSublots.Expanded = False
                    loSublots.Text = oFilter.Name.GetValue()
                    'All Sublots Coverage
                    For Each loCollection In item.Value.Analyses.Values
                        Dim loAnalysis = loCollection.FirstOrDefault(Function(a) a.Coverage.Count > 0)
                        If loAnalysis IsNot Nothing Then
                            loKey = New AnalysisNavigationKey(AnalysisNavigationLevel.SublotsCoverage, Me.SelectedMachineProject.Category, loAnalysis.Measurement, loItem.Key, item.Key)
                            Dim loNode As New AnalysisNavigationNode(loKey)
                            loNode.Text = Strings.Coverage
                            loSublots.Children.Add(loNode)
                            Exit For
                        End If
                    Next
                    'QC
                    For Each loCollection In item.Value.Analyses.Values
                        If loCollection.FirstOrDefault(Function(a) a.Measurement = eDataSource.Temperature OrElse
                                                                 a.Measurement = eDataSource.PassCount) IsNot Nothing Then
                            loKey = New AnalysisNavigationKey(AnalysisNavigationLevel.QualityControl, Me.SelectedMachineProject.Category, eDataSource.Undefined, loItem.Key, item.Key)
                            Dim loNode As New AnalysisNavigationNode(loKey)
                            loNode.Text = Strings.QualityControl
                            loSublots.Children.Add(loNode)
                            Exit For
                        End If
                    Next
                    'SublotResults
                    For Each m As Integer In Me.SelectedMachineProject.AnalysisSettings.Measurements
                        Dim loMeasurement As eDataSource = CType(m, eDataSource)
                        If item.Value.Analyses.Any(Function(z) z.Value.ContainsDataType(loMeasurement)) Then
                            loKey = New AnalysisNavigationKey(AnalysisNavigationLevel.Sublots, Me.SelectedMachineProject.Category, loMeasurement, loItem.Key, item.Key)
                            Dim loNode As New AnalysisNavigationNode(loKey)
                            loNode.Text = Norrilia.Common.MachineProject.MeasurementToString(loMeasurement)
                            loSublots.Children.Add(loNode)
                        End If
                    Next
                    'Add Summary
                    If loSublots.Children.Count > 0 Then
                        loKey = New AnalysisNavigationKey(AnalysisNavigationLevel.Sublots, Me.SelectedMachineProject.Category, eDataSource.Undefined, loItem.Key, item.Key)
                        Dim loNode As New AnalysisNavigationNode(loKey)
                        loNode.Text = Strings.Summary
                        loSublots.Children.Insert(0, loNode)
                        loSublotResultsNode.Children.Add(loSublots)
                        ' Sort is called after each new filter node is added, so the sublot
                        ' results node is re-sorted for every filter it gains.
                        loSublotResultsNode.Sort(loSublots)
                    End If
                Next
                loResultsNode.Children.Add(loSublotResultsNode)
            End If
            loMachineNode.Children.Add(loResultsNode)
        Next
        Return loMachineNode
    End Function

    ''' <summary>
    ''' Equal only when the other object is a MachineAnalysisVM with the same category. For Nothing
    ''' or any other type, the null-propagated comparison yields Nothing, and the If treats that as
    ''' False.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As MachineAnalysisVM = TryCast(obj, MachineAnalysisVM)
        If _SelectedMachineProject.Category = other?.SelectedMachineProject.Category Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Hashes the same category that Equals compares, so equal instances always produce equal hash
    ''' codes.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return SelectedMachineProject.Category.GetHashCode
    End Function

    ''' <summary>
    ''' Maps a navigation key to the content to display. Levels served by the constructor's
    ''' children, or by the inline CoverageVM and ThermalProfileVM, return the same instance each
    ''' time. Overall, data-spec, lot, lift and all-sublot temperature levels build a new view model
    ''' on every call. The result is Nothing for None, for unmatched levels, and for temperature
    ''' levels when no temperature spec is configured.
    ''' </summary>
    Friend Function CreateViewModel(ByVal aoKey As AnalysisNavigationKey) As Reports.ContentVM
        Dim loContent As ContentVM = Nothing
        If Not String.IsNullOrEmpty(aoKey.AnalysisKey) Then
            Dim loAnalysis = SelectedMachineProject.Analyses(aoKey.AnalysisKey)
        End If
        Select Case aoKey.NavigationLevel
            Case AnalysisNavigationLevel.None
                loContent = Nothing
            Case AnalysisNavigationLevel.Coverage
                loContent = Me.CoverageVM
            Case AnalysisNavigationLevel.MachineSetup
                Dim loDataSpec As DataSpec = Nothing
                ' The lookup runs before the Undefined check. Only a found spec's runtime type
                ' decides between the compactor, temperature and generic editors.
                Me.SelectedMachineProject.AnalysisSettings.Specification.TryGetValue(aoKey.Measurement, loDataSpec)
                If aoKey.Measurement = eDataSource.Undefined Then
                    loContent = Me.AnalysisSetup
                ElseIf TypeOf loDataSpec Is DataSpecIcmv Then
                    Dim loVM As New DataSpecSingleCompactorVM
                    loVM.UpdateData(DirectCast(loDataSpec, DataSpecIcmv))
                    loContent = loVM
                ElseIf TypeOf loDataSpec Is DataSpecTemperature Then
                    loContent = New DataSpecThermalProfilerTemperatureVM(DirectCast(loDataSpec, DataSpecTemperature))
                Else
                    Dim loVM As New DataSpecVM
                    loVM.UpdateData(loDataSpec)
                    loContent = loVM
                End If
            Case AnalysisNavigationLevel.Overall
                loContent = New AnalysisOverallVM
            Case AnalysisNavigationLevel.PaverStop
                loContent = Me.PaverStops
            Case AnalysisNavigationLevel.QualityControl
                loContent = Me.QualityControlVM
            Case AnalysisNavigationLevel.Sublots
                ' Undefined selects the Summary key built for each sublot filter. Any specific
                ' measurement shares the single one-data view model.
                If aoKey.Measurement = eDataSource.Undefined Then
                    loContent = Me.SublotsAllData
                Else
                    loContent = Me.SublotsOneData
                End If
            Case AnalysisNavigationLevel.SublotsCoverage
                loContent = Me.SublotsCoverage
            Case AnalysisNavigationLevel.ThermalProfile
                loContent = Me.ThermalProfileVM
            Case AnalysisNavigationLevel.CompactionCurves
                loContent = Me.CompactionCurves
            Case AnalysisNavigationLevel.FilterReview
                ' A filter-review key without a known machine type yields no content, even though
                ' the FilterReview child exists.
                If aoKey.MachineType = eMachineCategory.Unknown Then
                    loContent = Nothing
                Else
                    loContent = FilterReview
                End If
            Case AnalysisNavigationLevel.ResultsMachineDataLot
                If aoKey.Measurement = eDataSource.Temperature Then
                    ' Compactors get the lot temperature view without a spec, while pavers need a
                    ' configured temperature spec. Any other category, or a non-temperature
                    ' measurement, returns Nothing.
                    If SelectedMachineProject.Category = eMachineCategory.Compactor Then
                        loContent = New AnalysisDataLotTemperatureVM(ProjectFilterLibrary.Groups, Nothing, SelectedMachineProject.Analyses.Values, SelectedMachineProject.CurrentUnits)
                    ElseIf SelectedMachineProject.Category = eMachineCategory.Paver Then
                        Dim spec As DataSpecTemperature = Nothing
                        If SelectedMachineProject.AnalysisSettings.Specification.TryGetValue(eDataSource.Temperature, spec) Then
                            loContent = New AnalysisDataLotTemperatureVM(ProjectFilterLibrary.Groups, spec, SelectedMachineProject.Analyses.Values, SelectedMachineProject.CurrentUnits)
                        End If
                    End If
                End If

            Case AnalysisNavigationLevel.ResultsMachineLift
                If aoKey.Measurement = eDataSource.Temperature Then
                    Dim spec As DataSpecTemperature = Nothing
                    If SelectedMachineProject.AnalysisSettings.Specification.TryGetValue(eDataSource.Temperature, spec) Then
                        ' Unlike the lot case, lift and all-sublot temperature views always need a
                        ' configured temperature spec, whatever the category.
                        loContent = New AnalysisLiftTemperatureVM(ProjectFilterLibrary.Groups, spec, SelectedMachineProject.Analyses.Values, SelectedMachineProject.CurrentUnits)
                    End If
                End If

            Case AnalysisNavigationLevel.ResultsSublot
                If aoKey.Measurement = eDataSource.Temperature Then
                    Dim spec As DataSpecTemperature = Nothing
                    If SelectedMachineProject.AnalysisSettings.Specification.TryGetValue(eDataSource.Temperature, spec) Then
                        loContent = New AllSublotsTemperatureVM(ProjectFilterLibrary, spec, SelectedMachineProject.Analyses.Values, SelectedMachineProject.CurrentUnits)
                    End If
                End If
        End Select
        Return loContent
    End Function

    ''' <summary>
    ''' Hides the base Update. It refreshes only the setup and filter-review children, and the
    ''' constructor calls it once after creating them.
    ''' </summary>
    Friend Shadows Sub Update()
        Me.AnalysisSetup.UpdateViewModel()
        Me.FilterReview.UpdateData()
    End Sub
End Class
