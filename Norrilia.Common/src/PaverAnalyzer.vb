' Runs a paver-coverage analysis of one machine project. Analyze builds a filtered data view from
' the selected filter group, and RunTelvorix scans it for paver stops, records them and builds a
' copy of the group that excludes the stop distances. Each configured measurement is then analysed
' on the stop-excluded view by AnalyzeMeasurement: distribution statistics and acceptance,
' correlation with spot tests, overall coverage through the native coverage call, and finally
' per-sublot analysis for each operation filter. SelectedCombinedGroup must be set before
' RunTelvorix runs, the inherited CancelToken is polled between stages, and InputDataInfo is reset
' per measurement and read again by AnalyzeSublots.
Imports System.Threading
Imports LORDATIX.GeoFramework
Imports NetTopologySuite.Geometries
Imports Norrilia.Readers
Imports Norrilia.Languages
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.Properties
Imports LORDATIX.Units

#Region " Paver Analyzer Class "

''' <summary> A Class which performs surface compaction paver measurements machine analysis. </summary>
Friend NotInheritable Class PaverAnalyzer
    Inherits MachineAnalyzer

#Region " Private variables "

    ''' <summary>
    ''' Project whose spot tests and spot test types feed correlation, and whose unit system decides
    ''' how transverse semivariogram results are set up.
    ''' </summary>
    Private _CurrentProject As Project
    ''' <summary>
    ''' Machine project that supplies the data views, analysis settings (measurements,
    ''' specifications, sublot and stop options), unit system and file lookup tables.
    ''' </summary>
    Private _CurrentMachineProject As MachineProject
    ''' <summary>
    ''' Filter group handed to Analyze. RunTelvorix deep-copies it into the stop-excluded group, and
    ''' RunCoverage iterates its operation filters.
    ''' </summary>
    Private _SelectedCombinedGroup As CombinedFilterGroup

#End Region ' Private variables


#Region " Constructors, Properties and Methods "

    ''' <summary>
    ''' The status updater goes into the inherited StatusInfo. Each analysis stage writes its name
    ''' and measurement to it and calls Update before it runs.
    ''' </summary>
    Public Sub New(aoProject As Project, aoMachine As MachineProject, aoStatusInfo As StatusUpdater)
        MyBase.New()
        _CurrentProject = aoProject
        _CurrentMachineProject = aoMachine
        StatusInfo = aoStatusInfo
    End Sub

    Private ReadOnly Property CurrentProject As Project
        Get
            Return _CurrentProject
        End Get
    End Property

    Private ReadOnly Property CurrentMachineProject As MachineProject
        Get
            Return _CurrentMachineProject
        End Get
    End Property

    Private Property SelectedCombinedGroup As CombinedFilterGroup
        Get
            Return _SelectedCombinedGroup
        End Get
        Set(value As CombinedFilterGroup)
            _SelectedCombinedGroup = value
        End Set
    End Property

    ''' <summary>
    ''' Entry point. AnalyzeView returns a status, but it is discarded here, so callers see results
    ''' only through what is added to aoResults.
    ''' </summary>
    Friend Overrides Sub Analyze(aoCombinedGroup As CombinedFilterGroup,
                                 aoResults As MachineAnalysis,
                                 aoCancelToken As Threading.CancellationToken)

        ' Later stages poll this token between steps. Cancelling stops new work but keeps every
        ' result already added to the analysis.
        CancelToken = aoCancelToken
        ' This must be set before analysis, because RunTelvorix deep-copies it to build the
        ' stop-excluded group.
        SelectedCombinedGroup = aoCombinedGroup

        Dim loView As MachineDataView =
            CurrentMachineProject.ObtainDataView(eCoverageType.PaverCoverage, SelectedCombinedGroup, False, True)

        AnalyzeView(loView, aoResults)

    End Sub

    ''' <summary> Run a paver analysis given a filtered view. </summary>
    Private Function AnalyzeView(aoView As MachineDataView, aAnalysis As MachineAnalysis) As eAnalysisStatus

        ' The status stays Failure unless the stop scan succeeds. It becomes Success even when
        ' single measurements are skipped or fail.
        Dim leResult As eAnalysisStatus = eAnalysisStatus.Failure
        Dim loSpec As DataSpec = Nothing
        ' RunTelvorix fills this with paver stops and one row index per pass. It is attached only
        ' to the ThermalProfileIndex results below.
        Dim loThermals As New ThermalProfileResults

        ' The status stays Failure unless RunTelvorix succeeds.
        If RunTelvorix(loThermals, aoView, aAnalysis) Then
            '
            ' Get a paver data view that has been filtered to exclude paver stops.
            '
            Dim loView As MachineDataView
            ' RunTelvorix sets a modified group only when the view has filtered rows. Otherwise the
            ' original view is analysed.
            If aAnalysis.ModifiedFilterGroup Is Nothing Then
                loView = aoView
            Else
                ' The view is rebuilt from the modified group, so the rows inside the distance
                ' windows around paver stops drop out of every measurement's analysis.
                loView = CurrentMachineProject.ObtainDataView(eCoverageType.PaverCoverage, aAnalysis.ModifiedFilterGroup, False, True)
            End If

            ' Measurements run in the configured order. A measurement is skipped when the original
            ' view has no data for it, when cancellation was requested, or when the specification
            ' has no entry for it.
            For Each leMeasurement As eDataSource In CurrentMachineProject.AnalysisSettings.Measurements
                ' HasData is checked on the original view, while the analysis itself runs on
                ' loView, which may exclude stops.
                If aoView.HasData(leMeasurement) Then
                    If Not CancelToken.IsCancellationRequested Then
                        If CurrentMachineProject.AnalysisSettings.Specification.TryGetValue(leMeasurement, loSpec) AndAlso
                           AnalyzeMeasurement(loView, leMeasurement, aAnalysis, loSpec) Then
                            ' Thermal profile results are attached only to the index measurement,
                            ' and only when AnalyzeMeasurement returned True.
                            If leMeasurement = eDataSource.ThermalProfileIndex Then
                                Dim loResults As AnalysisResults = aAnalysis.OverallResults.GetItem(eCoverageType.PaverCoverage, leMeasurement)
                                ' The Nothing check covers a measurement whose view had no
                                ' included rows, since no overall entry is added for it then.
                                If loResults IsNot Nothing Then loResults.ThermalProfile = loThermals
                            End If
                        End If
                    End If
                End If
            Next
            leResult = eAnalysisStatus.Success
        End If

        Return leResult
    End Function

    ''' <summary>
    ''' Turns one measurement into native records of value and location, runs the stages enabled in
    ''' a Setup chosen by measurement type, and adds the overall results. It then analyses sublots
    ''' for each operation filter. It returns False only when statistics fail; a correlation failure
    ''' is turned back into True.
    ''' </summary>
    Private Function AnalyzeMeasurement(aoView As MachineDataView, aiMeasurement As eDataSource, aoAnalysis As MachineAnalysis, aoDataSpec As DataSpec) As Boolean

        Dim lbSuccess As Boolean = True
        Dim laDataValues() As Single = Nothing
        Dim loLocations As ArrayResult = Nothing
        Dim laData() As NativeMethods.GenericICDataRecord = Nothing
        ' This is Nothing for any spec that is not a temperature spec. The ThermalProfileIndex
        ' branch reads its differential thresholds.
        Dim loThermalSpec As DataSpecTemperature = TryCast(aoDataSpec, DataSpecTemperature)

        Dim laIncluded As LORDATIX.Collections.FixedList(Of Integer)
        Dim loAnalysis As AnalysisResults

        ' Every flag starts False, and only the two thermal measurements below switch any on.
        Dim loSetup As New Setup

        ' Recreated for each measurement. Its unit is taken from the data column and later used
        ' for both overall and sublot Statistics.
        InputDataInfo = New TGSingle(0)

        ' Starts as the view's filtered row indexes. laDataValues, loLocations and laData are all
        ' aligned to it position by position.
        laIncluded = New LORDATIX.Collections.FixedList(Of Integer)(aoView.GetIndex(DataViewIndex.Filtered).Array, True)

        Select Case aiMeasurement
            Case eDataSource.ThermalProfile
                Dim loResults As (Single(), eUnit) = aoView.GetDataSingle(eDataSource.ThermalProfile)
                InputDataInfo.SetUnit(loResults.Item2, False)
                ' GetValues picks the values at the included indexes, so laDataValues(i) belongs
                ' to view row laIncluded(i).
                laDataValues = loResults.Item1.GetValues(laIncluded.AsSegment())
                loSetup.Distribution = True
                loSetup.Correlation = True
                loSetup.SublotsDistribution = True
                ' We won't do coverage for ThermalProfile measurement.

            Case eDataSource.ThermalProfileIndex

                Dim loResults As (Single(), eUnit) = aoView.GetDataSingle(eDataSource.ThermalProfileIndex)
                InputDataInfo.SetUnit(loResults.Item2, False)
                ' The included list is cleaned against the index values before the values are
                ' picked, so laDataValues follows the cleaned list.
                MachineAnalyzer.CleanFilterResults(laIncluded, loResults.Item1)
                laDataValues = loResults.Item1.GetValues(laIncluded.AsSegment())
                loSetup.Distribution = True
                loSetup.Correlation = True
                loSetup.BasicCoverage = True
                loSetup.SublotsCoverage = True
                loSetup.SublotsDistribution = True
                ' A transverse semivariogram per sublot is computed only when the project setting
                ' asks for it.
                loSetup.SublotsSemivariogram = CurrentMachineProject.AnalysisSettings.IncludeSVG.GetValue()
                ' loThermalSpec is dereferenced here, so this branch expects the index
                ' measurement's spec to be a DataSpecTemperature.
                loSetup.Differential = loThermalSpec.DifferentialThresholds.IsEnabled.GetValue()

        End Select

        ' With no included rows, no overall results are added. lbSuccess stays True, so sublot
        ' analysis still runs over an empty location set.
        If laIncluded.Count = 0 Then
            loLocations = New ArrayResult(0)
            loLocations.SpatialReference = aoView.SpatialReference
            lbSuccess = True
        ElseIf Not CancelToken.IsCancellationRequested Then
            '
            ' Determine the correct inclusion/exclusion areas...
            '
            Array.Resize(laData, laIncluded.Count)
            ' Locations come back in laIncluded order, so record i gets value i and location i.
            loLocations = aoView.GetLocations(laIncluded.AsSegment(), Nothing)

            For liPtr As Integer = 0 To laIncluded.Count - 1
                laData(liPtr).Value = laDataValues(liPtr)
                laData(liPtr).X = loLocations.X(liPtr)
                laData(liPtr).Y = loLocations.Y(liPtr)
            Next

            ' Each overall result gets a fresh key from ReaderUtils.
            loAnalysis = New AnalysisResults(aiMeasurement, eCoverageType.PaverCoverage, ReaderUtils.CreateKey())
            '
            ' Run Basic measurements ....
            '
            If lbSuccess AndAlso loSetup.Distribution Then
                StatusInfo.Analysis = Strings.Distribution
                StatusInfo.Measurement = MachineProject.MeasurementToString(aiMeasurement)
                StatusInfo.Update()

                loAnalysis.Statistics = New Statistics(aiMeasurement, InputDataInfo.NumericInfo.Unit)
                ' A False from RunStats stops every later stage, including sublots, and the
                ' overall results are not added.
                lbSuccess = RunStats(loAnalysis, laData, Nothing, Nothing)
                If lbSuccess Then RunAcceptance(laData, loAnalysis.Statistics, aoDataSpec.Overall)
            End If

            If lbSuccess AndAlso loSetup.Correlation Then

                ' Keys are gathered per spot test type. The list capacity is the total number of
                ' spot tests.
                Dim loKeys As New List(Of String)(CurrentProject.SpotTests.Count)
                For Each loType As SpotTestType In CurrentProject.SpotTestTypes.Items
                    loKeys.Clear()
                    For Each loTest As SpotTest In CurrentProject.SpotTests.Where(Function(item) item.TestTypeKey.GetValue() = loType.Key)
                        ' Only tests belonging to this fixed test group key take part in
                        ' correlation.
                        If loTest.TestGroupKey.GetValue() = "DD47A52B-FABA-4089-8B1E-69C3D25C23D0" Then
                            loKeys.Add(loTest.Key)
                        End If
                    Next loTest
                    ' Correlation needs at least three matching tests of a type. Types with two or
                    ' fewer are skipped.
                    If loKeys.Count > 2 Then
                        ' The radius is read in meters, as the data locations are.
                        Dim lfCoverageRadius As Single = CurrentMachineProject.AnalysisSettings.Radius.GetValue(eUnit.Distance_m)
                        Dim loCorrelation As New CorrelationResults

                        StatusInfo.Analysis = Strings.Correlation
                        StatusInfo.Measurement = MachineProject.MeasurementToString(aiMeasurement)
                        StatusInfo.Update()

                        lbSuccess = RunCorrelation(CurrentProject.SpotTests,
                                                   loKeys, loCorrelation, loLocations.SpatialReference, laData, lfCoverageRadius, aiMeasurement)

                        If lbSuccess Then
                            loAnalysis.Correlations.Add(loType.Key, loCorrelation)
                        Else
                            ' A failed correlation only drops that type's entry. lbSuccess is set
                            ' back to True so the later types and coverage still run.
                            lbSuccess = True
                        End If

                    End If
                Next loType

            End If
            '
            ' Get all coverage results.
            '
            If lbSuccess AndAlso loSetup.BasicCoverage Then
                ' Coverage is stored per operation filter key, plus the total under an
                ' empty-string key. RunCoverage always returns True, so its result is ignored.
                RunCoverage(aoView, laIncluded.AsSegment(), loAnalysis.Coverage)
            End If

            If lbSuccess Then
                ' The project's unit system is applied before the results are stored.
                loAnalysis.SetUnitSystem(CurrentMachineProject.CurrentUnits)
                aoAnalysis.OverallResults.Add(loAnalysis)
            End If

        End If
        '
        ' Run Sublot Analysis
        '
        If lbSuccess Then
            If Not CancelToken.IsCancellationRequested Then
                If CurrentMachineProject.AnalysisSettings.IncludeSublots.GetValue() Then
                    ' Sublots are visited only when a sublot stage is on. Both thermal
                    ' measurements set SublotsDistribution, so both reach this point whenever
                    ' sublots are enabled.
                    If loSetup.SublotsDistribution OrElse loSetup.SublotsSemivariogram Then

                        ' The sublot length is read in meters, the same unit as the data
                        ' locations.
                        Dim lfLinearLength As Single = CurrentMachineProject.AnalysisSettings.SublotLength.GetValue(eUnit.Distance_m)

                        ' There is one sublot set per operation filter. A set built for the first
                        ' measurement is cached in aoAnalysis.Sublots under the filter key and
                        ' reused for later measurements.
                        For Each loFilter As OperationFilter In aoView.CombinedGroup.OperationFilters
                            Dim loSublots As Sublots = Nothing
                            Try
                                Dim loSublotData As MachineDataView
                                If aoAnalysis.Sublots.TryGetValue(loFilter.Key, loSublots) Then
                                    loSublotData = loSublots.DataView
                                Else
                                    ' Create Analysis data view.
                                    Dim loCombinedGroup As CombinedFilterGroup = aoView.CombinedGroup.DeepCopy()

                                    ' Every operation filter except the current one is removed
                                    ' from the copy, leaving a group that selects this operation
                                    ' only.
                                    For Each loFilterOperation As CombinedOperationFilter In loCombinedGroup.OperationFilters.Reverse
                                        If loFilterOperation.Key <> loFilter.Key Then
                                            loCombinedGroup.OperationFilters.Remove(loFilterOperation)
                                        End If
                                    Next loFilterOperation

                                    ' The sublot view is derived from the analysed view and uses
                                    ' the single-operation group.
                                    loSublotData = New MachineDataView(aoView, loCombinedGroup, True)
                                    loSublots = New LinearSublotsBuilder With {.DataView = loSublotData,
                                                                               .SublotLength = lfLinearLength,
                                                                               .Units = CurrentMachineProject.CurrentUnits}.Build()

                                    ' The set is cached before it is analysed, so the next
                                    ' measurement finds the same sublots and view.
                                    aoAnalysis.Sublots.Add(loFilter.Key, loSublots)
                                    ' Cancelling here leaves the loop before the newly built
                                    ' sublots are analysed.
                                    If CancelToken.IsCancellationRequested Then Exit For

                                End If
                                ' The values and locations passed are the overall included
                                ' records, not loSublotData's. SourceArray maps a record position
                                ' back to its view row.
                                AnalyzeSublots(loSetup, aiMeasurement, laDataValues, loSublotData, loLocations, laIncluded.SourceArray, loSublots, loFilter.LocationFilters, aoDataSpec)
                            Catch ex As Exception
                                ' An exception in one operation's sublots is recorded and the loop
                                ' moves on to the next operation. lbSuccess is not affected.
                                Instrumentation.AddException(Of PaverAnalyzer)(ex)
                            End Try
                        Next loFilter

                    End If
                End If
            End If
        End If

        Return lbSuccess
    End Function

    ''' <summary>
    ''' For each sublot polygon, picks the included records that lie inside it and runs the enabled
    ''' stages on them. The successful results go into one collection, which is stored on the
    ''' Sublots under a key made from coverage type and measurement.
    ''' </summary>
    Private Sub AnalyzeSublots(aoSetup As Setup,
                               aiMeasurement As eDataSource,
                               afDataValues() As Single,
                               aoView As MachineDataView,
                               aoDataLocations As ArrayResult,
                               aiGroupIndexes() As Integer,
                               aoSublots As Sublots,
                               aoLocationFilters As LocationFilterCollection,
                               aoSpec As DataSpec)

        Dim lbSuccess As Boolean
        Dim loResults As AnalysisResults
        Dim laSublotData() As NativeMethods.GenericICDataRecord
        Dim loAnalysisCollection As AnalysisResultsCollection
        ' This is all data (filtered and un-filtered) hence the un-filtered are included in the stats calculations.
        Dim liSublotMatches() As Integer = New Integer(afDataValues.Length - 1) {}

        StatusInfo.Analysis = Strings.Sublots
        StatusInfo.Measurement = MachineProject.MeasurementToString(aiMeasurement)
        StatusInfo.Update()

        loAnalysisCollection = New AnalysisResultsCollection

        For Each loSublot As Sublot In aoSublots.Definitions

            Dim liCount As Integer
            Dim loSublotMatches As ArraySegment(Of Integer)
            Dim loDataMatchesForSublots As ArraySegment(Of Integer)
            Dim loSublotConverted As ArrayResult

            ' Cancelling stops before the next sublot, but the partial collection is still stored
            ' after the loop.
            If CancelToken.IsCancellationRequested Then Exit For

            lbSuccess = False

            ' Sublot corners are converted into the data's spatial reference. If conversion fails,
            ' liCount is 0 and the sublot takes the sparse branch.
            loSublotConverted = Utils.ConvertLocations(loSublot.ActualEastings.GetValues(), loSublot.ActualNorthings.GetValues(), aoSublots.SpatialReference, aoDataLocations.SpatialReference)
            If loSublotConverted.Result = eConversionResult.Success Then
                Dim loLocationFilter As New LocationFilter
                loLocationFilter.ActualEastings.SetValues(loSublotConverted.X)
                loLocationFilter.ActualNorthings.SetValues(loSublotConverted.Y)
                ' liSublotMatches holds positions in afDataValues and aoDataLocations, not view
                ' rows.
                liCount = loLocationFilter.Filter(aoDataLocations.X, aoDataLocations.Y, liSublotMatches)
            Else
                liCount = 0
            End If

            loResults = New AnalysisResults(aiMeasurement, eCoverageType.PaverCoverage, loSublot.Key.GetValue())
            loResults.Statistics = New Statistics(aiMeasurement, InputDataInfo.NumericInfo.Unit)

            Dim loThermalSpec As DataSpecTemperature

            ' Three or more matches are needed. A sublot with 0 to 2 points gets empty statistics
            ' data and no semivariogram.
            If liCount > 2 Then
                loSublotMatches = New ArraySegment(Of Integer)(liSublotMatches, 0, liCount)
                ' Each match position is mapped to its view row for the stages that read the view
                ' directly. Match positions {0, 3} with aiGroupIndexes {10, 11, 15, 20} give rows
                ' {10, 20}.
                loDataMatchesForSublots = New ArraySegment(Of Integer)(aiGroupIndexes.GetValues(loSublotMatches))

                ReDim laSublotData(liCount - 1)
                For liPtr As Integer = 0 To liCount - 1
                    ' Pass number -1 is written to every record, as RunCoverage does for its
                    ' records.
                    laSublotData(liPtr).PassNo = -1
                    laSublotData(liPtr).Value = afDataValues(liSublotMatches(liPtr))
                    laSublotData(liPtr).X = aoDataLocations.X(liSublotMatches(liPtr))
                    laSublotData(liPtr).Y = aoDataLocations.Y(liSublotMatches(liPtr))
                Next
            Else
                laSublotData = {}
                loSublotMatches = New ArraySegment(Of Integer)
                loDataMatchesForSublots = New ArraySegment(Of Integer)
            End If

            loThermalSpec = Nothing
            ' For ThermalProfile this stays Nothing. That measurement enables none of the stages
            ' below that read the spec without a null check.
            If aiMeasurement = eDataSource.ThermalProfileIndex Then loThermalSpec = TryCast(aoSpec, DataSpecTemperature)

            If aoSetup.SublotsDistribution Then
                If aoSetup.Differential Then
                    ' The null-conditional operators pass Nothing when there is no temperature
                    ' spec.
                    lbSuccess = RunStats(loResults, laSublotData, loThermalSpec?.DifferentialThresholds, loThermalSpec?.DifferentialPricing)
                Else
                    lbSuccess = RunStats(loResults, laSublotData, Nothing, Nothing)

                End If
                If lbSuccess Then RunAcceptance(laSublotData, loResults.Statistics, aoSpec.Overall)
                ' The sublot's start distance and length are copied into the differentials, units
                ' first and then values.
                If aoSetup.Differential AndAlso loResults.Differentials IsNot Nothing Then
                    loResults.Differentials.StartDistance.NumericInfo.InitializeUnits(loSublot.StartDistance.NumericInfo)
                    loResults.Differentials.StartDistance.SetValue(loSublot.StartDistance.GetValue())
                    loResults.Differentials.Length.NumericInfo.InitializeUnits(loSublot.Length.NumericInfo)
                    loResults.Differentials.Length.SetValue(loSublot.Length.GetValue())
                End If
            End If

            ' The result is created even for sparse sublots, so they still carry an empty
            ' semivariogram result.
            If aoSetup.SublotsSemivariogram Then
                ' Init the results.
                loResults.TransverseSemivariogram = New TransverseSvgResult(loSublot, CurrentProject.CurrentUnits.UsingMetric)
            End If

            If liCount > 2 Then
                If aoSetup.SublotsSemivariogram Then
                    ' A failed semivariogram removes its result. A success sets lbSuccess even
                    ' when distribution failed.
                    If RunSemivariogramThermal(aoView, loDataMatchesForSublots, loResults.TransverseSemivariogram, loThermalSpec.Semivariogram) Then
                        lbSuccess = True
                    Else
                        loResults.TransverseSemivariogram = Nothing
                    End If
                End If

                If aoSetup.SublotsCoverage Then
                    ' Calculate Sublot Coverage.
                    lbSuccess = RunSublotCoverage(aoLocationFilters,
                                                  aoView,
                                                  loDataMatchesForSublots,
                                                  loSublotConverted,
                                                  laSublotData,
                                                  loResults.Coverage,
                                                  Not aoSublots.IsEstimated,
                                                  loThermalSpec.CoverageThresholds, loThermalSpec.CoveragePricing)
                End If

            Else
                If aoSetup.SublotsCoverage Then
                    ' This may be a partial sublot...
                    laSublotData = {} ' Clear the array
                    ' Coverage runs with an empty record array, so the native call sees only the
                    ' sublot polygon and exclusions.
                    lbSuccess = RunSublotCoverage(aoLocationFilters,
                                                  aoView,
                                                  loDataMatchesForSublots,
                                                  loSublotConverted,
                                                  laSublotData,
                                                  loResults.Coverage,
                                                  Not aoSublots.IsEstimated,
                                                  loThermalSpec.CoverageThresholds, loThermalSpec.CoveragePricing)
                Else
                    ' Without coverage, a sparse sublot is still kept, with empty statistics.
                    lbSuccess = True
                End If
            End If

            ' Only successful sublots are added. Failed ones are left out of the collection.
            If lbSuccess Then
                loResults.SetUnitSystem(CurrentMachineProject.CurrentUnits)
                loAnalysisCollection.Add(loResults)
            End If

        Next loSublot

        ' The key pairs coverage type with measurement, so each measurement on a sublot set gets
        ' its own collection.
        aoSublots.Analyses.Add(Sublots.CreateAnalysisKey(aoView.CoverageType, aiMeasurement), loAnalysisCollection)

    End Sub

    ''' <summary>
    ''' Splits the filtered rows, in view order, into runs that share a row ID. Each run whose time
    ''' span reaches the minimum stop time is recorded as a paver stop and, when stop removal is on,
    ''' adds an exclusion distance window. It also records the first row of each run as the per-pass
    ''' index. It returns True whenever it completes.
    ''' </summary>
    Private Function RunTelvorix(aoResults As ThermalProfileResults, aoView As MachineDataView, aAnalysis As MachineAnalysis) As Boolean

        Dim lbSuccess As Boolean
        Dim liDuration As Long
        Dim liRowBreak As Integer
        Dim liBeginIndex As Integer
        Dim liLastRow As Integer
        Dim loDistanceStop As PaverStopResult
        Dim liMinTicks As Long
        Dim loDistanceFilter As DistanceFilter
        Dim lbRemoveStops As Boolean
        Dim leGroupData As ArraySegment(Of Integer) = aoView.GetIndex(DataViewIndex.Filtered)
        Dim laGroupData() As Integer
        Dim laDateTimes As Long()
        Dim loLocations As ArrayResult
        Dim liPaverStatsIndexes As FixedList(Of Integer)
        Dim laRowIDs() As Integer
        Dim laDistance As (Single(), eUnit)
        Dim liPtr As Integer
        Dim lbIsStop As Boolean
        Dim liBeginTicks As Long
        Dim liEndTicks As Long
        Dim loDistanceView As MachineDataView

        If leGroupData.Count = 0 Then
            '
            ' Do nothing
            '
            lbSuccess = True
        Else

            ' The loop walks the backing array of the filtered index.
            laGroupData = leGroupData.Array
            lbRemoveStops = CurrentMachineProject.AnalysisSettings.RemovePaverStops.GetValue()
            ' MinPaverStop is in minutes. Multiplying by TicksPerMinute (600,000,000) makes it
            ' comparable to the view's DateTime ticks, so 2 minutes becomes 1,200,000,000 ticks.
            liMinTicks = CurrentMachineProject.AnalysisSettings.MinPaverStop.GetValue() * TimeSpan.TicksPerMinute
            laDateTimes = aoView.GetDataDateTimeTicks()
            loLocations = aoView.GetLocations()
            aoResults.SpatialReference = loLocations.SpatialReference
            '
            ' Find paver stops
            '
            aAnalysis.ModifiedFilterGroup = SelectedCombinedGroup.DeepCopy()
            laRowIDs = aoView.RowIDs.GetValues()
            ' The first run begins at the first filtered row. Its index opens the per-pass list,
            ' and its row ID is the one compared against.
            liBeginIndex = laGroupData(0)
            liLastRow = laGroupData(0)
            liRowBreak = laRowIDs(liBeginIndex)
            liPaverStatsIndexes = New FixedList(Of Integer)(laGroupData.Length)
            liPaverStatsIndexes.Add(liBeginIndex)
            '
            ' Get the paver distance.
            '
            laDistance = aoView.GetDataSingle(eDataSource.PaverX)

            For liPtr = 0 To laGroupData.Length - 1

                ' A change of row ID closes the current run, and the first row of the new run is
                ' recorded.
                If laRowIDs(laGroupData(liPtr)) <> liRowBreak Then
                    lbIsStop = True
                    liPaverStatsIndexes.Add(laGroupData(liPtr))
                ElseIf liPtr = laGroupData.Length - 1 Then
                    ' The final row also closes the run, so a trailing stop is measured up to the
                    ' last sample.
                    lbIsStop = True
                End If

                If lbIsStop Then
                    liBeginTicks = laDateTimes(liBeginIndex)
                    ' For a row change, the end time is the first sample of the next run, so the
                    ' duration includes the gap up to it.
                    liEndTicks = laDateTimes(laGroupData(liPtr))
                    liDuration = liEndTicks - liBeginTicks
                    '
                    ' Is it time to add a stop?
                    '
                    If liDuration >= liMinTicks Then

                        loDistanceStop = New PaverStopResult
                        ' The stop distance is the paver distance at the run's first row, in the
                        ' distance column's unit.
                        loDistanceStop.Distance.SetValue(laDistance.Item1(liBeginIndex), laDistance.Item2)
                        ' The duration is stored in whole minutes. CInt rounds half to even, so
                        ' 7.5 becomes 8 and 6.5 becomes 6.
                        loDistanceStop.Duration.SetValue(CInt(liDuration / TimeSpan.TicksPerMinute))
                        loDistanceStop.StartTime.SetValue(New Date(liBeginTicks))
                        loDistanceStop.StopTime.SetValue(New Date(liEndTicks))
                        ' The stop position is the midpoint of the run's first and last rows.
                        ' liLastRow still holds the previous row here, because it is updated after
                        ' this block.
                        loDistanceStop.X.SetValue((loLocations.X(liBeginIndex) + loLocations.X(liLastRow)) * 0.5)
                        loDistanceStop.Y.SetValue((loLocations.Y(liBeginIndex) + loLocations.Y(liLastRow)) * 0.5)
                        loDistanceStop.RowStopX.SetValue(loLocations.X(liLastRow))
                        loDistanceStop.RowStopY.SetValue(loLocations.Y(liLastRow))
                        aoResults.PaverStops.Add(loDistanceStop)

                        If lbRemoveStops Then

                            loDistanceFilter = New DistanceFilter
                            ' The user wants to remove paver stops.
                            loDistanceFilter.Exclusion.SetValue(True)
                            ' The exclusion runs from 2 m before to 8 m after the stop distance,
                            ' so a stop at 120 m excludes 118 m to 128 m.
                            loDistanceFilter.MinValue.SetValue(loDistanceStop.Distance.GetValue(eUnit.Distance_m) - 2.0F, eUnit.Distance_m)
                            loDistanceFilter.MaxValue.SetValue(loDistanceStop.Distance.GetValue(eUnit.Distance_m) + 8.0F, eUnit.Distance_m)
                            loDistanceFilter.UseMinValue.SetValue(True)
                            loDistanceFilter.UseMaxValue.SetValue(True)
                            aAnalysis.ModifiedFilterGroup.DistanceFilters.Add(loDistanceFilter)

                        End If
                    End If
                    ' The next run starts at the current row, which is the first row of the new
                    ' row ID.
                    liBeginIndex = laGroupData(liPtr)
                    liRowBreak = laRowIDs(liBeginIndex)
                    lbIsStop = False
                End If
                ' Updated last, so when a run closes this still points at that run's final row.
                liLastRow = laGroupData(liPtr)
            Next liPtr

            ' Create a view based off the group removing the stops.
            ' and keep the group data array for the stopped data view.
            If (aAnalysis.ModifiedFilterGroup IsNot Nothing) AndAlso (Not aAnalysis.ModifiedFilterGroup.IsEmpty) Then
                ' When the group has any filters, the per-pass indexes are rebuilt from the view
                ' that excludes the stops.
                loDistanceView = CurrentMachineProject.ObtainDataView(eCoverageType.PaverCoverage, aAnalysis.ModifiedFilterGroup, False, True)
                ' The list is cleared even when the new view is empty, which leaves the index
                ' empty.
                liPaverStatsIndexes.Clear()
                If loDistanceView.DataLength > 0 Then
                    leGroupData = loDistanceView.GetIndex(DataViewIndex.Filtered)
                    liRowBreak = -1
                    For Each liDataIndex As Integer In leGroupData
                        ' One row from each pass.
                        If liRowBreak <> laRowIDs(liDataIndex) Then
                            liRowBreak = laRowIDs(liDataIndex)
                            liPaverStatsIndexes.UnsafeAdd(liDataIndex)
                        End If
                    Next
                End If
            End If

            ' Holds one view row per pass, taken from the original or the stop-excluded view.
            aoResults.Index.SetValues(liPaverStatsIndexes.AsSegment())
            aoResults.SetUnitSystem(CurrentMachineProject.CurrentUnits)
            lbSuccess = True
        End If

        Return lbSuccess
    End Function

    ''' <summary>
    ''' With no operation filters, the area covered is the footprint area times the row count, and
    ''' the selection area and percentage are zero. Otherwise each operation's rows are filtered,
    ''' turned into unit-value records, clipped by its location areas and sent to the native
    ''' coverage call. Per-operation results and the summed total are stored. It always returns
    ''' True.
    ''' </summary>
    Private Overloads Function RunCoverage(aoView As MachineDataView, aoFilteredIndexes As ArraySegment(Of Integer), aoResults As IDictionary(Of String, CoverageResults)) As Boolean

        Dim lfTotalLength As Single = 0.0F
        ' Footprint height then width, in meters, as the native coverage call receives them.
        Dim laFootprint(1) As Single
        laFootprint(0) = aoView.FootprintMeters.Height
        laFootprint(1) = aoView.FootprintMeters.Width
        Dim lfLength As Single
        Dim laBinInfo() As NativeMethods.PassesBinInfo
        Dim laOutputPassData() As NativeMethods.CoverageResults
        Dim laInclusionExclusionAreas() As NativeMethods.AreaFilter
        Dim loResultAll As CoverageResults
        Dim loAreaIncluded As LORDATIX.Collections.FixedList(Of Integer)
        Dim loLocations As ArrayResult
        Dim laDataMatches() As NativeMethods.GenericICDataRecord

        '
        ' If no operations
        '   - Compute coverage area as "Required = Total" project.
        '
        ' For each operation
        '   - Compute "Required" area of each operation.
        '   - Always compute "all" passes at once.
        '   - Compute coverage area as "Required = Total".
        '
        Dim loDistanceUnits As (Single(), eUnit) = aoView.GetDataSingle(eDataSource.PaverX)

        If aoView.CombinedGroup.OperationFilters.Count = 0 Then
            lfLength = CalculateCoverageLength(aoFilteredIndexes, loDistanceUnits, aoView.FootprintMeters.Height)
            loResultAll = New CoverageResults(0)
            loResultAll.Length.SetValue(lfLength, loDistanceUnits.Item2)
            loResultAll.SelectionArea.SetValue(0.0F)
            ' A 0.3 m by 3 m footprint with 1,000 rows gives 900 m².
            loResultAll.SelectionAreaCovered.SetValue(laFootprint(0) * laFootprint(1) * aoFilteredIndexes.Count)
            loResultAll.SelectionPercentCovered.SetValue(0.0F)
        Else
            ' A single bin with lower bound 1 and upper bound -1, so one output entry is produced
            ' and index 0 is read below.
            ReDim laBinInfo(0)
            laBinInfo(0).LowerBound = 1
            laBinInfo(0).UpperBound = -1
            loResultAll = New CoverageResults(0)

            loAreaIncluded = New LORDATIX.Collections.FixedList(Of Integer)(aoFilteredIndexes.Count)

            ' Operations come from the selected group, while the check above counts the view's
            ' operation filters.
            For Each loFilter As OperationFilter In SelectedCombinedGroup.OperationFilters
                If CancelToken.IsCancellationRequested Then Exit For

                loAreaIncluded.Clear()
                ' Each operation starts from every filtered row, and its filter removes rows from
                ' the list.
                loAreaIncluded.AddRange(aoFilteredIndexes)
                loFilter.Filter(aoView, loAreaIncluded, aoView.Inputs)
                loLocations = aoView.GetLocations(loAreaIncluded.AsSegment(), Nothing)
                'create the data structure
                ReDim laDataMatches(loAreaIncluded.Count - 1)
                For liMatchPtr As Integer = 0 To laDataMatches.Length - 1
                    laDataMatches(liMatchPtr).PassNo = -1
                    ' Every record has value 1 and pass number -1, so the records differ only in
                    ' location.
                    laDataMatches(liMatchPtr).Value = 1.0#
                    laDataMatches(liMatchPtr).X = loLocations.X(liMatchPtr)
                    laDataMatches(liMatchPtr).Y = loLocations.Y(liMatchPtr)
                Next liMatchPtr

                Dim lilengths As Integer = 0
                ' Without an inclusion polygon, no areas are passed and the native call uses the
                ' footprints alone.
                If loFilter.LocationFilters.Inclusion.Source.GetValue() = eLocationFilterSource.None OrElse
                   loFilter.LocationFilters.Inclusion.ActualEastings.Length = 0 OrElse
                   loFilter.LocationFilters.Inclusion.ActualNorthings.Length = 0 Then

                    laInclusionExclusionAreas = {}
                Else
                    ' The array is sized for all location filters. lilengths counts the slots
                    ' filled, and only that count is passed on.
                    ReDim laInclusionExclusionAreas(loFilter.LocationFilters.Count - 1)

                    For Each loInclusionArea As LocationFilter In loFilter.LocationFilters.Where(Function(item) item.Source.GetValue() <> eLocationFilterSource.None)
                        ' loLocations is reused for the converted polygon. The record locations
                        ' were already copied into laDataMatches.
                        loLocations = Projection.ArrayConversion(loInclusionArea.ActualEastings.GetValues(), loInclusionArea.ActualNorthings.GetValues(), loInclusionArea.SpatialReference, loLocations.SpatialReference)
                        If loLocations.Result = LORDATIX.GeoFramework.eConversionResult.Success Then

                            ' A polygon whose conversion fails leaves its slot unfilled and
                            ' uncounted.
                            laInclusionExclusionAreas(lilengths).Initialize()
                            If loInclusionArea.IsExclusion.GetValue() Then
                                laInclusionExclusionAreas(lilengths).IsExclusion = eLORDATIXYesNo.isYES
                            Else
                                laInclusionExclusionAreas(lilengths).IsExclusion = eLORDATIXYesNo.isNO
                            End If
                            laInclusionExclusionAreas(lilengths).NumberOfVertices = loLocations.Length

                            Array.Copy(loLocations.X, laInclusionExclusionAreas(lilengths).X, laInclusionExclusionAreas(lilengths).NumberOfVertices)
                            Array.Copy(loLocations.Y, laInclusionExclusionAreas(lilengths).Y, laInclusionExclusionAreas(lilengths).NumberOfVertices)
                            lilengths += 1

                        End If
                    Next
                End If

                ' One output entry per bin.
                ReDim laOutputPassData(laBinInfo.Length - 1)
                If CancelToken.IsCancellationRequested Then Exit For
                If NativeMethods.CallCoverage(laFootprint, laDataMatches.Length, laBinInfo.Length,
                                              lilengths, laBinInfo, laDataMatches,
                                              laInclusionExclusionAreas, laOutputPassData) Then

                    lfLength = CalculateCoverageLength(loAreaIncluded.AsSegment(), loDistanceUnits, aoView.FootprintMeters.Height)
                    Dim loResult As New CoverageResults(0)

                    loResult.SelectionArea.SetValue(laOutputPassData(0).RequiredArea)
                    ' With areas, the covered area is capped at the required area. Without them,
                    ' the raw covered area is used.
                    If laInclusionExclusionAreas.Length = 0 Then
                        loResult.SelectionAreaCovered.SetValue(laOutputPassData(0).AreaCovered)
                    Else
                        loResult.SelectionAreaCovered.SetValue(Math.Min(laOutputPassData(0).RequiredArea, laOutputPassData(0).AreaCovered))
                    End If
                    ' A required area of 400 m² with 380 m² covered gives 95%. The percentage is
                    ' capped at 100.
                    loResult.SelectionPercentCovered.SetValue(Math.Min(100.0F, 100.0F * (loResult.SelectionAreaCovered.GetValue() / loResult.SelectionArea.GetValue())))
                    loResult.Length.SetValue(lfLength, loDistanceUnits.Item2)

                    aoResults.Add(loFilter.Key, loResult)
                    lfTotalLength += lfLength
                    ' The totals accumulate only operations whose native call succeeded.
                    loResultAll.SelectionArea.Add(loResult.SelectionArea.GetValue())
                    loResultAll.SelectionAreaCovered.Add(loResult.SelectionAreaCovered.GetValue())
                End If
            Next loFilter
            loResultAll.Length.SetValue(lfTotalLength, loDistanceUnits.Item2)
            loResultAll.SelectionPercentCovered.SetValue(Math.Min(100.0F, 100.0F * (loResultAll.SelectionAreaCovered.GetValue() / loResultAll.SelectionArea.GetValue())))
        End If
        ' The total is always stored under the empty-string key, whichever branch ran.
        aoResults.Add(String.Empty, loResultAll)
        Return True

    End Function

    ''' <summary>
    ''' Runs the transverse semivariogram into aoResults. It rounds the standard deviation and TSV
    ''' index to one decimal, divides each by its severe-start threshold and combines them into TSI.
    ''' It then categorises the three values and prices TSI. For sigma 12.34 with threshold 20 and
    ''' TSV 3.46 with threshold 7, TSI = 0.77 × (50 × 0.615 + 50 × 0.5) = 42.9275, which rounds to
    ''' 42.9.
    ''' </summary>
    Private Shared Function RunSemivariogramThermal(aoView As MachineDataView, aSublotIndexes As ArraySegment(Of Integer), aoResults As TransverseSvgResult, aoSpec As SpecTargetSemivariogram) As Boolean

        TransverseSemivariogram.Analyze(aoView, aSublotIndexes, aoResults)

        Dim lfSigmaIndex As Single
        Dim lfTsvIndex As Single
        Dim lfTsi As Single
        Dim leSigmaUnits As eUnit
        Dim loSpecRange As SpecThreshold

        Dim lfSigmaRoundedOff As Single = aoResults.SampleStandardDeviation.GetValue()
        ' Rounding away from zero turns 12.25 into 12.3.
        lfSigmaRoundedOff = CSng(Math.Round(lfSigmaRoundedOff, 1, MidpointRounding.AwayFromZero))
        leSigmaUnits = aoResults.SampleStandardDeviation.NumericInfo.Unit.ID

        Dim lfTsvRoundedOff As Single = aoResults.Tsvi.GetValue()
        lfTsvRoundedOff = CSng(Math.Round(lfTsvRoundedOff, 1, MidpointRounding.AwayFromZero))

        ' The threshold is read in sigma's own unit, so the ratio has no unit.
        lfSigmaIndex = lfSigmaRoundedOff / aoSpec.StdDevSevereStart.Threshold.GetValue(leSigmaUnits)
        lfTsvIndex = lfTsvRoundedOff / aoSpec.TsvSevereStart.Threshold.GetValue()
        lfTsi = 0.77F * ((50.0F * lfSigmaIndex) + (50.0F * lfTsvIndex))
        ' A capped TSI stays at exactly 100, without rounding.
        If lfTsi > 100.0F Then
            lfTsi = 100.0F
        Else
            lfTsi = CSng(Math.Round(lfTsi, 1, MidpointRounding.AwayFromZero))
        End If
        aoResults.Tsi.SetValue(lfTsi)

        ' Categories are set only when the spec is active. Pricing below is checked on its own
        ' switch.
        If aoSpec.IsActive Then
            ' Spec / Categorize Sigma...
            loSpecRange = aoSpec.StdDevSpecification.Categorize(lfSigmaRoundedOff, leSigmaUnits)
            If loSpecRange IsNot Nothing Then
                aoResults.StdDevCategoryKey.SetValue(loSpecRange.Key)
            End If

            ' Spec / Categorize TSV...
            loSpecRange = aoSpec.TsvSpecification.Categorize(lfTsvRoundedOff)
            If loSpecRange IsNot Nothing Then
                aoResults.TsvCategoryKey.SetValue(loSpecRange.Key)
            End If

            ' Spec / Categorize TSI...
            loSpecRange = aoSpec.TsiSpecification.Categorize(lfTsi)
            If loSpecRange IsNot Nothing Then
                aoResults.TsiCategoryKey.SetValue(loSpecRange.Key)
            End If
        End If

        If aoSpec.TsiPricing.IsEnabled.GetValue() Then
            ' Evaluate Pay adjustment if any...
            aoResults.PriceAdjustment = aoSpec.TsiPricing.CalculatePriceAdjustment(lfTsi)
        End If

        ' Always returns True, so callers keep the semivariogram result.
        Return True
    End Function

    ''' <summary>
    ''' Uses the sublot polygon as the inclusion area in slot 0 and adds each exclusion filter,
    ''' clipped to the sublot, as a further slot. It then calls native coverage with one pass bin.
    ''' Percentage, category and pricing are set only when abIsRequiredArea is True. It always
    ''' returns True, but the result is added only when the native call succeeds and every
    ''' conversion succeeded.
    ''' </summary>
    Private Function RunSublotCoverage(aoLocationFilters As LocationFilterCollection,
                                       aoGroupView As MachineDataView,
                                       aoSublotMatches As ArraySegment(Of Integer),
                                       aoSublotGeometry As ArrayResult,
                                       aoData() As NativeMethods.GenericICDataRecord,
                                       aoResults As IDictionary(Of String, CoverageResults),
                                       abIsRequiredArea As Boolean,
                                       aoCoverageSpec As SpecThresholdCollection, aCoveragePricing As SpecPricingCollection) As Boolean

        Dim laFootprintDims(1) As Single
        Dim laBinInfo() As NativeMethods.PassesBinInfo
        Dim laOutputPassData() As NativeMethods.CoverageResults
        Dim laInclusionExclusionAreas() As NativeMethods.AreaFilter
        Dim sublotPoly As NetTopologySuite.Geometries.Polygon
        Dim inclusionExclusionPoly As NetTopologySuite.Geometries.Polygon
        Dim coordinates() As NetTopologySuite.Geometries.Coordinate

        Dim interSectionGeometry As Geometry = Nothing
        ' One more coordinate than there are vertices, so the ring closes on the first vertex as
        ' an NTS LinearRing needs.
        coordinates = New Coordinate(aoSublotGeometry.X.Length) {}
        For i As Integer = 0 To aoSublotGeometry.X.Length - 1
            coordinates(i) = New Coordinate(aoSublotGeometry.X(i), aoSublotGeometry.Y(i))
        Next

        coordinates(aoSublotGeometry.X.Length) = New Coordinate(aoSublotGeometry.X(0), aoSublotGeometry.Y(0))
        sublotPoly = New Polygon(New LinearRing(coordinates))

        laFootprintDims(0) = aoGroupView.FootprintMeters.Height
        laFootprintDims(1) = aoGroupView.FootprintMeters.Width

        Dim loInputs As New FilterInputs(CurrentMachineProject.ImportedFiles, CurrentMachineProject.LookupTables(eLookupTable.File))
        ReDim laBinInfo(0)
        laBinInfo(0).LowerBound = 1
        laBinInfo(0).UpperBound = -1
        ReDim laOutputPassData(0)

        ' Slot 0 holds the sublot and the later slots hold clipped exclusions. liIndex counts the
        ' slots used and is passed as the area count.
        ReDim laInclusionExclusionAreas(aoLocationFilters.Count - 1)

        ' The sublot polygon is the inclusion area.
        laInclusionExclusionAreas(0).Initialize()
        laInclusionExclusionAreas(0).IsExclusion = eLORDATIXYesNo.isNO
        ' The vertex count includes the closing point.
        laInclusionExclusionAreas(0).NumberOfVertices = aoSublotGeometry.Length + 1
        For i As Integer = 0 To aoSublotGeometry.Length - 1
            laInclusionExclusionAreas(0).X(i) = aoSublotGeometry.X(i)
            laInclusionExclusionAreas(0).Y(i) = aoSublotGeometry.Y(i)
        Next
        laInclusionExclusionAreas(0).X(aoSublotGeometry.Length) = laInclusionExclusionAreas(0).X(0)
        laInclusionExclusionAreas(0).Y(aoSublotGeometry.Length) = laInclusionExclusionAreas(0).Y(0)

        Dim liIndex As Integer = 1

        Dim laDistance As (Single(), eUnit)
        laDistance = aoGroupView.GetDataSingle(eDataSource.PaverX)

        ' Only exclusion filters that have a source take part. Inclusion filters are replaced by
        ' the sublot polygon.
        For Each loLocationFilter As LocationFilter In aoLocationFilters.Where(Function(item) item.IsExclusion.GetValue() AndAlso (item.Source.GetValue() <> eLocationFilterSource.None))

            Dim loLameResults As ArrayResult = Utils.ConvertLocations(loLocationFilter.ActualEastings.GetValues(), loLocationFilter.ActualNorthings.GetValues(), loLocationFilter.SpatialReference, aoSublotGeometry.SpatialReference)
            ' Perform the check for all exclusions (filter only the sublotmatches...)

            If loLameResults.Result <> eConversionResult.Success Then
                ' Any failed conversion drops every area. That skips the native call, so this
                ' sublot gets no coverage entry.
                laInclusionExclusionAreas = Nothing
                Exit For
            End If

            ReDim coordinates(loLameResults.Length)
            For i As Integer = 0 To coordinates.Length - 2
                coordinates(i) = New Coordinate(loLameResults.X(i), loLameResults.Y(i))
            Next
            coordinates(coordinates.Length - 1) = New Coordinate(coordinates(0).X, coordinates(0).Y)
            inclusionExclusionPoly = New Polygon(New LinearRing(coordinates))
            interSectionGeometry = Nothing
            Try
                ' Intersecting with the sublot keeps only the part of the exclusion inside it. An
                ' exception leaves no area for this filter.
                interSectionGeometry = inclusionExclusionPoly.Intersection(sublotPoly)
            Catch ex As Exception
                ' leave interSectionGeometry as Nothing
            End Try
            ' Check that we don't have a polygon with zero coordinate.
            Dim r As Polygon = TryCast(interSectionGeometry, Polygon)
            ' Only a Polygon intersection with ring points is used. An empty result or any other
            ' geometry type adds nothing.
            If r?.ExteriorRing.NumPoints > 0 Then
                laInclusionExclusionAreas(liIndex).Initialize()
                laInclusionExclusionAreas(liIndex).IsExclusion = eLORDATIXYesNo.isYES
                laInclusionExclusionAreas(liIndex).NumberOfVertices = interSectionGeometry.NumPoints
                ' Only the exterior ring's points are copied.
                For i As Integer = 0 To r.ExteriorRing.NumPoints - 1
                    Dim pt As Coordinate = r.ExteriorRing.GetCoordinateN(i)
                    laInclusionExclusionAreas(liIndex).X(i) = pt.X
                    laInclusionExclusionAreas(liIndex).Y(i) = pt.Y
                Next
                liIndex += 1
            End If
        Next

        ' When the spatial system can't be converted there is no coverage result.
        If laInclusionExclusionAreas IsNot Nothing AndAlso
           NativeMethods.CallCoverage(laFootprintDims, aoData.Length, laBinInfo.Length, liIndex,
                                      laBinInfo, aoData, laInclusionExclusionAreas, laOutputPassData) Then

            Dim lfLength As Single
            Dim lfPercent As Single

            lfLength = CalculateCoverageLength(aoSublotMatches, laDistance, aoGroupView.FootprintMeters.Height)
            Dim loResult As New CoverageResults(0)
            ' True when at least one clipped exclusion was added.
            loResult.ContainsExclusion.SetValue(liIndex > 1)
            loResult.Length.SetValue(lfLength, laDistance.Item2)
            ' The covered area is capped at the required area and stored in square meters.
            loResult.SelectionAreaCovered.SetValue(Math.Min(laOutputPassData(0).RequiredArea, laOutputPassData(0).AreaCovered), eUnit.Area_m2)

            If abIsRequiredArea Then
                loResult.SelectionArea.SetValue(laOutputPassData(0).RequiredArea, eUnit.Area_m2)
                ' Areas under 0.001 m² give 0 percent instead of dividing by a near-zero area.
                If loResult.SelectionArea.GetValue() < 0.001 OrElse loResult.SelectionAreaCovered.GetValue() < 0.001 Then
                    lfPercent = 0.0F
                Else
                    lfPercent = Math.Min(100.0F, 100.0F * (loResult.SelectionAreaCovered.GetValue() / loResult.SelectionArea.GetValue()))
                End If
                loResult.SelectionPercentCovered.SetValue(lfPercent)

                If aoCoverageSpec.IsEnabled.GetValue() Then
                    ' Spec / Categorize.
                    Dim loSpecRange As SpecThreshold = aoCoverageSpec.Categorize(lfPercent)
                    If loSpecRange IsNot Nothing Then
                        loResult.CategoryKey.SetValue(loSpecRange.Key)
                    End If
                End If

                If aCoveragePricing.IsEnabled.GetValue() Then
                    ' Evaluate Pay adjustment if any...
                    loResult.PriceAdjustment = aCoveragePricing.CalculatePriceAdjustment(lfPercent)
                End If

            End If
            ' Each call adds one entry, under the empty-string key.
            aoResults.Add(String.Empty, loResult)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns the total length of the project/surface/sublot/etc. from the sorted unique distances,
    ''' counting a gap wider than two sample lengths as a single sample length.
    ''' </summary>
    Private Shared Function CalculateCoverageLength(aoMatches As ArraySegment(Of Integer),
                                                    aoDistances As (Single(), eUnit),
                                                    aSampleLength As Single) As Single
        '
        ' Get the unique distance measurements.
        '
        Dim lfReturnVal As Single

        ' Zero matches give zero length. A single match counts as one sample length.
        If aoMatches.Count = 0 Then
            lfReturnVal = 0.0F
        ElseIf aoMatches.Count = 1 Then
            ' A single match is one sample length, converted from meters like the steps below.
            UnitConversion.ConvertScalar(aSampleLength, lfReturnVal, eUnit.Distance_m, aoDistances.Item2)
        Else
            Dim laOrderedDistance() As Single
            Dim lfSampleLength As Single

            ' The sample length is converted from meters to the distance column's unit. If that
            ' conversion fails, the length is 0.
            If UnitConversion.ConvertScalar(aSampleLength, lfSampleLength, eUnit.Distance_m, aoDistances.Item2) = False Then
                lfReturnVal = 0.0F
            Else
                ReDim laOrderedDistance(aoMatches.Count - 1)
                For liPtr As Integer = 0 To laOrderedDistance.Length - 1
                    laOrderedDistance(liPtr) = aoDistances.Item1(aoMatches(liPtr))
                Next

                ' Sorting lets equal distances sit together, so each distinct distance is counted
                ' once.
                Array.Sort(laOrderedDistance)

                ' Starting at Single.MinValue makes the first step huge, so the first distinct
                ' distance always adds one sample length.
                Dim lfLastDistance As Single = Single.MinValue
                Dim lfDoubleStep As Single = lfSampleLength * 2.0F
                Dim lfTotalDistance As Single = 0.0F
                Dim lfStepSize As Single

                ' With a 0.3 m sample and distances [10.0, 10.2, 10.2, 11.5, 11.7], the steps add
                ' 0.3, 0.2, then 0.3 for the 1.3 m gap, then 0.2, for 1.0 in total.
                For Each lfDistance As Single In laOrderedDistance
                    If lfLastDistance <> lfDistance Then
                        lfStepSize = lfDistance - lfLastDistance
                        ' A step wider than two sample lengths is treated as a gap and counts as
                        ' one sample length.
                        If lfStepSize > lfDoubleStep Then
                            lfTotalDistance += lfSampleLength
                        Else
                            lfTotalDistance += lfStepSize
                        End If
                        lfLastDistance = lfDistance
                    End If
                Next

                lfReturnVal = lfTotalDistance
            End If
        End If

        Return lfReturnVal
    End Function

#End Region ' Constructors, Properties and Methods

    ''' <summary>
    ''' Flags chosen per measurement in AnalyzeMeasurement and passed to AnalyzeSublots to switch
    ''' each analysis stage on. Every flag defaults to False.
    ''' </summary>
    Private Class Setup

        Public Differential As Boolean
        Public Distribution As Boolean
        Public BasicCoverage As Boolean
        Public Semivariogram As Boolean
        Public Correlation As Boolean
        Public SublotsDistribution As Boolean
        Public SublotsSemivariogram As Boolean
        Public SublotsCoverage As Boolean

    End Class

End Class

#End Region ' Paver Analyzer Class
