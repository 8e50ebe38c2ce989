' Runs the dielectric profiler's statistical analysis for one machine project over the data
' selected by a combined filter group, and stores the results in a MachineAnalysis. Analyze builds
' a filtered data view and hands it to AnalyzeView, which calls AnalyzeMeasurement for each
' configured measurement that has data and a specification. AnalyzeMeasurement pairs the filtered
' values with their coordinates, then runs distribution statistics, acceptance against the overall
' specification target, and spot-test correlations. It then optionally builds or reuses linear
' sublots per operation filter and calls AnalyzeSublots, which repeats statistics and acceptance
' on the points that fall inside each sublot. The cancellation token and InputDataInfo are
' instance state that these methods read between calls.
Option Explicit On
Option Strict On

Imports System.Threading
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.GeoFramework
Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports Norrilia.Readers

Friend NotInheritable Class DielectricProfilerAnalyzer
    Inherits MachineAnalyzer

    '# Private type --------------------------------------------------------------------
    Private Class Setup
        ''' <summary>
        ''' Flags that pick which stages AnalyzeMeasurement and AnalyzeSublots run for one
        ''' measurement; all start False and are set inside the measurement Select Case.
        ''' </summary>
        Public Distribution As Boolean
        Public BasicCoverage As Boolean
        Public Correlation As Boolean
        Public SublotsDistribution As Boolean
        Public SublotsSemivariogram As Boolean
        Public SublotsCoverage As Boolean
    End Class

#Region " Internal properties "
    '#################################################################################
    '##################### INTERNAL PROPERTIES AND ACCESSOR METHODS ##################
    '#################################################################################

    Private _CurrentProject As Project
    Private ReadOnly Property CurrentProject As Project
        Get
            Return _CurrentProject
        End Get
    End Property

    Private _CurrentMachineProject As MachineProject
    Private ReadOnly Property CurrentMachineProject As MachineProject
        Get
            Return _CurrentMachineProject
        End Get
    End Property


    ''' <summary>
    ''' Set on each Analyze call and kept on the instance, so it reflects the most recent group
    ''' analyzed.
    ''' </summary>
    Private _SelectedCombinedGroup As CombinedFilterGroup
    Private Property SelectedCombinedGroup As CombinedFilterGroup
        Get
            Return _SelectedCombinedGroup
        End Get

        Set(value As CombinedFilterGroup)
            _SelectedCombinedGroup = value
        End Set

    End Property

#End Region

#Region " Initialization methods "
    '#################################################################################
    '##################### INITIALIZATION METHODS                    #################
    '#################################################################################

    Public Sub New(aoProject As Project, aoMachine As MachineProject, aoStatusInfo As StatusUpdater)
        ' Project and machine are fixed for the analyzer's lifetime; only the filter group and
        ' cancellation token change per Analyze call.
        _CurrentProject = aoProject
        _CurrentMachineProject = aoMachine
        StatusInfo = aoStatusInfo
    End Sub


#End Region

#Region " Public methods "
    '#################################################################################
    '######################## PUBLIC METHODS                         #################
    '#################################################################################

    Friend Overrides Sub Analyze(aoCombinedGroup As CombinedFilterGroup, aoResults As MachineAnalysis, aoCancelToken As CancellationToken)
        ' The token and group are stored on the instance because the private methods read them
        ' there rather than through parameters, so calls on one instance share this state.
        CancelToken = aoCancelToken
        SelectedCombinedGroup = aoCombinedGroup
        Dim loView = CurrentMachineProject.ObtainDataView(eCoverageType.Standard, SelectedCombinedGroup, False, True)
        AnalyzeView(loView, aoResults)
    End Sub


#End Region

