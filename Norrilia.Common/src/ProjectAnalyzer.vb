' Runs the project-wide analysis. For each machine project whose category is selected, it builds a
' combined filter group for each chosen group key and applies the chosen override filter. It then
' passes that group to an analyzer for the category and keeps only analyses that produced results.
' Afterwards, if compactors are selected, AnalyzeHeatLoss adds a paver-derived first pass to each
' compactor surface-temperature historical curve and refits the curve. Both methods report
' progress through one shared StatusUpdater, and the outcome comes back as an AnalysisStatus.
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.GeoFramework
Imports LORDATIX.Common
Imports LORDATIX.Units
Imports Norrilia.Readers
Imports System.Threading

''' <remarks>This MUST remain SEALED in order for the CheckForPrivateConstructor () 
''' Test to pass for LORDATIX.Common's "UnitTestBase"!</remarks>
Public NotInheritable Class ProjectAnalyzer

    ''' <summary>
    ''' One StatusUpdater shared by both analysis methods; each stage overwrites some of its fields
    ''' and calls Update, so any field a stage does not reset keeps the previous stage's text.
    ''' </summary>
    Private _StatusInfo As New StatusUpdater
    Private ReadOnly Property StatusInfo As StatusUpdater
        Get
            Return _StatusInfo
        End Get
    End Property

    ''' <summary>
    ''' Analyze a project and report the results.
    ''' </summary>
    ''' <param name="aoProject"></param>
    ''' <param name="aoCancelToken"></param>
    ''' <remarks></remarks>
    Public Function Analyze(aoProject As Project, aoCancelToken As CancellationToken) As AnalysisStatus

        If aoProject Is Nothing Then Throw New ArgumentNullException("aoProject")

        Dim oProjectAnalysisStatus As AnalysisStatus = Nothing

        Try
            oProjectAnalysisStatus = New AnalysisStatus

            'Create array of FilterGroup Keys to process
            Dim asGroupKeys() As String = Nothing
            ' Current selections take precedence over custom ones; asGroupKeys holds either the
            ' one selected group key or every custom-selected key.
            If aoProject.ProjectAnalysisSettings.UseCurrentSelections.GetValue() = True Then
                asGroupKeys = New String() {aoProject.SelectedFilterGroupKey.GetValue()}
            ElseIf aoProject.ProjectAnalysisSettings.UseCustomSelections.GetValue() = True Then
                asGroupKeys = aoProject.ProjectAnalysisSettings.SelectedFilterGroups.GetValues
            End If

            'override filter
            Dim oOverrideFilter As OverrideFilter = Nothing
            Dim oMachineAnalyzer As MachineAnalyzer = Nothing

            'Analyze each filter group for each machine
            For Each oMachineProject As MachineProject In aoProject.MachineProjects
                ' SelectedMachines stores categories as integers; projects of unselected
                ' categories are skipped, and their earlier analyses are left in place.
                If aoProject.ProjectAnalysisSettings.SelectedMachines.Contains(CInt(oMachineProject.Category)) Then
                    'reset status messaging
                    oMachineProject.Analyses.Clear()
                    'Initialize StatusUpdater with values to be displayed in overview.
                    StatusInfo.MachineType = MachineCategory.ToString(oMachineProject.Category)

                    ' The override filter is looked up in this machine's own library, with the
                    ' same precedence used for the group keys.
                    If aoProject.ProjectAnalysisSettings.UseCurrentSelections.GetValue Then
                        oMachineProject.FilterLibrary.OverrideFilters.TryGetValue(aoProject.SelectedOverrideFilterKey.GetValue(), oOverrideFilter)
                    ElseIf aoProject.ProjectAnalysisSettings.UseCustomSelections.GetValue Then
                        oMachineProject.FilterLibrary.OverrideFilters.TryGetValue(aoProject.ProjectAnalysisSettings.SelectedOverrideFilter.GetValue(), oOverrideFilter)
                    End If

                    ' Each machine category gets its own analyzer, and all of them share the
                    ' project, this machine project and the status updater.
                    Select Case oMachineProject.Category
                        Case eMachineCategory.Compactor
                            oMachineAnalyzer = New CompactorAnalyzer(aoProject, oMachineProject, StatusInfo)
                        Case eMachineCategory.Paver
                            oMachineAnalyzer = New PaverAnalyzer(aoProject, oMachineProject, StatusInfo)
                        Case eMachineCategory.DielectricProfiler
                            oMachineAnalyzer = New DielectricProfilerAnalyzer(aoProject, oMachineProject, StatusInfo)
                    End Select

                    'get list of filters 
                    For Each sGroupKey As String In asGroupKeys
                        ' Cancellation ends only this machine's group loop; later machine projects
                        ' still start, but each stops at its first key.
                        If aoCancelToken.IsCancellationRequested Then Exit For

                        ' Group names come from the project-level library, while the combined
                        ' group below is built for this machine project.
                        StatusInfo.FilterGroup = aoProject.FilterLibrary.GetFilterGroup(sGroupKey).Name

                        Dim oNewGroup As CombinedFilterGroup = aoProject.FilterLibrary.CreateCombinedGroup(oMachineProject, sGroupKey)
                        oNewGroup.ApplyOverride(oOverrideFilter)

                        Dim oAnalysis As MachineAnalysis = New MachineAnalysis(sGroupKey)
                        StatusInfo.Analysis = "Setup" 'overview界面使用，只是一种描述
                        StatusInfo.Measurement = "Gathering data"
                        StatusInfo.Update()

                        ' The machine analyzer fills oAnalysis in place and receives the token so
                        ' it can observe cancellation.
                        oMachineAnalyzer.Analyze(oNewGroup, oAnalysis, aoCancelToken)

                        If oAnalysis.OverallResults.Count <= 0 AndAlso Not oAnalysis.Sublots.Any(Function(item) item.Value.Analyses.Count > 0) Then
                            'resultsは一つもなく、Sublotの一つもそれそれResultsがない場合。
                            oAnalysis.Dispose()
                            Continue For 'use continue for to avoid adding below
                        Else
                            ' Analyses are stored under oAnalysis.Key. AnalyzeHeatLoss later
                            ' searches compactor analyses by SourceFilterGroupKey and looks up
                            ' paver analyses by the group key itself.
                            oMachineProject.Analyses.Add(oAnalysis.Key, oAnalysis)
                        End If
                    Next
                End If
            Next

            ' Heat loss runs once, after every machine has been analyzed, because it reads the
            ' compactor analyses just stored; it is skipped when compactors are not selected.
            If aoProject.ProjectAnalysisSettings.SelectedMachines.Contains(CInt(eMachineCategory.Compactor)) Then
                AnalyzeHeatLoss(aoProject, asGroupKeys, oOverrideFilter, aoCancelToken)
            End If

            ' Success needs at least one analysis on any machine project, including unselected
            ' projects that kept earlier analyses.
            If aoProject.MachineProjects.Any(Function(item) item.Analyses.Count > 0) Then
                oProjectAnalysisStatus.Status = eAnalysisStatus.Success
            Else
                oProjectAnalysisStatus.Status = eAnalysisStatus.Failure
            End If

        Catch foEx As Exception
            ' Any exception, whether from machine analysis or heat loss, is swallowed and reported
            ' as Failure; analyses already stored remain.
            oProjectAnalysisStatus.Status = eAnalysisStatus.Failure
        End Try

        Return oProjectAnalysisStatus

    End Function

    ''' <summary>
    ''' Analyze HeatLoss by Paver and Compactor filters.
    ''' </summary>
    ''' <param name="project"></param>
    ''' <param name="groupKeys"></param>
    ''' <param name="overrideFilter"></param>
    ''' <param name="cancelToken"></param>
    ''' <remarks></remarks>
    Private Sub AnalyzeHeatLoss(project As Project, groupKeys() As String, overrideFilter As OverrideFilter, cancelToken As CancellationToken)

        ' Heat loss needs both a paver project and a compactor project; if either lookup yields
        ' Nothing, the sub returns without changing anything.
        Dim oPaverProject = project.MachineProjects(eMachineCategory.Paver)
        Dim oCompactorProject = project.MachineProjects(eMachineCategory.Compactor)
        If oPaverProject Is Nothing OrElse oCompactorProject Is Nothing Then
            Return
        End If

        Dim oDateTimes() As Long = Nothing
        Dim oSurfaceTemperatureArray As (Single(), eUnit) = Nothing
        Dim oLocations = New ArrayResult

        StatusInfo.Analysis = Languages.Strings.HeatLoss
        StatusInfo.FilterGroup = String.Empty
        StatusInfo.Update()

        Dim oPaverFilterGroup As CombinedFilterGroup
        ' The unfiltered paver CMV view supplies timestamps, surface temperatures and locations
        ' once; the filtered index sets below point into these full arrays.
        Dim oPaverDataView As MachineDataView = oPaverProject.ObtainDataView(eCoverageType.CMV)

        If oPaverDataView Is Nothing OrElse oPaverDataView.DataLength = 0 Then
            Return
        Else
            'Get Paver Data
            oDateTimes = oPaverDataView.GetDataDateTimeTicks
            oSurfaceTemperatureArray = oPaverDataView.GetDataSingle(eDataSource.SurfaceTemperature)
            oLocations = oPaverDataView.GetLocations()

            'loop through filter groups
            For Each sGroupKey As String In groupKeys

                Dim oCompactorAnalysis As MachineAnalysis = Nothing
                Dim dXs As Double() = Nothing
                Dim dYs As Double() = Nothing

                If cancelToken.IsCancellationRequested Then Exit For

                StatusInfo.Analysis = Languages.Strings.HeatLoss
                StatusInfo.FilterGroup = project.FilterLibrary.GetFilterGroup(sGroupKey).Name
                StatusInfo.Update()

                'Get corresponding Compactor MachineAnalysis
                Dim oExactMatchFilterGroupHeader As String = sGroupKey
                ' Finds the compactor analysis built from this exact group key; SingleOrDefault
                ' throws if two analyses match, which Analyze reports as Failure.
                oCompactorAnalysis = oCompactorProject.Analyses.Values.SingleOrDefault(Function(item) item.SourceFilterGroupKey = oExactMatchFilterGroupHeader)

                If oCompactorAnalysis Is Nothing Then
                    Continue For '抜けます
                Else
                    'Get corresponding Paver DataView
                    Dim oPaverMachineAnalysis As MachineAnalysis = Nothing
                    ' Reuses the paver analysis's modified filter group when one exists. Otherwise
                    ' it rebuilds the paver group with the override from the paver library, chosen
                    ' with the same precedence as in Analyze.
                    If oPaverProject.Analyses.TryGetValue(sGroupKey, oPaverMachineAnalysis) AndAlso oPaverMachineAnalysis.ModifiedFilterGroup IsNot Nothing Then
                        oPaverFilterGroup = oPaverMachineAnalysis.ModifiedFilterGroup
                    Else
                        oPaverFilterGroup = project.FilterLibrary.CreateCombinedGroup(oPaverProject, sGroupKey)
                        Dim oPaverOverrideFilter As OverrideFilter = Nothing
                        If project.ProjectAnalysisSettings.UseCurrentSelections.GetValue Then
                            oPaverProject.FilterLibrary.OverrideFilters.TryGetValue(project.SelectedOverrideFilterKey.GetValue(), oPaverOverrideFilter)
                        ElseIf project.ProjectAnalysisSettings.UseCustomSelections.GetValue Then
                            oPaverProject.FilterLibrary.OverrideFilters.TryGetValue(project.ProjectAnalysisSettings.SelectedOverrideFilter.GetValue(), oPaverOverrideFilter)
                        End If
                        oPaverFilterGroup.ApplyOverride(oPaverOverrideFilter)
                    End If

                    'Compute OverMatTemp
                    Dim indexSet = oPaverProject.ObtainDataView(eCoverageType.CMV, oPaverFilterGroup, False, True).GetIndex(DataViewIndex.Filtered)
                    dXs = oLocations.X.GetValues(indexSet)
                    dYs = oLocations.Y.GetValues(indexSet)

                    Dim oResults = New FixedList(Of Integer)(indexSet.Count)
                    For Each oCompactorLotSublots In oCompactorAnalysis.Sublots.Values
                        Dim oHistoricalResults As AnalysisResultsCollection = Nothing
                        ' Only sublot sets that hold a historical surface-temperature curve get a
                        ' paver pass added.
                        If oCompactorLotSublots.TryGetAnalysis(eCoverageType.HistoricalCurve, eDataSource.SurfaceTemperature, oHistoricalResults) Then
                            '累积的locationをcompactorの该当Lotにあるかどうか
                            Dim enable = New Integer(indexSet.Count - 1) {}
                            ' Curves without passes are skipped; each remaining result's Tag
                            ' selects its sublot definition.
                            For Each oAnalysisResults As AnalysisResults In oHistoricalResults.Where(Function(item) item.HistoricalCurve.PassCount.Length > 0)
                                If cancelToken.IsCancellationRequested Then Exit For
                                Dim oCompactorLotSublot As Sublot = oCompactorLotSublots.Definitions(oAnalysisResults.Tag)
                                ' Sublot coordinates are converted into the spatial reference of
                                ' the paver locations so they can be tested against dXs and dYs. A
                                ' failed conversion counts zero points and leaves the curve
                                ' unchanged.
                                Dim convertedLocations = Utils.ConvertLocations(oCompactorLotSublot.ActualEastings.GetValues, oCompactorLotSublot.ActualNorthings.GetValues,
                                                                                oCompactorLotSublots.SpatialReference, oLocations.SpatialReference)
                                Dim inLocationCounter As Integer
                                If convertedLocations.Result = eConversionResult.Success Then
                                    Dim locationFilter = New LocationFilter
                                    With locationFilter
                                        ' BeginUpdate and EndUpdate bracket the coordinate and
                                        ' reference changes, so all of them are complete before
                                        ' Filter runs.
                                        .BeginUpdate()
                                        .ActualEastings.SetValues(convertedLocations.X)
                                        .ActualNorthings.SetValues(convertedLocations.Y)
                                        .UpdateSpatialReference(oLocations.SpatialReference) 'locationのそれしか合わない
                                        .EndUpdate()
                                        ' Filter writes into enable the positions, within dXs and
                                        ' dYs, of paver points inside the sublot, and returns
                                        ' their count. Because enable is reused across results,
                                        ' only its first inLocationCounter entries are read.
                                        inLocationCounter = .Filter(dXs, dYs, enable)
                                    End With
                                Else
                                    inLocationCounter = 0
                                End If

                                If inLocationCounter > 0 Then
                                    Dim results = New ArraySegment(Of Integer)(enable, 0, inLocationCounter)

                                    Dim sumX As Double = 0.0
                                    Dim sumY As Double = 0.0
                                    indexSet.Array.GetValues(results) '预先读取所有相关数据

                                    For index = 0 To inLocationCounter - 1
                                        ' Each enable entry is a position in the filtered set;
                                        ' ElementAtOrDefault maps it back to an index into the
                                        ' full paver arrays.
                                        Dim dataIndex = indexSet.ElementAtOrDefault(enable(index))
                                        ' sumX holds the temperature total and sumY holds the
                                        ' scaled time total.
                                        sumX += oSurfaceTemperatureArray.Item1(dataIndex)
                                        ' Ticks are summed in units of 20,000,000, which is 2
                                        ' seconds since a Date tick is 100 ns. For example, ticks
                                        ' of 60,000,000 and 100,000,000 add up to 8 with a mean of
                                        ' 4, which gives back 80,000,000 ticks.
                                        sumY += oDateTimes(dataIndex) / 20000000.0
                                    Next
                                    ' CLng rounds the mean time to a whole 2-second step before it
                                    ' is converted back to ticks.
                                    Dim meanDateTime = New Date(CLng(sumY / inLocationCounter) * 20000000)
                                    Dim meanValue As Double = sumX / inLocationCounter

                                    ' Converts the mean in place from the unit of the paver data
                                    ' to the unit of the curve's existing mean values.
                                    UnitConversion.ConvertScalar(meanValue, meanValue, oSurfaceTemperatureArray.Item2, oAnalysisResults.HistoricalCurve.MeanValue.NumericInfo.Unit.ID)

                                    Dim fittedValue = New Single(99) {}
                                    Dim fittedX = New Double(99) {}
                                    Dim fittedPassCount = New Single(99) {}
                                    Dim fittedY = New Double(99) {}

                                    ' The first pass's timestamp is read before PrependPass;
                                    ' afterwards, index 0 holds the paver pass and that former
                                    ' first pass sits at index 1.
                                    Dim timestamp = oAnalysisResults.HistoricalCurve.Timestamp.GetValue(0)
                                    oAnalysisResults.HistoricalCurve.PrependPass()
                                    oAnalysisResults.HistoricalCurve.Timestamp.SetValue(meanDateTime, 0)
                                    oAnalysisResults.HistoricalCurve.MeanValue.SetValue(meanValue, 0)
                                    ' Skipped when either time is the default Date. Otherwise the
                                    ' minutes from the paver mean to the first compactor pass are
                                    ' rounded and floored at 0: 7 min 40 s gives 8, and a
                                    ' compactor pass before the paver mean gives 0.
                                    If meanDateTime <> Nothing AndAlso timestamp <> Nothing Then
                                        Dim minutesElapsed As Integer = Convert.ToInt32((timestamp - meanDateTime).TotalMinutes)
                                        If minutesElapsed < 0 Then
                                            minutesElapsed = 0
                                        End If
                                        oAnalysisResults.HistoricalCurve.ElapsedMinutes.SetValue(minutesElapsed, 1)
                                    End If

                                    ' The fit arrays are sized from NumPasses read after
                                    ' PrependPass, pairing each pass count with its mean value as
                                    ' Single.
                                    Dim passArray = New Single(oAnalysisResults.HistoricalCurve.NumPasses - 1) {}
                                    Dim meanArray = New Single(oAnalysisResults.HistoricalCurve.NumPasses - 1) {}
                                    For i = 0 To passArray.Length - 1
                                        meanArray(i) = CSng(oAnalysisResults.HistoricalCurve.MeanValue.GetValue(i))
                                    Next
                                    For i = 0 To passArray.Length - 1
                                        passArray(i) = oAnalysisResults.HistoricalCurve.PassCount.GetValue(i)
                                    Next

                                    ' Fit results go into 100-element buffers. Only a return of 1
                                    ' copies them, widened to Double, into the curve's fitted
                                    ' arrays; otherwise the earlier fitted values stay as they
                                    ' were.
                                    If NativeMethods.call_polycurvefit(passArray.Length, 2, passArray, meanArray, fittedPassCount, fittedValue) = 1 Then

                                        For i = 0 To fittedY.Length - 1
                                            fittedY(i) = fittedPassCount(i)
                                        Next
                                        oAnalysisResults.HistoricalCurve.FittedPassCount.SetValues(fittedY)
                                        For i = 0 To fittedX.Length - 1
                                            fittedX(i) = fittedValue(i)
                                        Next
                                        oAnalysisResults.HistoricalCurve.FittedValue.SetValues(fittedX)
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        End If

    End Sub
End Class

''' <summary>
''' Holds the outcome of Analyze; Status can be read anywhere but set only inside this assembly.
''' </summary>
Public NotInheritable Class AnalysisStatus
    Private miStatus As eAnalysisStatus

    Public Property Status As eAnalysisStatus
        Get
            Return Me.miStatus
        End Get
        Friend Set(aiValue As eAnalysisStatus)
            Me.miStatus = aiValue
        End Set
    End Property

End Class
