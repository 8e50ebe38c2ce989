' Runs the compactor analyses of one machine project and adds their results to a MachineAnalysis.
' Analyze chooses the coverage views in order: full coverage, then placement date, then one view
' per pass built from the placement-date view. AnalyzeView picks a spec target for each configured
' measurement and calls AnalyzeMeasurement. AnalyzeMeasurement fills a Setup with the analyses to
' run, then computes statistics and acceptance, spot-test correlation and pass-count coverage, and
' finally builds or reuses sublots and passes them to AnalyzeSublots. Shared state is set by
' Analyze before each view: CurrentCoverageType, CurrentPass and SelectedCombinedGroup, plus the
' base class's CancelToken, StatusInfo and InputDataInfo; native routines do the coverage,
' compaction-curve and semivariogram arithmetic.
Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.Globalization
Imports System.Threading
Imports NetTopologySuite.Geometries
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.Extensions
Imports LORDATIX.GeoFramework
Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports Norrilia.Readers

''' <summary>
''' One instance is bound to the project and machine project given to the constructor, and every
''' step reads its settings, legends, units and spot tests from them.
''' </summary>
Friend NotInheritable Class CompactorAnalyzer
    Inherits MachineAnalyzer
    ''' <summary>
    ''' An object used to specify which analysis to complete.
    ''' </summary>
    Private Class Setup
        ''' <summary>
        ''' Every flag starts False on each new Setup; AnalyzeMeasurement sets them from the
        ''' measurement and the current coverage type, and the later blocks of AnalyzeMeasurement
        ''' and AnalyzeSublots test them to decide what runs.
        ''' </summary>
        Public Distribution As Boolean
        ''' <summary>
        ''' Set only for the Pass measurement under full coverage. It gates RunCoverage, and when
        ''' the view has no pass data it makes records carry pass number 1 instead of -1.
        ''' </summary>
        Public FullCoverage As Boolean
        Public Semivariogram As Boolean
        ''' <summary>
        ''' Gates the correlation of the group's records against the project's spot tests, done once
        ''' per spot test type.
        ''' </summary>
        Public Correlation As Boolean
        ''' <summary>
        ''' Per-sublot compaction curve; it still needs more than two points in the sublot and a
        ''' highest pass above 2 before it runs.
        ''' </summary>
        Public SublotsCompactionCurve As Boolean
        Public SublotsDistribution As Boolean
        ''' <summary>
        ''' Copied from the project's IncludeSVG setting, so a sublot semivariogram runs only when
        ''' that setting is on.
        ''' </summary>
        Public SublotsSemivariogram As Boolean
        ''' <summary>
        ''' Per-sublot pass-count coverage, skipped for sublots marked as estimated.
        ''' </summary>
        Public SublotsCoverage As Boolean
        Public SublotsHeatLoss As Boolean
    End Class

#Region "Fields and Properties - Private"

    Private _CurrentProject As Project
    Private _CurrentMachineProject As MachineProject

    ''' <summary>
    ''' Set by Analyze at each call; RunCoverage walks this group's operation filters, not the
    ''' view's own group.
    ''' </summary>
    Private _SelectedCombinedGroup As CombinedFilterGroup
    ''' <summary>
    ''' Set immediately before each AnalyzeView call; AnalyzeMeasurement reads it to choose the
    ''' Setup flags, the result key and which spot tests to correlate.
    ''' </summary>
    Private _CurrentCoverageType As eCoverageType
    ''' <summary>
    ''' Only meaningful while the coverage type is Pass: it becomes the result key and selects spot
    ''' tests recorded for the same pass.
    ''' </summary>
    Private _CurrentPass As Integer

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

    Private Property CurrentCoverageType As eCoverageType
        Get
            Return _CurrentCoverageType
        End Get
        Set(value As eCoverageType)
            _CurrentCoverageType = value
        End Set
    End Property

    Private Property CurrentPass As Integer
        Get
            Return _CurrentPass
        End Get
        Set(value As Integer)
            _CurrentPass = value
        End Set
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Initialize an analyzer for a recorded project.
    ''' </summary>
    Public Sub New(aoProject As Project, aoMachine As MachineProject, aoStatusInfo As StatusUpdater)
        MyBase.New()
        _CurrentProject = aoProject
        _CurrentMachineProject = aoMachine
        ' StatusInfo is a base-class member; each analysis step writes its analysis name and
        ' measurement to it and calls Update so progress can be shown.
        Me.StatusInfo = aoStatusInfo
    End Sub