#Region " Private methods                                                      "
    '#################################################################################
    '######################## PRIVATE METHODS                              ###########
    '#################################################################################

    Private Function AnalyzeView(aoView As MachineDataView, aAnalysis As MachineAnalysis) As eAnalysisStatus
        ' Declared outside the loop because TryGetValue writes into it; it is overwritten for each
        ' measurement.
        Dim loMeasurement As eDataSource
        Dim loSpec As DataSpec = Nothing

        ' A measurement is skipped when the view has no data for it, when cancellation was
        ' requested, or when it has no specification entry (or a Nothing one).
        For Each loMeasurement In CurrentMachineProject.AnalysisSettings.Measurements
            If aoView.HasData(loMeasurement) Then
                If Not CancelToken.IsCancellationRequested Then
                    If CurrentMachineProject.AnalysisSettings.Specification.TryGetValue(loMeasurement, loSpec) AndAlso loSpec IsNot Nothing Then
                        ' The Boolean from AnalyzeMeasurement is not checked here, and Success is
                        ' returned even when the loop was cancelled part way.
                        AnalyzeMeasurement(aoView, loMeasurement, aAnalysis, loSpec.Overall)
                    End If
                End If
            End If
        Next

        Return eAnalysisStatus.Success
    End Function
    ''' <summary>
    ''' Computes overall statistics, acceptance and spot-test correlations for one measurement,
    ''' then optional per-sublot statistics. Returns False only when overall statistics fail.
    ''' </summary>
    Private Function AnalyzeMeasurement(aoView As MachineDataView, aiMeasurement As eDataSource, aoAnalysis As MachineAnalysis, aoSpecTarget As SpecTargetRangePercent) As Boolean
        Dim lbResult As Boolean = True 'I put it true because some differences with previous version
        Dim laGridIndex As FixedList(Of Int32)
        Dim loSetup = New Setup()
        Dim loResults As AnalysisResults
        Dim loDataLocations As ArrayResult
        Dim laValues() As Single = Nothing
        Dim laData() As NativeMethods.GenericICDataRecord = Nothing


        ' Reset for every measurement; the unit set below is later read both for overall
        ' statistics and inside AnalyzeSublots, so AnalyzeSublots depends on this call having run
        ' first.
        InputDataInfo = New TGSingle(0)
        lbResult = True

        ' Filtered positions into the view's arrays; values and locations are both gathered
        ' through this same index, so element i of each refers to the same point.
        laGridIndex = New FixedList(Of Int32)(aoView.GetIndex(DataViewIndex.Filtered).Array, True)

        ' Measurements not listed here leave every Setup flag False, so no distribution or
        ' correlation stage runs for them.
        Select Case aiMeasurement
            Case eDataSource.dZ1WaterContent
                Dim laDataValues As ValueTuple(Of Single(), eUnit) = aoView.GetDataSingle(aiMeasurement)
                InputDataInfo.SetUnit(laDataValues.Item2, abConvert:=False)

                ' CleanFilterResults receives the index list before values are gathered, so
                ' laValues follows whatever index it leaves.
                CleanFilterResults(laGridIndex, laDataValues.Item1)
                ' Gathers the values at the indexed positions; for an index of 2 and 5, laValues
                ' holds the values at positions 2 and 5, in that order.
                laValues = laDataValues.Item1.GetValues(laGridIndex.AsSegment())
                loSetup.Correlation = True
                loSetup.Distribution = True
                loSetup.SublotsDistribution = True

            Case eDataSource.dZ2WaterContent
                Dim laDataValues As ValueTuple(Of Single(), eUnit) = aoView.GetDataSingle(aiMeasurement)
                InputDataInfo.SetUnit(laDataValues.Item2, abConvert:=False)

                CleanFilterResults(laGridIndex, laDataValues.Item1)
                laValues = laDataValues.Item1.GetValues(laGridIndex.AsSegment())
                loSetup.Correlation = True
                loSetup.Distribution = True
                loSetup.SublotsDistribution = True

            Case eDataSource.SpatialDepthSingleLine
                Dim laDataValues As ValueTuple(Of Single(), eUnit) = aoView.GetDataSingle(aiMeasurement)
                InputDataInfo.SetUnit(laDataValues.Item2, abConvert:=False)

                CleanFilterResults(laGridIndex, laDataValues.Item1)
                laValues = laDataValues.Item1.GetValues(laGridIndex.AsSegment())
                loSetup.Correlation = True
                loSetup.Distribution = True
                loSetup.SublotsDistribution = True

            Case eDataSource.dZ1OverburdenThickness
                Dim laDataValues As ValueTuple(Of Single(), eUnit) = aoView.GetDataSingle(aiMeasurement)
                InputDataInfo.SetUnit(laDataValues.Item2, abConvert:=False)

                CleanFilterResults(laGridIndex, laDataValues.Item1)
                laValues = laDataValues.Item1.GetValues(laGridIndex.AsSegment())
                loSetup.Correlation = True
                loSetup.Distribution = True
                loSetup.SublotsDistribution = True

            Case eDataSource.dZ2OverburdenThickness
                Dim laDataValues As ValueTuple(Of Single(), eUnit) = aoView.GetDataSingle(aiMeasurement)
                InputDataInfo.SetUnit(laDataValues.Item2, abConvert:=False)

                CleanFilterResults(laGridIndex, laDataValues.Item1)
                laValues = laDataValues.Item1.GetValues(laGridIndex.AsSegment())
                loSetup.Correlation = True
                loSetup.Distribution = True
                loSetup.SublotsDistribution = True

            Case eDataSource.Average_SpatialDepth_dZ1
                Dim laDataValues As ValueTuple(Of Single(), eUnit) = aoView.GetDataSingle(eDataSource.Average_SpatialDepth_dZ1)
                InputDataInfo.SetUnit(laDataValues.Item2, abConvert:=False)

                ' Unlike the other cases, CleanFilterResults is not called here, so the index is
                ' used exactly as the view filtered it.
                laValues = laDataValues.Item1.GetValues(laGridIndex.AsSegment())
                loSetup.Correlation = True
                loSetup.Distribution = True
                loSetup.SublotsDistribution = True

            Case eDataSource.OverburdenThickness
                Dim laDataValues As ValueTuple(Of Single(), eUnit) = aoView.GetDataSingle(aiMeasurement)
                InputDataInfo.SetUnit(laDataValues.Item2, abConvert:=False)

                CleanFilterResults(laGridIndex, laDataValues.Item1)
                laValues = laDataValues.Item1.GetValues(laGridIndex.AsSegment())
                loSetup.Correlation = True
                loSetup.Distribution = True
                loSetup.SublotsDistribution = True

        End Select

        ' With no filtered points, an empty location set carrying the view's spatial reference is
        ' made; no overall results are added, but lbResult stays True so the sublot stage can
        ' still run.
        If laGridIndex.Count = 0 Then

            loDataLocations = New ArrayResult(0)
            loDataLocations.SpatialReference = aoView.SpatialReference
            lbResult = True

        ElseIf Not CancelToken.IsCancellationRequested Then

            'create the array of data values and coordinates
            System.Array.Resize(laData, laGridIndex.Count)

            ' Locations come back in the same order as the index segment, which is what lets the
            ' loop below pair value i with X(i) and Y(i).
            loDataLocations = aoView.GetLocations(laGridIndex.AsSegment(), Nothing)

            For i As Int32 = 0 To laData.Length - 1
                laData(i).Value = laValues(i)
                laData(i).X = loDataLocations.X(i)
                laData(i).Y = loDataLocations.Y(i)
            Next

            loResults = New AnalysisResults(aiMeasurement, eCoverageType.Standard, aoView.Key)

            'run the distribution analysis
            If lbResult AndAlso loSetup.Distribution Then
                StatusInfo.Analysis = Languages.Strings.Distribution
                StatusInfo.Measurement = MachineProject.MeasurementToString(aiMeasurement)
                StatusInfo.Update()

                ' Statistics use the unit recorded in InputDataInfo by the Select Case above.
                loResults.Statistics = New Statistics(aiMeasurement, InputDataInfo.NumericInfo.Unit)

                ' A False result here skips correlation, keeps these results out of
                ' OverallResults, skips sublots, and becomes the method's return value.
                lbResult = RunStats(loResults, laData, Nothing, Nothing)

                If lbResult Then
                    ' Acceptance runs only on successful statistics and compares the same records
                    ' against the overall target range.
                    RunAcceptance(laData, loResults.Statistics, aoSpecTarget)
                End If
            End If

            'run the correlation analysis
            If lbResult AndAlso loSetup.Correlation Then
                'Capture all the key codes
                Dim lsActiveTests As New List(Of String)(CurrentProject.SpotTests.Count)

                ' The list is cleared per test type, so each correlation sees only that type's
                ' tests; its capacity is sized from all spot tests.
                For Each loTestType In CurrentProject.SpotTestTypes.Items
                    lsActiveTests.Clear()
                    For Each loPoint In From tmp In CurrentProject.SpotTests Where tmp.TestTypeKey.GetValue() = loTestType.Key
                        ' Only tests in the group whose key equals this fixed key string are used
                        ' for correlation.
                        If loPoint.TestGroupKey.GetValue() = "872A8953-13A0-4F1F-A297-1270247BA7B2" Then
                            lsActiveTests.Add(loPoint.Key)
                        End If
                    Next

                    ' At least three matching tests are needed before a correlation is attempted
                    ' for this test type.
                    If lsActiveTests.Count > 2 Then
                        ' The search radius is read in meters, matching the unit used for the
                        ' sublot length.
                        Dim lfRadius As Single = CurrentMachineProject.AnalysisSettings.Radius.GetValue(eUnit.Meter)
                        Dim loCorrResults = New CorrelationResults()

                        StatusInfo.Analysis = Languages.Strings.Correlation
                        StatusInfo.Measurement = MachineProject.MeasurementToString(aiMeasurement)
                        StatusInfo.Update()

                        lbResult = RunCorrelation(CurrentProject.SpotTests, lsActiveTests, loCorrResults, loDataLocations.SpatialReference, laData, lfRadius, aiMeasurement)

                        If lbResult Then
                            loResults.Correlations.Add(loTestType.Key, loCorrResults)
                        Else
                            ' A failed correlation only drops that test type's entry; resetting to
                            ' True lets the remaining types run and keeps the overall results.
                            lbResult = True
                        End If
                    End If
                Next

            End If

            If lbResult Then
                ' Results join OverallResults only when every stage that ran ended successfully.
                loResults.SetUnitSystem(CurrentMachineProject.CurrentUnits)
                aoAnalysis.OverallResults.Add(loResults)
            End If
        End If

        If lbResult Then

            ' Sublots are computed only when the settings ask for them and no cancellation has
            ' been requested.
            If Not CancelToken.IsCancellationRequested AndAlso CurrentMachineProject.AnalysisSettings.IncludeSublots.GetValue Then

                'Compute sublots only if needed
                If loSetup.SublotsDistribution OrElse loSetup.SublotsSemivariogram Then
                    Dim lfLenght As Single = CurrentMachineProject.AnalysisSettings.SublotLength.GetValue(eUnit.Meter)

                    ' Each operation filter of the view's group gets its own sublot set, keyed by
                    ' that filter's key.
                    For Each laGroup In aoView.CombinedGroup.OperationFilters
                        Dim loSublots As Sublots = Nothing
                        Dim loView As MachineDataView
                        Try

                            ' Sublots are cached in the analysis by filter key, so the first
                            ' measurement builds them and later measurements reuse the same
                            ' sublots and view.
                            If aoAnalysis.Sublots.TryGetValue(laGroup.Key, loSublots) Then
                                loView = loSublots.DataView
                            Else

                                'Removing others individual filters
                                Dim loGroup As CombinedFilterGroup = aoView.CombinedGroup.DeepCopy()
                                For Each loCombined In loGroup.OperationFilters.Reverse()
                                    If loCombined.Key <> laGroup.Key Then
                                        loGroup.OperationFilters.Remove(loCombined)
                                    End If
                                Next

                                ' A view restricted to the single operation filter, from which
                                ' LinearSublotsBuilder cuts sublots of lfLenght meters.
                                loView = New MachineDataView(aoView, loGroup, True)
                                loSublots = New LinearSublotsBuilder With {.DataView = loView,
                                                                           .SublotLength = lfLenght,
                                                                           .Units = CurrentMachineProject.CurrentUnits}.Build()

                                aoAnalysis.Sublots.Add(laGroup.Key, loSublots)

                                ' On cancellation the freshly built sublots stay cached but are
                                ' not analyzed.
                                If CancelToken.IsCancellationRequested Then Exit For
                            End If

                            ' The overall filtered values and locations are passed in;
                            ' AnalyzeSublots selects from them by location, not from loView's own
                            ' data.
                            AnalyzeSublots(loSetup, aiMeasurement, laValues, loView, loDataLocations, laGridIndex.SourceArray, loSublots, aoSpecTarget)

                            If CancelToken.IsCancellationRequested Then Exit For

                        Catch ex As Exception
                            ' An exception ends only this group's sublots; it is logged and the
                            ' remaining groups still run.
                            Instrumentation.AddException(Of DielectricProfilerAnalyzer)(ex)
                        End Try

                    Next
                End If

            End If
        End If

        Return lbResult
    End Function

    ''' <summary>
    ''' For each sublot, selects the overall filtered points that fall inside the sublot's boundary
    ''' and runs statistics and acceptance on them, collecting the results under one key per
    ''' coverage type and measurement.
    ''' </summary>
    Private Sub AnalyzeSublots(aoSetup As Setup, aiMeasurement As eDataSource, afDataValues As Single(), aoView As MachineDataView, aoDataLocations As ArrayResult, aiGroupIndexes() As Int32, aoSublots As Sublots, aoSpec As SpecTargetRangePercent)
        Dim lbResult As Boolean
        Dim loAnalysis As AnalysisResults
        ' Sized to the number of values so the location filter has room to write the position of
        ' every point if all fall inside one sublot.
        Dim laFilterResult As Int32() = New Int32(afDataValues.Length - 1) {}
        Dim laData() As NativeMethods.GenericICDataRecord = Nothing

        StatusInfo.Analysis = Languages.Strings.Sublots
        StatusInfo.Measurement = MachineProject.MeasurementToString(aiMeasurement)
        StatusInfo.Update()

        Dim loResults = New AnalysisResultsCollection()
        For Each loSublot In aoSublots.Definitions

            If CancelToken.IsCancellationRequested Then Exit For

            Dim loSublotIndex As ArraySegment(Of Int32)

            ' Reset per sublot; when SublotsDistribution is off or cancellation intervenes it
            ' stays False and that sublot gets no entry.
            lbResult = False

            ' The sublot's boundary coordinates are converted into the data's spatial reference so
            ' they can be compared with the point locations; a failed conversion counts as zero
            ' points.
            Dim loResultArray As ArrayResult = Utils.ConvertLocations(loSublot.ActualEastings.GetValues(), loSublot.ActualNorthings.GetValues(), aoSublots.SpatialReference, aoDataLocations.SpatialReference)
            Dim liCount As Int32

            If loResultArray.Result = eConversionResult.Success Then
                Dim loFilter As New LocationFilter
                loFilter.ActualEastings.SetValues(loResultArray.X)
                loFilter.ActualNorthings.SetValues(loResultArray.Y)
                ' liCount is the number of matching points and laFilterResult's first liCount
                ' entries are their positions in the overall arrays.
                liCount = loFilter.Filter(aoDataLocations.X, aoDataLocations.Y, laFilterResult)
            Else
                liCount = 0
            End If

            loAnalysis = New AnalysisResults(aiMeasurement, eCoverageType.Standard, loSublot.Key.GetValue())
            loAnalysis.Statistics = New Statistics(aiMeasurement, InputDataInfo.NumericInfo.Unit)

            ' As with correlations, at least three points are required; if the filter returns
            ' positions 4, 7 and 9, liCount is 3 and the records take the values and coordinates
            ' at those three positions.
            If liCount > 2 Then
                loSublotIndex = New ArraySegment(Of Int32)(laFilterResult, 0, liCount)
                Dim larGI As New ArraySegment(Of Int32)(aiGroupIndexes.GetValues(loSublotIndex))

                ReDim laData(liCount - 1)
                For lC As Int32 = 0 To liCount - 1
                    laData(lC).PassNo = -1
                    laData(lC).Value = afDataValues(laFilterResult(lC))
                    laData(lC).X = aoDataLocations.X(laFilterResult(lC))
                    laData(lC).Y = aoDataLocations.Y(laFilterResult(lC))
                Next
            Else
                ' Fewer than three points give an empty record array; whether a result is then
                ' kept depends on what RunStats returns for it.
                laData = Array.Empty(Of NativeMethods.GenericICDataRecord)()
            End If

            'run the distribution analysis
            If aoSetup.SublotsDistribution Then

                If Not CancelToken.IsCancellationRequested Then
                    lbResult = RunStats(loAnalysis, laData, Nothing, Nothing)
                    If lbResult Then
                        RunAcceptance(laData, loAnalysis.Statistics, aoSpec)
                    End If
                End If

            End If

            If lbResult Then
                loAnalysis.SetUnitSystem(CurrentMachineProject.CurrentUnits)
                loResults.Add(loAnalysis)
            End If
        Next

        ' The collection is stored even when the loop was cancelled part way, so it may hold
        ' results for only the first sublots.
        aoSublots.Analyses.Add(Sublots.CreateAnalysisKey(aoView.CoverageType, aiMeasurement), loResults)
    End Sub

#End Region
End Class