#End Region

    ''' <summary>
    ''' Runs the configured coverage types in a fixed order. Each block checks cancellation first,
    ''' and CurrentCoverageType is set before the view is analyzed because AnalyzeMeasurement reads
    ''' it.
    ''' </summary>
    Friend Overrides Sub Analyze(aoCombinedGroup As CombinedFilterGroup, aoResults As MachineAnalysis, aoCancelToken As CancellationToken)
        Me.CancelToken = aoCancelToken
        Me.SelectedCombinedGroup = aoCombinedGroup

        ' Full coverage runs only when it is listed in the coverage settings. Its view is analyzed
        ' with pass 0, so AnalyzeView always uses the overall spec target for it.
        If CurrentMachineProject.AnalysisSettings.Coverages.Contains(CInt(eCoverageType.FullCoverage)) Then
            If Not Me.CancelToken.IsCancellationRequested Then
                Me.CurrentCoverageType = eCoverageType.FullCoverage
                Dim loView As MachineDataView = CurrentMachineProject.ObtainDataView(eCoverageType.FullCoverage, Me.SelectedCombinedGroup, False, True)
                Me.AnalyzeView(loView, aoResults, 0)
            End If
        End If

        If CurrentMachineProject.AnalysisSettings.Coverages.Contains(CInt(eCoverageType.PlacementDate)) Then
            If Not Me.CancelToken.IsCancellationRequested Then
                ' The per-pass views below are built from this placement-date view, so they must
                ' be created and analyzed before End Using disposes it.
                Using loView As MachineDataView = CurrentMachineProject.ObtainDataView(eCoverageType.PlacementDate, Me.SelectedCombinedGroup, False, False)
                    ' ObtainDataView can yield Nothing here; the same check guards both the
                    ' placement-date analysis and the per-pass loop.
                    If loView IsNot Nothing Then
                        Me.CurrentCoverageType = eCoverageType.PlacementDate
                        Me.AnalyzeView(loView, aoResults, 0)
                    End If

                    ' Per-pass coverage is nested inside the placement-date block, so it runs only
                    ' when PlacementDate is also listed and its view exists.
                    If CurrentMachineProject.AnalysisSettings.Coverages.Contains(CInt(eCoverageType.Pass)) AndAlso loView IsNot Nothing Then
                        ' A one-element array and a single pass-count filter are reused for every
                        ' pass; each iteration replaces the selected value with the current pass
                        ' number.
                        Dim oaPassNo(0) As Integer
                        Dim loCombinedGroup As New CombinedFilterGroup

                        Dim loPassFilter = New FilterParameterInt32
                        loPassFilter.IsApplicable.SetValue(True)
                        loPassFilter.IsSelected.SetValue(True)
                        loCombinedGroup.DataFilter.Add(eFilterVariable.PassCount, loPassFilter)

                        ' Runs passes 1 to MaxPass. For MaxPass 3 three views are analyzed, and
                        ' their results are keyed "1", "2" and "3"; a MaxPass of 0 analyzes
                        ' nothing.
                        For lnPass As Integer = 1 To loView.MaxPass
                            ' Exit Sub leaves both Using blocks, so the placement-date view is
                            ' still disposed on cancellation.
                            If Me.CancelToken.IsCancellationRequested Then Exit Sub
                            ' CurrentPass must be set before AnalyzeView, because the result key
                            ' and the choice of spot tests read it.
                            Me.CurrentPass = lnPass
                            oaPassNo(0) = lnPass
                            loPassFilter.SelectedValues.SetValues(oaPassNo)
                            Using loDataView As New MachineDataView(loView, loCombinedGroup, True)
                                Me.CurrentCoverageType = eCoverageType.Pass
                                Me.AnalyzeView(loDataView, aoResults, lnPass)
                            End Using
                        Next
                    End If
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Analyzes spatial or date range views of the data.
    ''' </summary>
    Private Function AnalyzeView(
        aoView As MachineDataView,
        aoAnalysis As MachineAnalysis,
        aiPass As Integer) As eAnalysisStatus
        ' The result count is taken first, so success means at least one new overall result was
        ' added during this call, not merely that results exist.
        Dim lnAnalysisCount As Integer = aoAnalysis.OverallResults.Count
        Dim leStatus As eAnalysisStatus = eAnalysisStatus.Failure
        Dim loSpecTarget As SpecTargetRangePercent = Nothing
        Dim loSpec As DataSpec = Nothing

        ' Each configured measurement is analyzed in turn; measurements with no entry in the
        ' specification dictionary are skipped completely.
        For Each lnMeasurement As eDataSource In CurrentMachineProject.AnalysisSettings.Measurements
            If Me.CancelToken.IsCancellationRequested Then Exit For
            If Not CurrentMachineProject.AnalysisSettings.Specification.TryGetValue(lnMeasurement, loSpec) Then Continue For
            loSpecTarget = Nothing
            ' ICMV specs can hold per-pass targets. For pass 2, the active target whose PassCount
            ' is 2 is used; when none matches, or for pass 0, the overall target is used.
            ' SingleOrDefault throws when two active targets share a pass.
            If TypeOf loSpec Is DataSpecIcmv Then
                Dim specICMV = CType(loSpec, DataSpecIcmv)
                If aiPass > 0 Then
                    loSpecTarget = specICMV.PassTargets.SingleOrDefault(Function(item) item.PassCount = aiPass AndAlso item.IsActive)
                End If
                If loSpecTarget Is Nothing Then
                    loSpecTarget = specICMV.Overall
                End If
            Else
                loSpecTarget = loSpec.Overall
            End If

            ' Measurements the view has no data for are skipped. The Boolean returned by
            ' AnalyzeMeasurement is not used; success is read from the result count instead.
            If aoView.HasData(lnMeasurement) Then
                Me.AnalyzeMeasurement(aoView, lnMeasurement, aoAnalysis, loSpecTarget)
            End If
        Next

        If aoAnalysis.OverallResults.Count > lnAnalysisCount Then
            leStatus = eAnalysisStatus.Success
        End If

        Return leStatus
    End Function

    ''' <summary>
    ''' Runs the analysis of a specific measurement for the provided view.
    ''' </summary>
    ''' <returns>Returns a value indicating if results were produced or not.</returns>
    Private Function AnalyzeMeasurement(aoView As MachineDataView, aiMeasurement As eDataSource, aoAnalysis As MachineAnalysis,
                                        aoSpecTarget As SpecTargetRangePercent) As Boolean
        ' Becomes True when coverage, statistics or a correlation produces output. Only then is
        ' the result stored and the sublot step run.
        Dim lbCreateResults As Boolean
        Dim loInputs As Setup
        Dim laGroupDataValues() As Single = Nothing
        Dim laGroupPassCounts() As Integer = Nothing
        Dim loGroupLocations As New ArrayResult
        Dim laGroupRecords() As NativeMethods.GenericICDataRecord = Nothing
        Dim loAnalysisResults As AnalysisResults
        Dim loGroupDataIndexArray As ArraySegment(Of Integer)
        Dim loGroupDataIndexes As FixedList(Of Integer)

        ' A fresh Setup and InputDataInfo for each measurement keep flags, units and decimal
        ' digits from leaking between measurements. The statistics and the compaction curve later
        ' read InputDataInfo.
        loInputs = New Setup
        Me.InputDataInfo = New TGSingle(0)
        ' The filtered index list is shared by every later step. Values, locations and pass counts
        ' are all taken through it, so they stay aligned by position.
        loGroupDataIndexArray = aoView.GetIndex(DataViewIndex.Filtered)
        loGroupDataIndexes = New FixedList(Of Integer)(loGroupDataIndexArray.Array, True)

        ' Each branch reads the measurement's values for the filtered rows into laGroupDataValues
        ' and sets the Setup flags. The Pass branch converts integer counts; the Else branch
        ' accepts only ICMV sources.
        Select Case aiMeasurement
            ' Sublot distribution is requested only under full coverage, and per-pass views get
            ' overall distribution and correlation only. The same pattern holds for the Bv and
            ' Roller branches.
            Case eDataSource.Ai 'Density ar Electric Field
                If aoView IsNot Nothing Then
                    Dim lnValues = aoView.GetDataSingle(aiMeasurement)
                    Me.InputDataInfo.SetUnit(lnValues.Item2, False)
                    ' The list is passed to CleanFilterResults together with the values before the
                    ' filtered values are extracted, so extraction uses the list as
                    ' CleanFilterResults leaves it.
                    MachineAnalyzer.CleanFilterResults(loGroupDataIndexes, lnValues.Item1)
                    laGroupDataValues = lnValues.Item1.GetValues(loGroupDataIndexes.AsSegment)
                End If
                loInputs.Correlation = True
                loInputs.Distribution = True
                If Not CurrentCoverageType = eCoverageType.Pass Then
                    loInputs.Correlation = True
                    If CurrentCoverageType = eCoverageType.FullCoverage Then
                        loInputs.SublotsDistribution = True
                    End If
                End If

            Case eDataSource.Bv 'Density Boltek
                If aoView IsNot Nothing Then
                    Dim lnValues = aoView.GetDataSingle(aiMeasurement)
                    ' Only this branch takes its decimal digits from the project's unit settings;
                    ' the others keep the defaults of the new TGSingle.
                    Me.InputDataInfo.NumericInfo.NumberDecimalDigits = CurrentProject.CurrentUnits.DecimalDigits(aiMeasurement)
                    Me.InputDataInfo.SetUnit(lnValues.Item2, False)
                    MachineAnalyzer.CleanFilterResults(loGroupDataIndexes, lnValues.Item1)
                    laGroupDataValues = lnValues.Item1.GetValues(loGroupDataIndexes.AsSegment)
                End If
                loInputs.Correlation = True
                loInputs.Distribution = True
                If Not CurrentCoverageType = eCoverageType.Pass Then
                    loInputs.Correlation = True
                    If CurrentCoverageType = eCoverageType.FullCoverage Then
                        loInputs.SublotsDistribution = True
                    End If
                End If

            Case eDataSource.Roller 'Density Roller
                If aoView IsNot Nothing Then
                    Dim lnValues = aoView.GetDataSingle(aiMeasurement)
                    Me.InputDataInfo.SetUnit(lnValues.Item2, False)
                    MachineAnalyzer.CleanFilterResults(loGroupDataIndexes, lnValues.Item1)
                    laGroupDataValues = lnValues.Item1.GetValues(loGroupDataIndexes.AsSegment)
                End If
                loInputs.Correlation = True
                loInputs.Distribution = True
                If Not CurrentCoverageType = eCoverageType.Pass Then
                    loInputs.Correlation = True
                    If CurrentCoverageType = eCoverageType.FullCoverage Then
                        loInputs.SublotsDistribution = True
                    End If
                End If

            ' Unlike the other single-valued sources, surface temperature is not passed through
            ' CleanFilterResults. It also requests sublot distribution for Spatial coverage as
            ' well as full coverage.
            Case eDataSource.TSen 'Surface Temperature
                If aoView IsNot Nothing Then
                    Dim lnValues = aoView.GetDataSingle(aiMeasurement)
                    Me.InputDataInfo.SetUnit(lnValues.Item2, False)
                    laGroupDataValues = lnValues.Item1.GetValues(loGroupDataIndexes.AsSegment)
                End If
                loInputs.Correlation = True
                loInputs.Distribution = True
                If Not CurrentCoverageType = eCoverageType.Pass Then
                    loInputs.Correlation = True
                    If CurrentCoverageType = eCoverageType.FullCoverage OrElse
                    CurrentCoverageType = eCoverageType.Spatial Then
                        loInputs.SublotsDistribution = True
                    End If
                End If

            Case eDataSource.LiftThick ' Lift Thickness
                If aoView IsNot Nothing Then
                    Dim lnValues = aoView.GetDataSingle(aiMeasurement)
                    Me.InputDataInfo.SetUnit(lnValues.Item2, False)
                    MachineAnalyzer.CleanFilterResults(loGroupDataIndexes, lnValues.Item1)
                    laGroupDataValues = lnValues.Item1.GetValues(loGroupDataIndexes.AsSegment)
                End If
                loInputs.Correlation = True
                loInputs.Distribution = True
                ' Under placement date, lift thickness requests the heat-loss and compaction-curve
                ' sublot flags. Because the measurement is LiftThick, AnalyzeSublots asks
                ' RunCompactionCurve for the second curve fit.
                If CurrentCoverageType = eCoverageType.PlacementDate Then
                    loInputs.SublotsHeatLoss = True
                    loInputs.SublotsCompactionCurve = True
                ElseIf Not CurrentCoverageType = eCoverageType.Pass Then
                    loInputs.Correlation = True
                    If CurrentCoverageType = eCoverageType.FullCoverage Then
                        loInputs.SublotsCoverage = False
                        loInputs.SublotsDistribution = True
                        loInputs.SublotsSemivariogram = CurrentMachineProject.AnalysisSettings.IncludeSVG.GetValue
                    End If
                End If

            ' Pass counts are analyzed as a measurement only for full coverage and placement date.
            ' Under full coverage this branch alone sets FullCoverage and SublotsCoverage, so
            ' pass-count coverage depends on Pass being a configured measurement.
            Case eDataSource.Pass
                If CurrentCoverageType = eCoverageType.FullCoverage OrElse
                CurrentCoverageType = eCoverageType.PlacementDate Then
                    InputDataInfo.NumericInfo.InitializeUnits(eUnit.None)
                    InputDataInfo.NumericInfo.NumberDecimalDigits = 0
                    If aoView IsNot Nothing Then
                        Dim laTemp() As Integer
                        ' Sized to the filtered count. With no filtered rows ReDim to -1 gives an
                        ' empty array, and the copy loop does not run.
                        ReDim laGroupDataValues(loGroupDataIndexes.Count - 1)
                        laTemp = aoView.GetDataInt32(aiMeasurement)
                        For lnIndex = 0 To loGroupDataIndexes.Count - 1
                            ' Each entry of the filtered list is a row index into the view's full
                            ' pass-count array; that row's count is stored as Single so the shared
                            ' record code can use it.
                            laGroupDataValues(lnIndex) = CSng(laTemp(loGroupDataIndexes.SourceArray(lnIndex)))
                        Next
                    End If
                    loInputs.Correlation = True
                    loInputs.FullCoverage = CurrentCoverageType = eCoverageType.FullCoverage
                    loInputs.SublotsCoverage = CurrentCoverageType = eCoverageType.FullCoverage
                    loInputs.Distribution = True
                    loInputs.SublotsDistribution = CurrentCoverageType = eCoverageType.FullCoverage
                ElseIf CurrentCoverageType = eCoverageType.Pass Then
                    ' Under a per-pass view the pass count of every row is the same selected pass,
                    ' so nothing is analyzed and True is returned with no results.
                    Return True
                End If

            ' Only ICMV sources are set up here; any other measurement returns False with no
            ' results.
            Case Else 'Execute the default analysis for the provided measurement
                '6.0 change: only run available sources
                If DataSourceType.IcmvSources.Contains(aiMeasurement) Then
                    If aoView IsNot Nothing Then
                        Dim lnValues = aoView.GetDataSingle(aiMeasurement)
                        Me.InputDataInfo.SetUnit(lnValues.Item2, False)
                        MachineAnalyzer.CleanFilterResults(loGroupDataIndexes, lnValues.Item1)
                        laGroupDataValues = lnValues.Item1.GetValues(loGroupDataIndexes.AsSegment)
                    End If
                    loInputs.Correlation = True
                    loInputs.Distribution = True
                    ' ICMV sources add sublot distribution and the optional semivariogram under
                    ' full coverage, and the sublot compaction curve under placement date.
                    If CurrentCoverageType = eCoverageType.FullCoverage Then
                        loInputs.SublotsDistribution = True
                        loInputs.SublotsSemivariogram = CurrentMachineProject.AnalysisSettings.IncludeSVG.GetValue
                    ElseIf CurrentCoverageType = eCoverageType.PlacementDate Then
                        loInputs.SublotsCompactionCurve = True
                    End If
                Else
                    Return False
                End If
        End Select

        ' Per-pass results are keyed by the pass number as invariant text, for example "3". Every
        ' other coverage type gets a new key from ReaderUtils.CreateKey.
        If CurrentCoverageType = eCoverageType.Pass Then
            loAnalysisResults = New AnalysisResults(aiMeasurement, CurrentCoverageType, CurrentPass.ToString(CultureInfo.InvariantCulture))
        Else
            loAnalysisResults = New AnalysisResults(aiMeasurement, CurrentCoverageType, ReaderUtils.CreateKey())
        End If

        If loInputs.FullCoverage Then
            ' Coverage only runs when some operation filter has an inclusion location whose
            ' source is not None.
            If SelectedCombinedGroup.OperationFilters.Any(Function(aoFilter) aoFilter.LocationFilters.Inclusion().Source.GetValue <> eLocationFilterSource.None) Then
                Me.StatusInfo.Analysis = Languages.Strings.Coverage
                Me.StatusInfo.Measurement = String.Empty
                Me.StatusInfo.Update()
                ' RunCoverage adds one entry per operation filter that has a location source, plus
                ' a total under the empty string, to this result's Coverage dictionary.
                If RunCoverage(aoView, loGroupDataIndexes.AsSegment, loAnalysisResults.Coverage) Then
                    lbCreateResults = True
                End If
            End If
        End If

        ' With no filtered rows only coverage can have produced results. The empty location array
        ' keeps the view's spatial reference for the sublot step.
        If loGroupDataIndexes.Count = 0 Then
            loGroupLocations = New ArrayResult(0)
            loGroupLocations.SpatialReference = aoView.SpatialReference
        ElseIf loGroupDataIndexes.Count > 0 Then
            If Not CancelToken.IsCancellationRequested Then
                'Determine all the locations
                Array.Resize(laGroupRecords, loGroupDataIndexes.Count)
                ' GetLocations returns coordinates in the order of the filtered list, so records
                ' are filled by position; laGroupDataValues must hold one value per filtered row.
                loGroupLocations = aoView.GetLocations(loGroupDataIndexes.AsSegment, Nothing)
                For lnIndex As Integer = 0 To laGroupRecords.Length - 1
                    laGroupRecords(lnIndex).Value = laGroupDataValues(lnIndex)
                    laGroupRecords(lnIndex).X = loGroupLocations.X(lnIndex)
                    laGroupRecords(lnIndex).Y = loGroupLocations.Y(lnIndex)
                Next
                ' Pass counts come from the view when it has them, taken through the same filtered
                ' list so they match the records by position.
                If laGroupPassCounts Is Nothing AndAlso aoView.HasData(eDataSource.Pass) Then
                    laGroupPassCounts = aoView.GetDataInt32(eDataSource.Pass).GetValues(loGroupDataIndexes.AsSegment)
                End If
                ' Without pass data, records get pass number 1 when coverage is requested and -1
                ' otherwise. The native routines receive this value in PassNo.
                If laGroupPassCounts Is Nothing OrElse laGroupPassCounts.Length = 0 Then
                    If loInputs.FullCoverage Then
                        For lnIndex As Integer = 0 To laGroupRecords.Length - 1
                            laGroupRecords(lnIndex).PassNo = 1
                        Next
                    Else
                        For lnIndex As Integer = 0 To laGroupRecords.Length - 1
                            laGroupRecords(lnIndex).PassNo = -1
                        Next
                    End If
                Else
                    For lnIndex As Integer = 0 To laGroupRecords.Length - 1
                        laGroupRecords(lnIndex).PassNo = laGroupPassCounts(lnIndex)
                    Next
                End If

                If loInputs.Distribution Then
                    Me.StatusInfo.Analysis = Languages.Strings.Distribution
                    Me.StatusInfo.Measurement = MachineProject.MeasurementToString(aiMeasurement)
                    Me.StatusInfo.Update()
                    'Run the insight statistics
                    loAnalysisResults.Statistics = New Statistics(aiMeasurement, Me.InputDataInfo.NumericInfo.Unit)
                    ' RunStats fills the Statistics object. Acceptance against the spec target is
                    ' checked only when the statistics succeed, and only then does the result
                    ' count as produced.
                    If RunStats(loAnalysisResults, laGroupRecords, Nothing, Nothing) Then
                        ' Pass counts are whole numbers, so min, max and mean are shown with no
                        ' decimals and the spread measures with one.
                        If aiMeasurement = eDataSource.Pass Then
                            'Round certain values to avoid excessively long values
                            loAnalysisResults.Statistics.CoefficientOfVariation.NumericInfo.NumberDecimalDigits = 1
                            loAnalysisResults.Statistics.Max.NumericInfo.NumberDecimalDigits = 0
                            loAnalysisResults.Statistics.Mean.NumericInfo.NumberDecimalDigits = 0
                            loAnalysisResults.Statistics.Min.NumericInfo.NumberDecimalDigits = 0
                            loAnalysisResults.Statistics.StandardDeviation.NumericInfo.NumberDecimalDigits = 1
                            loAnalysisResults.Statistics.Variance.NumericInfo.NumberDecimalDigits = 1
                        End If
                        lbCreateResults = True
                        RunAcceptance(laGroupRecords, loAnalysisResults.Statistics, aoSpecTarget)
                    End If
                End If

                If loInputs.Correlation Then
                    Dim lnMinCount As Integer = 0
                    Dim laSpotTestKeys As New List(Of String)(CurrentProject.SpotTests.Count)

                    ' RunCorrelation receives -1 under full coverage and 0 otherwise.
                    If CurrentCoverageType = eCoverageType.FullCoverage Then lnMinCount = -1

                    ' For each spot test type, keys are collected again from scratch. Full
                    ' coverage takes tests in one fixed test group. Per-pass views take tests in a
                    ' second fixed group whose pass number equals CurrentPass. Placement date
                    ' takes tests in that second group with a pass number above 0.
                    For Each loSpotTestType As SpotTestType In CurrentProject.SpotTestTypes.Items
                        laSpotTestKeys.Clear()
                        For Each loSpot As SpotTest In CurrentProject.SpotTests.
                            Where(Function(item) item.TestTypeKey.GetValue = loSpotTestType.Key)
                            If CurrentCoverageType = eCoverageType.FullCoverage AndAlso
                            loSpot.TestGroupKey.GetValue = "8A271BB6-072D-44C2-AAB5-2B7CAF19BD80" Then
                                laSpotTestKeys.Add(loSpot.Key)
                            ElseIf CurrentCoverageType = eCoverageType.Pass AndAlso
                            loSpot.TestGroupKey.GetValue = "7A5D4509-08B6-479F-B669-C0273D6D4B4F" Then
                                If loSpot.PassNumber.GetValue = CurrentPass Then
                                    laSpotTestKeys.Add(loSpot.Key)
                                End If
                            ElseIf CurrentCoverageType = eCoverageType.PlacementDate AndAlso
                            loSpot.TestGroupKey.GetValue = "7A5D4509-08B6-479F-B669-C0273D6D4B4F" AndAlso
                            loSpot.PassNumber.GetValue > 0 Then
                                laSpotTestKeys.Add(loSpot.Key)
                            End If
                        Next
                        ' A correlation needs at least three matching spot tests; two or fewer are
                        ' skipped for that type.
                        If laSpotTestKeys.Count > 2 Then
                            ' The radius is read in meters, so the records and spot tests are
                            ' compared in that unit.
                            Dim lnCorrelationRadius As Single = Me.CurrentMachineProject.AnalysisSettings.Radius.GetValue(eUnit.Meter)
                            Dim loCorrRes As New CorrelationResults
                            Me.StatusInfo.Analysis = Languages.Strings.Correlation
                            Me.StatusInfo.Measurement = MachineProject.MeasurementToString(aiMeasurement)
                            Me.StatusInfo.Update()
                            If RunCorrelation(CurrentProject.SpotTests, laSpotTestKeys,
                                              loCorrRes, loGroupLocations.SpatialReference, laGroupRecords,
                                              lnCorrelationRadius, aiMeasurement, lnMinCount) Then
                                lbCreateResults = True
                                ' Each successful correlation is stored under its spot test type
                                ' key, so a result can hold one correlation per type.
                                loAnalysisResults.Correlations.Add(loSpotTestType.Key, loCorrRes)
                            End If
                        End If
                    Next
                End If
            End If
        End If

        ' Unit settings are applied just before the result is stored, so every stored value uses
        ' the project's current unit system.
        If lbCreateResults Then
            loAnalysisResults.SetUnitSystem(CurrentMachineProject.CurrentUnits)
            aoAnalysis.OverallResults.Add(loAnalysisResults)
        End If

        ' Sublots are analyzed only when this measurement produced results, sublots are enabled,
        ' and at least one sublot analysis was requested.
        If lbCreateResults AndAlso CurrentMachineProject.AnalysisSettings.IncludeSublots.GetValue Then
            If loInputs.SublotsDistribution OrElse loInputs.SublotsSemivariogram OrElse loInputs.SublotsCompactionCurve Then
                Dim lnSublotLength As Single =
                    CurrentMachineProject.AnalysisSettings.SublotLength.GetValue(eUnit.Meter)
                ' Sublots are kept per operation filter key in the MachineAnalysis, so later
                ' measurements on the same filter can reuse them.
                For Each loFilter As OperationFilter In aoView.CombinedGroup.OperationFilters
                    Try
                        Dim loSublots As Sublots = Nothing
                        Dim loExistingView As MachineDataView
                        Dim loNewCombined As CombinedFilterGroup = Nothing
                        ' Stored sublots are reused when their view has the same coverage type.
                        ' Otherwise the combined group is deep-copied and every operation filter
                        ' except the current one is removed, so a new view holds only this
                        ' filter's data.
                        If aoAnalysis.Sublots.TryGetValue(loFilter.Key, loSublots) AndAlso
                            loSublots.DataView.CoverageType = aoView.CoverageType Then
                            loExistingView = loSublots.DataView
                        Else
                            loExistingView = Nothing
                            loNewCombined = aoView.CombinedGroup.DeepCopy
                            For Each loSubsetFilter In loNewCombined.OperationFilters.Reverse()
                                If Not loSubsetFilter.Key = loFilter.Key Then loNewCombined.OperationFilters.Remove(loSubsetFilter)
                            Next
                        End If

                        ' Sublots are built only when nothing is stored under this filter key. An
                        ' entry found under the key is analyzed as it is, whatever its coverage
                        ' type.
                        If loSublots Is Nothing Then
                            loExistingView = New MachineDataView(aoView, loNewCombined, True)
                            ' The builder cuts the single-filter view into sublots of the
                            ' configured length in meters.
                            loSublots = (New LinearSublotsBuilder With {
                                .DataView = loExistingView,
                                .SublotLength = lnSublotLength,
                                .Units = Me.CurrentMachineProject.CurrentUnits
                            }).Build()
                            aoAnalysis.Sublots.Add(loFilter.Key, loSublots)
                            ' On cancellation the new sublots stay stored but are not analyzed.
                            If Me.CancelToken.IsCancellationRequested Then
                                Exit For
                            End If
                        End If
                        ' The parent group's indexes, locations, values and pass counts are passed
                        ' on. AnalyzeSublots selects rows by their position in these arrays
                        ' instead of reading the view again.
                        Me.AnalyzeSublots(loSublots, aoSpecTarget, loInputs, aiMeasurement, aoView,
                                          loGroupDataIndexes.AsSegment, loGroupLocations, laGroupDataValues, laGroupPassCounts)
                    Catch ex As Exception
                        ' A failure on one operation filter is logged, and the loop continues with
                        ' the next filter.
                        Instrumentation.AddException(Of CompactorAnalyzer)(ex)
                    End Try
                Next
            End If
        End If
        Return lbCreateResults
    End Function

    ''' <summary>
    ''' Builds one AnalysisResults per sublot from the parent group's points that fall inside the
    ''' sublot polygon. It stores the collection on the sublots under a key made from the view's
    ''' coverage type and the measurement.
    ''' </summary>
    Private Sub AnalyzeSublots(aoSublots As Sublots, aoSpec As SpecTargetRangePercent, aoSetup As Setup,
                               aiMeasurement As eDataSource,
                               aoView As MachineDataView,
                               aoGroupIndexes As ArraySegment(Of Integer),
                               aoGroupLocations As ArrayResult,
                               afGroupDataValues() As Single, aiGroupPassCounts() As Integer)
        Dim lbResult As Boolean
        Dim lnTotalPasses As Integer
        Dim loAnalysisResults As AnalysisResults
        Dim loSublotData() As NativeMethods.GenericICDataRecord
        Dim laSublotInsidePolygon() As Integer = Nothing
        Dim lnSublotFilteredCount As Integer
        Dim loSublotFilteredIndexes As ArraySegment(Of Integer)
        Dim loSublotFilteredData As ArraySegment(Of Integer) = Nothing
        Dim loResults As New AnalysisResultsCollection

        Me.StatusInfo.Analysis = Languages.Strings.Sublots
        Me.StatusInfo.Measurement = MachineProject.MeasurementToString(aiMeasurement)
        Me.StatusInfo.Update()

        ' Sublots are processed in definition order. Cancellation stops the loop, and the results
        ' gathered so far are still stored.
        For Each loSublot As Sublot In aoSublots.Definitions
            If Me.CancelToken.IsCancellationRequested Then Exit For
            lbResult = False
            ' Tracks the highest pass number among the sublot's points; it is set to -1 when no
            ' pass data exists, which rules out the compaction curve.
            lnTotalPasses = 0


            ' The sublot outline is converted into the spatial reference of the group locations so
            ' the point-in-polygon test compares like coordinates.
            Dim loSublotPolygon = Utils.ConvertLocations(
                loSublot.ActualEastings.GetValues, loSublot.ActualNorthings.GetValues,
                aoSublots.SpatialReference, aoGroupLocations.SpatialReference)
            If loSublotPolygon.Result = eConversionResult.Success Then
                Dim tempFilter As New LocationFilter
                tempFilter.ActualEastings.SetValues(loSublotPolygon.X)
                tempFilter.ActualNorthings.SetValues(loSublotPolygon.Y)
                ' Sized to all group locations. Filter returns how many points lie inside, and its
                ' first that-many entries are used as positions into the group arrays.
                ReDim laSublotInsidePolygon(aoGroupLocations.Length - 1)
                lnSublotFilteredCount = tempFilter.Filter(aoGroupLocations.X, aoGroupLocations.Y, laSublotInsidePolygon)
            Else
                ' A failed conversion counts as an empty sublot, so only coverage or the default
                ' success path can produce a result.
                lnSublotFilteredCount = 0
            End If
            ' Each sublot result is keyed by the sublot's own key and starts with empty statistics
            ' in the current unit.
            loAnalysisResults = New AnalysisResults(aiMeasurement, CurrentCoverageType, loSublot.Key.GetValue)
            loAnalysisResults.Statistics = New Statistics(aiMeasurement, Me.InputDataInfo.NumericInfo.Unit)

            ' A sublot needs more than two points to be analyzed; with two or fewer its data array
            ' is left empty.
            If lnSublotFilteredCount > 2 Then
                loSublotFilteredIndexes = New ArraySegment(Of Integer)(laSublotInsidePolygon, 0, lnSublotFilteredCount)
                ' Maps sublot positions to view row indexes through the parent's index array.
                ' RunCompactionCurve uses these row indexes to read pass counts and timestamps
                ' from the view.
                loSublotFilteredData =
                    New ArraySegment(Of Integer)(aoGroupIndexes.Array.GetValues(loSublotFilteredIndexes))
                ReDim loSublotData(lnSublotFilteredCount - 1)
                For n = 0 To lnSublotFilteredCount - 1
                    If aiGroupPassCounts Is Nothing OrElse
                    aiGroupPassCounts.Length = 0 Then
                        loSublotData(n).PassNo = -1
                        lnTotalPasses = -1
                    Else
                        loSublotData(n).PassNo = aiGroupPassCounts(laSublotInsidePolygon(n))
                        'Care to return a usable max pass
                        If lnTotalPasses < loSublotData(n).PassNo Then
                            lnTotalPasses = loSublotData(n).PassNo
                        End If
                    End If
                    loSublotData(n).Value = afGroupDataValues(laSublotInsidePolygon(n))
                    loSublotData(n).X = aoGroupLocations.X(laSublotInsidePolygon(n))
                    loSublotData(n).Y = aoGroupLocations.Y(laSublotInsidePolygon(n))
                Next
            Else
                loSublotData = {}
            End If

            If aoSetup.SublotsDistribution Then
                ' Statistics and acceptance for the sublot's points, with the same pass-count
                ' rounding as the overall analysis.
                lbResult = RunStats(loAnalysisResults, loSublotData, Nothing, Nothing)
                If lbResult Then
                    If aiMeasurement = eDataSource.Pass Then
                        'Round certain values to avoid excessively long values
                        loAnalysisResults.Statistics.CoefficientOfVariation.NumericInfo.NumberDecimalDigits = 1
                        loAnalysisResults.Statistics.Max.NumericInfo.NumberDecimalDigits = 0
                        loAnalysisResults.Statistics.Mean.NumericInfo.NumberDecimalDigits = 0
                        loAnalysisResults.Statistics.Min.NumericInfo.NumberDecimalDigits = 0
                        loAnalysisResults.Statistics.StandardDeviation.NumericInfo.NumberDecimalDigits = 1
                        loAnalysisResults.Statistics.Variance.NumericInfo.NumberDecimalDigits = 1
                    End If
                    RunAcceptance(loSublotData, loAnalysisResults.Statistics, aoSpec)
                End If
            End If
            ' The semivariogram object is created before the point-count check. It is discarded
            ' only when a run fails, so a sublot with too few points keeps an empty one.
            If aoSetup.SublotsSemivariogram Then
                loAnalysisResults.Semivariogram = New SVGResults
            End If

            If lnSublotFilteredCount > 2 Then
                If aoSetup.SublotsCompactionCurve Then
                    ' The curve needs a highest pass above 2; for example, points reaching pass 3
                    ' qualify. Its outcome replaces lbResult from the statistics.
                    If loSublotData.Length > 0 AndAlso lnTotalPasses > 2 Then
                        lbResult = RunCompactionCurve(aoView, loSublotFilteredData, loAnalysisResults.HistoricalCurve, loSublotData, aiMeasurement = eDataSource.LiftThick)
                    End If
                End If
                If aoSetup.SublotsSemivariogram Then
                    If RunSemivariogram(loAnalysisResults.Semivariogram, loSublotData) Then
                        lbResult = True
                    Else
                        loAnalysisResults.Semivariogram = Nothing
                    End If
                End If
                ' Coverage uses the location filters of the first operation filter in the sublots'
                ' own view and that view's footprint, and it is skipped for estimated sublots.
                If aoSetup.SublotsCoverage AndAlso Not aoSublots.IsEstimated Then
                    lbResult = RunSublotCoverage(aoSublots.DataView.CombinedGroup.
                                                 OperationFilters.First().LocationFilters, aoSublots.DataView.FootprintMeters,
                                                 loSublotPolygon, loSublotData, loAnalysisResults.Coverage)
                End If
            ElseIf aoSetup.SublotsCoverage Then
                If Not aoSublots.IsEstimated Then
                    loSublotData = {}
                    lbResult = RunSublotCoverage(aoSublots.DataView.CombinedGroup.
                                                 OperationFilters.First().LocationFilters, aoSublots.DataView.FootprintMeters,
                                                 loSublotPolygon, loSublotData, loAnalysisResults.Coverage)
                End If
            Else
                ' When no coverage is requested, a sublot with too few points is still stored with
                ' its empty statistics.
                lbResult = True
            End If

            If lbResult Then
                loAnalysisResults.SetUnitSystem(CurrentMachineProject.CurrentUnits)
                loResults.Add(loAnalysisResults)
            End If
        Next
        If loResults.Count > 0 Then
            ' Nothing is stored when no sublot produced a result.
            aoSublots.Analyses.Add(Sublots.CreateAnalysisKey(aoView.CoverageType, aiMeasurement), loResults)
        End If
    End Sub

    ''' <summary>
    ''' Walks the centerline in steps of 7.6 arc-distance units. At each step it adds a 0.3-radius
    ''' circle filter at each valid point returned by CreatePerpendicularSegments for the segment
    ''' from the previous point, and it stops at the first arc distance whose point is not valid.
    ''' </summary>
    Private Shared Sub CreateHeatLossFilters(sublotCenterline As LORDATIX.Geometry.I2DCoordinateSequenceDouble,
                                             spatialReference As SpatialReferenceSystem, results As SublotHeatLossData)
        Dim arcDist As Double
        Dim previousLocation As PointD
        previousLocation.X = sublotCenterline.GetX(0)
        previousLocation.Y = sublotCenterline.GetY(0)

        Do
            Dim result = LORDATIX.Geometry.GeometryUtils.CoordinateOnPath(sublotCenterline, arcDist, 0D)

            If Not result.Point.IsValid Then Exit Do

            Dim perpLines = LORDATIX.Geometry.GeometryUtils.CreatePerpendicularSegments(previousLocation, result.Point, 1D)
            Dim ct As CircleFilter

            If perpLines(0).IsValid Then
                ct = New CircleFilter(spatialReference)
                ct.CenterEasting.SetValue(perpLines(0).X)
                ct.CenterNorthing.SetValue(perpLines(0).Y)
                ct.Radius.SetValue(0.3F)
                results.Locations.Add(ct)
            End If

            If perpLines(1).IsValid Then
                ct = New CircleFilter(spatialReference)
                ct.CenterEasting.SetValue(perpLines(1).X)
                ct.CenterNorthing.SetValue(perpLines(1).Y)
                ct.Radius.SetValue(0.3F)
                results.Locations.Add(ct)
            End If
            ' The segment for the next step starts where this one ended.
            previousLocation = result.Point
            arcDist += 7.6
        Loop
    End Sub

    ''' <summary>
    ''' Builds the compaction curve of the mean value per pass.
    ''' </summary>
    Private Function RunCompactionCurve(aoView As MachineDataView, aoMatches As ArraySegment(Of Integer), aoResults As HistoricalCurve,
                                        aoData() As NativeMethods.GenericICDataRecord, abUseNewCurveFit As Boolean) As Boolean
        ' Returns False on cancellation or when the native curve routine fails; the routine's
        ' event is then logged.
        Dim lbResult As Boolean
        Dim lnMaxPass As Integer
        Dim laRecords() As NativeMethods.GenericICDataRecord
        Dim laPassCounts() As Integer
        Dim lnPassCount As Integer
        Dim laMeans() As Double
        Dim laFittedPasses() As Double
        Dim laFittedValues() As Double
        Dim laPassNumbers() As Single
        Dim laPassMeans() As Single
        Dim laCurvePasses() As Single
        Dim laCurveValues() As Single
        Dim ldPrevious As DateTime
        Dim ldCurrent As DateTime
        Dim loEvent As FortranEvent
        Dim loFitStats As NativeMethods.PolynominalFitStats
        Dim laTicks() As Long
        Dim laValidIndexes() As Integer
        Dim loValidMatches As ArraySegment(Of Integer)
        Dim lnValidCount As Integer

        If CancelToken.IsCancellationRequested Then
            lbResult = False
        Else
            ' Collects the positions of matches whose pass count is above 0. For pass counts {0,
            ' 2, 1, 2} the valid positions are {1, 2, 3} and the highest pass is 2.
            ReDim laValidIndexes(aoMatches.Count - 1)
            laPassCounts = aoView.GetDataInt32(eDataSource.Pass).GetValues(aoMatches)
            For lnIndex As Integer = 0 To laPassCounts.Length - 1
                If laPassCounts(lnIndex) > 0 Then
                    laValidIndexes(lnValidCount) = lnIndex
                    lnValidCount += 1
                End If
            Next
            ' Records are built only for the valid positions, taking values and coordinates from
            ' aoData at the same positions, so aoData must be aligned with aoMatches.
            ReDim laRecords(lnValidCount - 1)
            For lnIndex As Integer = 0 To laRecords.Length - 1
                Dim lnSource As Integer = laValidIndexes(lnIndex)
                laRecords(lnIndex).PassNo = laPassCounts(lnSource)
                laRecords(lnIndex).Value = aoData(lnSource).Value
                laRecords(lnIndex).X = aoData(lnSource).X
                laRecords(lnIndex).Y = aoData(lnSource).Y
                If lnMaxPass < laRecords(lnIndex).PassNo Then
                    lnMaxPass = laRecords(lnIndex).PassNo
                End If
            Next
            ' When every match is valid the original segment is kept; otherwise the valid
            ' positions are turned into view row indexes, reusing the same array.
            If lnValidCount = aoMatches.Count Then
                loValidMatches = aoMatches
            Else
                For lnIndex As Integer = 0 To lnValidCount - 1
                    laValidIndexes(lnIndex) = aoMatches.ElementAtOrDefault(laValidIndexes(lnIndex))
                Next
                loValidMatches = New ArraySegment(Of Integer)(laValidIndexes, 0, lnValidCount)
            End If
            ' One mean slot per pass up to the highest pass; the fitted and curve arrays hold 100
            ' points, and that count is passed to the native routine.
            ReDim laMeans(lnMaxPass - 1)
            ReDim laFittedPasses(99)
            ReDim laFittedValues(99)
            ReDim laCurvePasses(99)
            ReDim laCurveValues(99)
            loFitStats.Initialize()
            ' A return value of 1 means success; lnPassCount then says how many leading entries of
            ' laMeans hold per-pass means.
            If NativeMethods.IC_compact_curve_b(lnMaxPass, 100, laRecords.Length, laRecords, lnPassCount, laMeans,
                                                laFittedPasses, laFittedValues, loFitStats, loEvent) = 1 Then
                ReDim laPassNumbers(lnPassCount - 1)
                ReDim laPassMeans(lnPassCount - 1)
                aoResults.Initialize(lnPassCount, InputDataInfo.NumericInfo)
                aoResults.MeanValue.SetValues(New ArraySegment(Of Double)(laMeans, 0, lnPassCount))
                For lnPass As Integer = 1 To lnPassCount
                    aoResults.PassCount.SetValue(lnPass, lnPass - 1)
                    laPassNumbers(lnPass - 1) = lnPass
                    laPassMeans(lnPass - 1) = CSng(laMeans(lnPass - 1))
                Next
                ' For lift thickness, a second native fit over the per-pass means replaces the 100
                ' fitted points when it returns 1; otherwise the first routine's fit stays.
                If abUseNewCurveFit AndAlso NativeMethods.call_polycurvefit(lnPassCount, 2, laPassNumbers, laPassMeans, laCurvePasses, laCurveValues) = 1 Then
                    For lnIndex As Integer = 0 To 99
                        laFittedPasses(lnIndex) = laCurvePasses(lnIndex)
                        laFittedValues(lnIndex) = laCurveValues(lnIndex)
                    Next
                End If
                aoResults.FittedPassCount.SetValues(laFittedPasses)
                aoResults.FittedValue.SetValues(laFittedValues)
                ' The first pass has no earlier pass, so its change values are NaN.
                aoResults.ValueChange.SetValue(Single.NaN, 0)
                aoResults.ValuePercentChange.SetValue(Single.NaN, 0)
                ' Means of 10 then 12 give a change of 2 and a percent change of 20. A previous
                ' mean of 0 makes the percent infinite or NaN.
                For lnPass As Integer = 1 To lnPassCount - 1
                    Dim lnChange As Double = laMeans(lnPass) - laMeans(lnPass - 1)
                    aoResults.ValueChange.SetValue(CSng(lnChange), lnPass)
                    lnChange = 100.0 * (lnChange / laMeans(lnPass - 1))
                    aoResults.ValuePercentChange.SetValue(CSng(lnChange), lnPass)
                Next
                ' Sized to the highest pass plus one so they are indexed directly by pass number;
                ' index 0 stays unused.
                Dim laTickSums(lnMaxPass) As Double
                Dim laTickCounts(lnMaxPass) As Integer
                laTicks = aoView.GetDataDateTimeTicks()
                For lnIndex As Integer = 0 To lnValidCount - 1
                    ' Ticks are summed in units of 20,000,000 ticks, which is 2 seconds, and
                    ' scaled back after averaging, so each pass timestamp is the mean time rounded
                    ' to a 2-second step.
                    laTickSums(laRecords(lnIndex).PassNo) += laTicks(loValidMatches.ElementAtOrDefault(lnIndex)) / 20000000.0
                    laTickCounts(laRecords(lnIndex).PassNo) += 1
                Next
                For lnPass As Integer = 1 To lnPassCount
                    ' Passes with no records keep their default timestamp.
                    If laTickCounts(lnPass) > 0 Then
                        Dim ldTimestamp As New DateTime(CLng(laTickSums(lnPass) / laTickCounts(lnPass)) * 20000000L)
                        aoResults.Timestamp.SetValue(ldTimestamp, lnPass - 1)
                    End If
                Next
                For lnPass As Integer = 1 To lnPassCount - 1
                    ldPrevious = aoResults.Timestamp.GetValue(lnPass - 1)
                    ldCurrent = aoResults.Timestamp.GetValue(lnPass)
                    ' Elapsed minutes are set only when both timestamps were filled, rounded to
                    ' whole minutes, and clamped at 0 when a later pass averages earlier.
                    If ldPrevious <> DateTime.MinValue AndAlso ldCurrent <> DateTime.MinValue Then
                        Dim lnMinutes As Integer = CInt((ldCurrent - ldPrevious).TotalMinutes)
                        If lnMinutes < 0 Then
                            lnMinutes = 0
                        End If
                        aoResults.ElapsedMinutes.SetValue(lnMinutes, lnPass)
                    End If
                Next
                lbResult = True
            Else
                Instrumentation.LogError(loEvent, Logger)
                lbResult = False
            End If
        End If
        Return lbResult
    End Function

    ''' <summary>
    ''' Computes the pass count coverage of each operation with a location filter.
    ''' </summary>
    Private Function RunCoverage(aoView As MachineDataView, aoFilteredIndexes As ArraySegment(Of Integer),
                                 aoResults As IDictionary(Of String, CoverageResults)) As Boolean
        ' Computes coverage per operation filter that has a location source, then a total across
        ' them stored under the empty string. Returns True with no entries when no filter has a
        ' location source.
        Dim lbResult As Boolean
        Dim lnValue As Single
        Dim laFootprint(1) As Single
        Dim laPassData() As Integer
        Dim laBins() As NativeMethods.PassesBinInfo
        Dim laCoverage() As NativeMethods.CoverageResults
        Dim laAreas() As NativeMethods.AreaFilter
        Dim loTotal As CoverageResults
        Dim loFilterInputs As FilterInputs
        Dim loIndexes As FixedList(Of Integer)
        Dim loLocations As ArrayResult
        Dim laRecords() As NativeMethods.GenericICDataRecord

        If CancelToken.IsCancellationRequested Then
            lbResult = False
        ElseIf aoView.CombinedGroup.OperationFilters.All(Function(item) item.LocationFilters.Inclusion().Source.GetValue() = eLocationFilterSource.None) Then
            lbResult = True
        Else
            ' The native routine receives the footprint as height followed by width.
            laFootprint(0) = aoView.FootprintMeters.Height
            laFootprint(1) = aoView.FootprintMeters.Width
            loFilterInputs = New FilterInputs(CurrentMachineProject.ImportedFiles, CurrentMachineProject.LookupTables.Item(eLookupTable.File))
            ' Bins come from the pass legend levels. For level lower bounds 5, 3 and 1, the bins
            ' are 5 to -1, 3 to 4 and 1 to 2; the last level's own bound is not used, and a single
            ' level gives one bin from 1 to -1.
            Dim loLevels = CurrentMachineProject.DataLegends(eDataSource.Pass).Levels
            Dim lnBinCount As Integer = loLevels.Count - 1
            ReDim laBins(lnBinCount)
            If lnBinCount = 0 Then
                laBins(0).LowerBound = 1
                laBins(0).UpperBound = -1
            Else
                For lnBin As Integer = 0 To lnBinCount
                    If lnBin = 0 Then
                        laBins(lnBin).LowerBound = Convert.ToInt32(loLevels(lnBin).LowerBound.GetValue())
                        laBins(lnBin).UpperBound = -1
                    ElseIf lnBin = lnBinCount Then
                        laBins(lnBin).LowerBound = 1
                        laBins(lnBin).UpperBound = Convert.ToInt32(loLevels(lnBin - 1).LowerBound.GetValue() - 1.0F)
                    Else
                        laBins(lnBin).LowerBound = Convert.ToInt32(loLevels(lnBin).LowerBound.GetValue())
                        laBins(lnBin).UpperBound = Convert.ToInt32(loLevels(lnBin - 1).LowerBound.GetValue() - 1.0F)
                    End If
                Next
            End If
            loLevels = Nothing
            ' Results hold one slot more than the bins; the extra last slot holds the uncovered
            ' area and has pass bounds 0 to 0.
            loTotal = New CoverageResults(1 + laBins.Length)
            For lnBin As Integer = 0 To laBins.Length - 1
                loTotal.BinLowerPassCount.SetValue(laBins(lnBin).LowerBound, lnBin)
                loTotal.BinUpperPassCount.SetValue(laBins(lnBin).UpperBound, lnBin)
            Next
            loTotal.BinLowerPassCount.SetValue(0, laBins.Length)
            loTotal.BinUpperPassCount.SetValue(0, laBins.Length)
            loIndexes = New FixedList(Of Integer)(aoFilteredIndexes.Count)
            For Each loFilter As OperationFilter In SelectedCombinedGroup.OperationFilters.Where(Function(aoFilter) aoFilter.LocationFilters.Inclusion().Source.GetValue() <> eLocationFilterSource.None)
                ' The index list is reset to the full filtered set for each operation filter and
                ' then narrowed by that filter alone.
                loIndexes.Clear()
                loIndexes.AddRange(aoFilteredIndexes)
                loFilter.Filter(aoView, loIndexes, loFilterInputs)
                loLocations = aoView.GetLocations(loIndexes.AsSegment(), Nothing)
                laPassData = aoView.GetDataInt32(eDataSource.Pass)
                ReDim laRecords(loIndexes.Count - 1)
                Dim lnAreaCount As Integer
                For lnIndex As Integer = 0 To laRecords.Length - 1
                    ' The pass count goes in Value and PassNo is -1, so the native routine bins on
                    ' the value.
                    laRecords(lnIndex).PassNo = -1
                    laRecords(lnIndex).Value = laPassData(loIndexes.SourceArray(lnIndex))
                    laRecords(lnIndex).X = loLocations.X(lnIndex)
                    laRecords(lnIndex).Y = loLocations.Y(lnIndex)
                Next
                lnAreaCount = 0
                ' laAreas has a slot for every location filter, but only the first lnAreaCount
                ' are filled. Only filters whose source is not None and whose conversion
                ' succeeded are filled in; failed conversions are left out without notice.
                ReDim laAreas(loFilter.LocationFilters.Count - 1)
                For Each loLocation As LocationFilter In loFilter.LocationFilters.Where(Function(item) item.Source.GetValue() <> eLocationFilterSource.None)
                    ' loLocations is reused for each converted polygon. The records already hold
                    ' their coordinates, so only the spatial reference carries over to the next
                    ' conversion.
                    loLocations = Projection.ArrayConversion(loLocation.ActualEastings.GetValues(), loLocation.ActualNorthings.GetValues(),
                                                             loLocation.SpatialReference, loLocations.SpatialReference)
                    If loLocations.Result = eConversionResult.Success Then
                        laAreas(lnAreaCount).Initialize()
                        If loLocation.IsExclusion.GetValue() Then
                            laAreas(lnAreaCount).IsExclusion = eLORDATIXYesNo.Yes
                        Else
                            laAreas(lnAreaCount).IsExclusion = eLORDATIXYesNo.No
                        End If
                        laAreas(lnAreaCount).NumberOfVertices = loLocations.Length
                        Array.Copy(loLocations.X, laAreas(lnAreaCount).X, laAreas(lnAreaCount).NumberOfVertices)
                        Array.Copy(loLocations.Y, laAreas(lnAreaCount).Y, laAreas(lnAreaCount).NumberOfVertices)
                        lnAreaCount += 1
                    End If
                Next
                ReDim laCoverage(laBins.Length - 1)
                Try
                    ' A failed native call returns False at once. Entries already added for
                    ' earlier filters stay in aoResults, and no total is written.
                    If NativeMethods.CallCoverage(laFootprint, laRecords.Length, laBins.Length, lnAreaCount, laBins, laRecords, laAreas, laCoverage) Then
                        Dim lnRequiredArea As Single
                        Dim loResults As New CoverageResults(1 + laBins.Length)
                        ' The required area is read from the first bin. Each bin's area is capped
                        ' at its required area and each percentage at 100.
                        lnRequiredArea = laCoverage(0).RequiredArea
                        For lnBin As Integer = 0 To laBins.Length - 1
                            lnValue = Math.Min(laCoverage(lnBin).RequiredArea, laCoverage(lnBin).AreaCovered)
                            loResults.BinCompactionArea.SetValue(lnValue, lnBin)
                            lnValue = Math.Min(100.0F, laCoverage(lnBin).Percentage)
                            loResults.BinPercentage.SetValue(lnValue, lnBin)
                            loResults.BinLowerPassCount.SetValue(laBins(lnBin).LowerBound, lnBin)
                            loResults.BinUpperPassCount.SetValue(laBins(lnBin).UpperBound, lnBin)
                        Next
                        loResults.SelectionArea.SetValue(lnRequiredArea)
                        ' Covered area is the sum of bin areas capped at the required area. For a
                        ' required area of 100 and bin areas 40, 30 and 50, covered is 100, 100
                        ' percent, and the uncovered slot gets 0.
                        lnValue = Math.Min(loResults.BinCompactionArea.Sum(), loResults.SelectionArea.GetValue())
                        loResults.SelectionAreaCovered.SetValue(lnValue)
                        lnValue = Math.Min(100.0F, 100.0F * (loResults.SelectionAreaCovered.GetValue() / loResults.SelectionArea.GetValue()))
                        loResults.SelectionPercentCovered.SetValue(lnValue)
                        lnValue = Math.Max(0.0F, loResults.SelectionArea.GetValue() - loResults.SelectionAreaCovered.GetValue())
                        loResults.BinCompactionArea.SetValue(lnValue, laBins.Length)
                        lnValue = Math.Max(0.0F, 100.0F - loResults.SelectionPercentCovered.GetValue())
                        loResults.BinPercentage.SetValue(lnValue, laBins.Length)
                        loResults.BinLowerPassCount.SetValue(0, laBins.Length)
                        loResults.BinUpperPassCount.SetValue(0, laBins.Length)
                        aoResults.Add(loFilter.Key, loResults)
                        ' Totals accumulate across filters, and the percentages are recomputed
                        ' from the running sums after each filter, including the uncovered slot.
                        loTotal.SelectionArea.Add(lnRequiredArea)
                        loTotal.SelectionAreaCovered.Add(loResults.SelectionAreaCovered.GetValue())
                        lnValue = Math.Min(100.0F, 100.0F * (loTotal.SelectionAreaCovered.GetValue() / loTotal.SelectionArea.GetValue()))
                        loTotal.SelectionPercentCovered.SetValue(lnValue)
                        For lnBin As Integer = 0 To laBins.Length
                            lnValue = loTotal.BinCompactionArea.GetValue(lnBin) + loResults.BinCompactionArea.GetValue(lnBin)
                            loTotal.BinCompactionArea.SetValue(lnValue, lnBin)
                            lnValue = 100.0F * (loTotal.BinCompactionArea.GetValue(lnBin) / loTotal.SelectionArea.GetValue())
                            loTotal.BinPercentage.SetValue(lnValue, lnBin)
                        Next
                    Else
                        Return False
                    End If
                Catch ex As Exception
                End Try
            Next
            ' The total is stored under the empty string once all filters are processed.
            aoResults.Add(String.Empty, loTotal)
            lbResult = True
        End If
        Return lbResult
    End Function

    ''' <summary>
    ''' Computes the pass count coverage of a sublot.
    ''' </summary>
    Private Function RunSublotCoverage(aoLocationFilters As LocationFilterCollection, aoFootprint As SizeF, aoSublotGeometry As ArrayResult,
                                       aoData() As NativeMethods.GenericICDataRecord,
                                       aoResults As IDictionary(Of String, CoverageResults)) As Boolean
        ' Computes coverage for one sublot. The sublot polygon is the inclusion area, and its
        ' intersections with the exclusion filters are cut out. Only a total under the empty
        ' string is stored.
        Dim laFootprint(1) As Single
        Dim laBins() As NativeMethods.PassesBinInfo
        Dim laCoverage() As NativeMethods.CoverageResults
        Dim laAreas() As NativeMethods.AreaFilter
        Dim loTotal As CoverageResults
        Dim loSublotPolygon As Polygon
        Dim loFilterPolygon As Polygon
        Dim laCoordinates() As Coordinate
        Dim loIntersection As NetTopologySuite.Geometries.Geometry = Nothing
        ' One extra coordinate closes the ring by repeating the first point, as LinearRing
        ' requires.
        ReDim laCoordinates(aoSublotGeometry.X.Length)
        Dim loFilter As LocationFilter
        Dim loResults As CoverageResults
        Dim lnRequiredArea As Single
        Dim loConverted As ArrayResult
        Dim lnAreaCount As Integer

        For lnIndex As Integer = 0 To aoSublotGeometry.X.Length - 1
            laCoordinates(lnIndex) = New Coordinate(aoSublotGeometry.X(lnIndex), aoSublotGeometry.Y(lnIndex))
        Next
        laCoordinates(aoSublotGeometry.X.Length) = New Coordinate(aoSublotGeometry.X(0), aoSublotGeometry.Y(0))
        loSublotPolygon = New Polygon(New LinearRing(laCoordinates))
        laFootprint(0) = aoFootprint.Height
        laFootprint(1) = aoFootprint.Width
        ' Bins are built from the pass legend exactly as in RunCoverage, including the extra
        ' uncovered slot.
        Dim loLegend As DataLegend = CurrentMachineProject.DataLegends(eDataSource.Pass)
        Dim lnBinCount As Integer = loLegend.Levels.Count - 1
        ReDim laBins(lnBinCount)
        If lnBinCount = 0 Then
            laBins(0).LowerBound = 1
            laBins(0).UpperBound = -1
        Else
            For lnBin As Integer = 0 To lnBinCount
                If lnBin = 0 Then
                    laBins(lnBin).LowerBound = Convert.ToInt32(loLegend.Levels(lnBin).LowerBound.GetValue())
                    laBins(lnBin).UpperBound = -1
                ElseIf lnBin = lnBinCount Then
                    laBins(lnBin).LowerBound = 1
                    laBins(lnBin).UpperBound = Convert.ToInt32(loLegend.Levels(lnBin - 1).LowerBound.GetValue() - 1.0F)
                Else
                    laBins(lnBin).LowerBound = Convert.ToInt32(loLegend.Levels(lnBin).LowerBound.GetValue())
                    laBins(lnBin).UpperBound = Convert.ToInt32(loLegend.Levels(lnBin - 1).LowerBound.GetValue() - 1.0F)
                End If
            Next
        End If
        loLegend = Nothing
        loTotal = New CoverageResults(1 + laBins.Length)
        For lnBin As Integer = 0 To laBins.Length - 1
            loTotal.BinLowerPassCount.SetValue(laBins(lnBin).LowerBound, lnBin)
            loTotal.BinUpperPassCount.SetValue(laBins(lnBin).UpperBound, lnBin)
        Next
        loTotal.BinLowerPassCount.SetValue(0, laBins.Length)
        loTotal.BinUpperPassCount.SetValue(0, laBins.Length)
        ' Slot 0 is the sublot polygon itself as an inclusion area, closed by repeating its first
        ' vertex; exclusion intersections fill the following slots.
        ReDim laAreas(aoLocationFilters.Count - 1)
        laAreas(0).Initialize()
        laAreas(0).IsExclusion = eLORDATIXYesNo.No
        laAreas(0).NumberOfVertices = aoSublotGeometry.Length + 1
        For lnIndex As Integer = 0 To aoSublotGeometry.Length - 1
            laAreas(0).X(lnIndex) = aoSublotGeometry.X(lnIndex)
            laAreas(0).Y(lnIndex) = aoSublotGeometry.Y(lnIndex)
        Next
        laAreas(0).X(aoSublotGeometry.Length) = laAreas(0).X(0)
        laAreas(0).Y(aoSublotGeometry.Length) = laAreas(0).Y(0)
        lnAreaCount = 1
        ' Only exclusion filters with a location source are intersected with the sublot.
        For Each loFilter In aoLocationFilters.Where(Function(item) item.IsExclusion.GetValue() AndAlso item.Source.GetValue() <> eLocationFilterSource.None)
            loConverted = Utils.ConvertLocations(loFilter.ActualEastings.GetValues(), loFilter.ActualNorthings.GetValues(),
                                                 loFilter.SpatialReference, aoSublotGeometry.SpatialReference)
            ' A failed conversion clears laAreas, which skips the native call, so no coverage is
            ' stored for this sublot.
            If loConverted.Result <> eConversionResult.Success Then
                laAreas = Nothing
                Exit For
            End If
            ReDim laCoordinates(loConverted.Length)
            Dim loIntersectionPolygon As Polygon
            For lnIndex As Integer = 0 To laCoordinates.Length - 2
                laCoordinates(lnIndex) = New Coordinate(loConverted.X(lnIndex), loConverted.Y(lnIndex))
            Next
            laCoordinates(laCoordinates.Length - 1) = New Coordinate(laCoordinates(0).X, laCoordinates(0).Y)
            loFilterPolygon = New Polygon(New LinearRing(laCoordinates))
            Try
                ' An intersection that throws is treated as having no overlap.
                loIntersection = loFilterPolygon.Intersection(loSublotPolygon)
            Catch ex As Exception
                loIntersection = Nothing
            End Try
            ' Only a single Polygon result is used; other geometry types leave TryCast at Nothing.
            ' The null-conditional comparison then yields Nothing, which If treats as False.
            loIntersectionPolygon = TryCast(loIntersection, Polygon)
            If loIntersectionPolygon?.ExteriorRing.NumPoints > 0 Then
                laAreas(lnAreaCount).Initialize()
                laAreas(lnAreaCount).IsExclusion = eLORDATIXYesNo.Yes
                laAreas(lnAreaCount).NumberOfVertices = loIntersection.NumPoints
                Dim loCoordinate As Coordinate
                For lnIndex As Integer = 0 To loIntersectionPolygon.ExteriorRing.NumPoints - 1
                    loCoordinate = loIntersectionPolygon.ExteriorRing.GetCoordinateN(lnIndex)
                    laAreas(lnAreaCount).X(lnIndex) = loCoordinate.X
                    laAreas(lnAreaCount).Y(lnIndex) = loCoordinate.Y
                Next
                lnAreaCount += 1
            End If
        Next
        ' Marks the total when at least one exclusion area was added beside the sublot polygon.
        loTotal.ContainsExclusion.SetValue(lnAreaCount > 1)
        ReDim laCoverage(laBins.Length - 1)
        If laAreas IsNot Nothing AndAlso NativeMethods.CallCoverage(laFootprint, aoData.Length, laBins.Length, lnAreaCount, laBins, aoData, laAreas, laCoverage) Then
            loResults = New CoverageResults(1 + laBins.Length)
            lnRequiredArea = laCoverage(0).RequiredArea
            For lnBin As Integer = 0 To laBins.Length - 1
                loResults.BinCompactionArea.SetValue(Math.Min(laCoverage(lnBin).RequiredArea, laCoverage(lnBin).AreaCovered), lnBin)
                loResults.BinLowerPassCount.SetValue(laBins(lnBin).LowerBound, lnBin)
                loResults.BinUpperPassCount.SetValue(laBins(lnBin).UpperBound, lnBin)
                loResults.BinPercentage.SetValue(Math.Min(100.0F, laCoverage(lnBin).Percentage), lnBin)
            Next
            loResults.SelectionArea.SetValue(lnRequiredArea)
            loResults.SelectionAreaCovered.SetValue(Math.Min(loResults.BinCompactionArea.Sum(), loResults.SelectionArea.GetValue()))
            ' Areas below 0.001 give 0 percent rather than a ratio of near-zero values.
            If loResults.SelectionAreaCovered.GetValue() < 0.001 OrElse loResults.SelectionArea.GetValue() < 0.001 Then
                loResults.SelectionPercentCovered.SetValue(0.0F)
            Else
                loResults.SelectionPercentCovered.SetValue(Math.Min(100.0F, 100.0F * (loResults.SelectionAreaCovered.GetValue() / loResults.SelectionArea.GetValue())))
            End If
            loResults.BinCompactionArea.SetValue(Math.Max(0.0F, loResults.SelectionArea.GetValue() - loResults.SelectionAreaCovered.GetValue()), laBins.Length)
            ' A required area under 1 gives the uncovered slot 0 percent.
            If laCoverage(0).RequiredArea < 1.0F Then
                loResults.BinPercentage.SetValue(0.0F, laBins.Length)
            Else
                loResults.BinPercentage.SetValue(Math.Max(0.0F, 100.0F - loResults.SelectionPercentCovered.GetValue()), laBins.Length)
            End If
            loResults.BinLowerPassCount.SetValue(0, laBins.Length)
            loResults.BinUpperPassCount.SetValue(0, laBins.Length)
            loTotal.SelectionArea.Add(loResults.SelectionArea.GetValue())
            loTotal.SelectionAreaCovered.Add(loResults.SelectionAreaCovered.GetValue())
            If loTotal.SelectionArea.GetValue() < 0.001 OrElse loTotal.SelectionAreaCovered.GetValue() < 0.001 Then
                loTotal.SelectionPercentCovered.SetValue(0.0F)
            Else
                loTotal.SelectionPercentCovered.SetValue(Math.Min(100.0F, 100.0F * (loTotal.SelectionAreaCovered.GetValue() / loTotal.SelectionArea.GetValue())))
            End If
            ' The total is copied from this single result rather than summed, and its bin
            ' percentages are taken against the required area, or set to 0 when that area is under
            ' 1.
            For lnBin As Integer = 0 To laBins.Length
                loTotal.BinCompactionArea.SetValue(loResults.BinCompactionArea.GetValue(lnBin), lnBin)
                If lnRequiredArea < 1.0F Then
                    loTotal.BinPercentage.SetValue(0.0F, lnBin)
                Else
                    loTotal.BinPercentage.SetValue(100.0F * (loTotal.BinCompactionArea.GetValue(lnBin) / lnRequiredArea), lnBin)
                End If
            Next
            aoResults.Add(String.Empty, loTotal)
        End If
        ' True is returned whether or not the native call succeeded; callers see the outcome only
        ' through the entry added to aoResults.
        Return True
    End Function

    ''' <summary>
    ''' Computes the semivariogram of the provided data.
    ''' </summary>
    Private Function RunSemivariogram(aoResults As SVGResults, aoData() As NativeMethods.GenericICDataRecord) As Boolean
        Dim lbResult As Boolean
        Dim loEvent As FortranEvent
        Dim loSettings As NativeMethods.GamvSettings
        ' Fixed settings: 10 lags separated by 4, azimuth 45, angle tolerance 90 and bandwidth 50,
        ' without standardized sills.
        loSettings.AngleTolerance = 90.0F
        loSettings.AzimuthAngle = 45.0F
        loSettings.HorizontalBandwidth = 50.0F
        loSettings.LagCount = 10
        loSettings.LagSeparationDistance = 4.0F
        loSettings.UseStandardizedSills = eLORDATIXYesNo.No
        ' Sized to LagCount plus two, so 12 entries each; the fitted curve arrays hold 100 points.
        Dim laLagDistances(loSettings.LagCount + 1) As Double
        Dim laSVGValues(loSettings.LagCount + 1) As Double
        Dim laFittedLagDistances(99) As Double
        Dim laFittedSVGValues(99) As Double
        Dim laCoefficients(1) As Double
        Try
            Dim loModel As NativeMethods.GamvModelParameters
            Dim lnStatus As Integer = NativeMethods.IC_semivariogram(aoData.Length, aoData, loSettings, laLagDistances, laSVGValues,
                                                                     laCoefficients, laFittedLagDistances, laFittedSVGValues, loModel, loEvent)
            ' Status 1 gives the lag values and a fitted model. Status 3 gives lag values with the
            ' fitted arrays emptied. Any other status logs the native event.
            If lnStatus = 1 Then
                aoResults.FittedCoefficients.SetValues(laCoefficients)
                aoResults.FittedLagDistances.SetValues(laFittedLagDistances)
                aoResults.FittedSVGValues.SetValues(laFittedSVGValues)
            Else
                aoResults.FittedCoefficients.Resize(0, False)
                aoResults.FittedLagDistances.Resize(0, False)
                aoResults.FittedSVGValues.Resize(0, False)
            End If
            If lnStatus = 1 OrElse lnStatus = 3 Then
                aoResults.LagDistances.SetValues(laLagDistances)
                aoResults.Range.SetValue(loModel.Range)
                aoResults.SamplingError.SetValue(loModel.SamplingError)
                aoResults.SVGValues.SetValues(laSVGValues)
                aoResults.Variance.SetValue(loModel.Variance)
                aoResults.VerticalScale.SetValue(loModel.VerticalScale)
                lbResult = True
            Else
                Instrumentation.LogError(loEvent, Logger)
            End If
        Catch ex As Exception
        End Try
        ' False when the native call throws or returns a status other than 1 or 3.
        Return lbResult
    End Function
End Class
