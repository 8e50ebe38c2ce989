' Builds a set of .xlsx workbooks from a project's filter groups and one machine's analyses,
' writing one file per report kind into the folder given to Create. Create is the only public
' entry point. It stores the project, machine, folder, a timestamp suffix and the project's base
' file name in shared properties, and the three sublot helpers read those properties instead of
' taking arguments, so the helpers only work after Create has set them. Each workbook is filled
' sheet by sheet, mostly from DataTables built by the report classes, then sized by
' AutoSizeColumns and written by SaveFile, which records failures in SaveFailed. Because all state
' is shared, each call to Create replaces the values of the previous call.
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports C1.Excel
Imports LORDATIX
Imports Norrilia.Common
Imports Norrilia.Readers

''' <summary>
''' Creates the Excel workbooks of a project's analyses.
''' </summary>
Public NotInheritable Class ExcelGenerator

#Region "Private Properties"
    ''' <summary>
    ''' Set at the start of Create and read by CreateSublotLiftReports, CreateSublotDataLotReports
    ''' and CreateAllSublotsReports, which take no parameters and depend on these values being
    ''' current.
    ''' </summary>
    Private Shared Property SelectedProject As Project
    Private Shared Property SelectedMachine As MachineProject
    ''' <summary>
    ''' Holds Create's asFolder for the sublot helpers; Create itself passes asFolder straight to
    ''' SaveFile.
    ''' </summary>
    Private Shared Property TargetFolder As String
    ''' <summary>
    ''' Four-digit year, month and day, a literal T, then 24-hour hours, minutes and seconds,
    ''' formatted with the invariant culture. Computed once per Create call, so every file from one
    ''' run ends with the same suffix and sorts together.
    ''' </summary>
    Private Shared Property FileSuffix As String
    ''' <summary>
    ''' Project file name without folder or extension; every output file name starts with it.
    ''' </summary>
    Private Shared Property ProjectFilename As String
    ''' <summary>Set by SaveFile when a workbook could not be saved; Create then returns False.</summary>
    Private Shared Property SaveFailed As Boolean
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' A failed save is reported here and not rethrown. The remaining files are still attempted,
    ''' and Create returns False at the end.
    ''' </summary>
    Private Shared Sub SaveFile(ByVal aoWorkbook As C1XLBook, ByVal asFolder As String, ByVal asFilename As String)
        Try
            ' The file name gets ".xlsx" appended here, so callers pass names without an
            ' extension, and the workbook is written in the Open XML format to match.
            aoWorkbook.Save(Path.Combine(asFolder, asFilename & ".xlsx"), FileFormat.OpenXml)
        Catch ex As Exception
            ReportHelpers.HandleException(ex, GetType(ExcelGenerator))
            ' Only ever set to True here; Create resets it before building anything, so a failure
            ' in an earlier call does not leak into the next result.
            SaveFailed = True
        End Try
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Returns True when every step ran without an unhandled exception and every file was saved. Null arguments throw before any state is set. asFolder is not checked.
    ''' </summary>
    Public Shared Function Create(ByVal aoProject As Project, ByVal aoMachineProject As MachineProject, ByVal asFolder As String, ByVal aoReportSettings As ReportSettings) As Boolean
        ' All three null checks run before any shared property is assigned, so a rejected call
        ' leaves the previous call's state untouched.
        If aoProject Is Nothing Then
            Throw New ArgumentNullException("aoProject")
        End If
        If aoMachineProject Is Nothing Then
            Throw New ArgumentNullException("aoMachineProject")
        End If
        If aoReportSettings Is Nothing Then
            Throw New ArgumentNullException("aoReportSettings")
        End If

        ' These assignments must come before the sublot helpers run, because those helpers read
        ' only the shared properties and never the arguments.
        SelectedProject = aoProject
        SelectedMachine = aoMachineProject
        TargetFolder = asFolder
        SaveFailed = False

        Dim lbResult As Boolean
        Try
            Dim lsBaseName As String
            Dim loSheet As XLSheet
            Dim lsCoverageName As String
            Dim loResults As AnalysisResults
            Dim loGroup As FilterGroup

            ' Taken from the local clock, so two calls within the same second produce identical
            ' suffixes and therefore identical file names.
            FileSuffix = DateTime.Now.ToString("yyyyMMddTHHmmss", CultureInfo.InvariantCulture)
            ' For a project file such as folder\site.prj this yields "site", which begins each
            ' file name.
            ProjectFilename = Path.GetFileNameWithoutExtension(aoProject.Filename)

            ' Builds one workbook with a single sheet listing the data lot filter groups; the rest
            ' of Create runs whether or not this setting is on.
            If aoReportSettings.FilterGroupsDetails.GetValue() Then
                Using loBook As New C1XLBook()
                    loBook.Author = Norrilia.Languages.Strings.AppName & " " & Utils.ProductVersion()
                    ' Clearing first means Sheets.Count reflects only the sheets this code adds,
                    ' which the later count checks depend on.
                    loBook.Sheets.Clear()
                    loSheet = loBook.Sheets.Add("Data Lots")
                    ' Header rows go in before any data rows, so AddRow appends below them.
                    FilterGroupSpreadsheetV.AddHeader(loSheet, aoProject, aoMachineProject)

                    ' Only groups whose FolderID equals this fixed key are listed;
                    ' CreateSublotDataLotReports and CreateAllSublotsReports test the same key.
                    For Each loFilterGroup As FilterGroup In aoProject.FilterLibrary.Groups.Where(Function(item) item.FolderID.GetValue() = "3363BC5ED724437287C205E58D10A277")
                        Dim loReport As FilterGroupReportM
                        ' A group without operation filter keys yields a single report with an
                        ' empty key; otherwise one report is built per key, so a group with three
                        ' keys can add up to three rows. Reports that fail IsValid add nothing.
                        If loFilterGroup.OperationFilterKeys.Length = 0 Then
                            loReport = New FilterGroupReportM(aoProject, aoMachineProject, loFilterGroup, ProjectFilename, String.Empty)
                            If loReport.IsValid Then
                                FilterGroupSpreadsheetV.AddRow(loReport, loSheet)
                            End If
                        Else
                            For Each lsFilterKey As String In loFilterGroup.OperationFilterKeys
                                loReport = New FilterGroupReportM(aoProject, aoMachineProject, loFilterGroup, ProjectFilename, lsFilterKey)
                                If loReport.IsValid Then
                                    FilterGroupSpreadsheetV.AddRow(loReport, loSheet)
                                End If
                            Next
                        End If
                    Next

                    ' The Data Lots sheet was already added above, so this check passes and the
                    ' workbook is saved even when no group produced a row, leaving a sheet with
                    ' only the header.
                    If loBook.Sheets.Count > 0 Then
                        AutoSizeColumns(loBook)
                        SaveFile(loBook, asFolder, ProjectFilename & " - " & MachineCategory.ToString(aoMachineProject.Category) & " - Data Lot Filter Groups - " & FileSuffix)
                    End If
                End Using
            End If

            ' Each analysis gets its own set of files, named after the project, the machine
            ' category and the analysis's source filter group.
            For Each loAnalysis As MachineAnalysis In aoMachineProject.Analyses.Values
                lsBaseName = ProjectFilename & " - " & MachineCategory.ToString(aoMachineProject.Category)
                ' If no group is found for the key, reading Name throws and the outer Catch ends
                ' the whole run with False, so no later files are written.
                loGroup = aoProject.FilterLibrary.GetFilterGroup(loAnalysis.SourceFilterGroupKey)
                lsBaseName = lsBaseName & " - " & loGroup.Name
                lsBaseName = LORDATIX.Utility.CleanFileName(lsBaseName, "-"c)

                ' This setting gates the coverage, paver stops and per-measurement workbooks for
                ' every analysis; the sublot section further down does not depend on it.
                If aoReportSettings.IncludeOverall.GetValue() Then
                    ' SingleOrDefault returns Nothing when no overall result has coverage and
                    ' throws when more than one has, which the outer Catch turns into a False
                    ' result for the whole call.
                    loResults = loAnalysis.OverallResults.SingleOrDefault(Function(value) value.Coverage.Count > 0)
                    If loResults IsNot Nothing Then
                        Using loBook As New C1XLBook()
                            loBook.Sheets.Clear()
                            ' The sheet is only added when at least one coverage entry has a
                            ' positive covered or selected area; otherwise the book stays empty
                            ' and the count check below skips saving it.
                            If loResults.Coverage.Any(Function(item) item.Value.SelectionAreaCovered.GetValue() > 0.0F OrElse item.Value.SelectionArea.GetValue() > 0.0F) Then
                                Using loTable As DataTable = CoverageReports.CreateSummaryTable(loResults.Coverage, aoProject.FilterLibrary.OperationFilters, True, True, True)
                                    ' The Key column is dropped before the table is copied into
                                    ' the sheet.
                                    loTable.Columns.Remove("Key")
                                    Dim lsSheetName As String = Norrilia.Languages.Strings.Coverage
                                    loSheet = loBook.Sheets.Add(lsSheetName)
                                    ReportUtils.SaveDataTableToExcel(loTable, loSheet)
                                End Using
                            End If
                            If loBook.Sheets.Count > 0 Then
                                AutoSizeColumns(loBook)
                                SaveFile(loBook, asFolder, lsBaseName & " - " & Norrilia.Languages.Strings.Coverage & " - " & FileSuffix)
                            End If
                        End Using
                    End If

                    ' loResults is reused as the loop variable, so it no longer holds the coverage
                    ' result found above.
                    For Each loResults In loAnalysis.OverallResults
                        If loResults.ThermalProfile IsNot Nothing Then
                            Using loBook As New C1XLBook()
                                loBook.Sheets.Clear()
                                loSheet = loBook.Sheets.Add(Norrilia.Languages.Strings.PaverStops)
                                Using loTable As DataTable = ThermalProfileReports.PaverStopsToTable(loResults.ThermalProfile.PaverStops, loResults.ThermalProfile.SpatialReference, aoProject.DisplaySRS.PrimarySRS, aoMachineProject.CurrentUnits, True)
                                    ReportUtils.SaveDataTableToExcel(loTable, loSheet)
                                End Using
                                AutoSizeColumns(loBook)
                                SaveFile(loBook, asFolder, lsBaseName & " - " & Norrilia.Languages.Strings.PaverStops & " - " & FileSuffix)
                                ' Exit For leaves the Using block, which still disposes the book,
                                ' and stops at the first result that has a thermal profile, so
                                ' each analysis produces at most one paver stops file.
                                Exit For
                            End Using
                        End If
                    Next

                    ' Measurements holds integers that are cast to eDataSource; every overall
                    ' result whose Measurement matches gets its own workbook, so two coverage
                    ' types for one measurement produce two files.
                    For Each lnMeasurementValue As Integer In aoReportSettings.Measurements
                        Dim lnMeasurement As eDataSource = CType(lnMeasurementValue, eDataSource)
                        Dim loSpec As DataSpecTemperature = Nothing
                        aoMachineProject.AnalysisSettings.Specification.TryGetValue(Of DataSpecTemperature)(lnMeasurement, loSpec)

                        For Each loResults In loAnalysis.OverallResults.Where(Function(item) item.Measurement = lnMeasurement)
                            Using loBook As New C1XLBook()
                                loBook.Sheets.Clear()

                                ' The coverage name becomes part of the file name. A Pass result
                                ' with Tag 3 gives the localized pass text followed by " 3". An
                                ' unlisted coverage type gives an empty name, and the file name
                                ' then contains two separators in a row.
                                If loResults.CoverageType = eCoverageType.AllPasses Then
                                    lsCoverageName = Norrilia.Languages.Strings.AllPasses
                                ElseIf loResults.CoverageType = eCoverageType.FinalCoverage Then
                                    lsCoverageName = Norrilia.Languages.Strings.FinalCoverage
                                ElseIf loResults.CoverageType = eCoverageType.RawData Then
                                    lsCoverageName = Norrilia.Languages.Strings.RawData
                                ElseIf loResults.CoverageType = eCoverageType.Pass Then
                                    lsCoverageName = Norrilia.Languages.Strings.Pass & " " & loResults.Tag
                                Else
                                    lsCoverageName = ""
                                End If

                                ' Each sheet is added only when its source data exists, so a
                                ' result with no statistics, histograms, passes or correlations
                                ' yields an empty book that is not saved.
                                If loResults.Statistics IsNot Nothing Then
                                    loSheet = loBook.Sheets.Add(Norrilia.Languages.Strings.Distribution)
                                    Using loTable As DataTable = DistributionReports.StatsToTable(loResults.Statistics)
                                        ReportUtils.SaveDataTableToExcel(loTable, loSheet)
                                    End Using
                                End If

                                If loResults.Histograms IsNot Nothing Then
                                    loSheet = loBook.Sheets.Add("Histogram")
                                    Using loTable As DataTable = DistributionReports.HistogramToTable(loResults.Histograms, MachineProject.MeasurementToString(loResults.Histograms.DataID.GetValue()))
                                        ReportUtils.SaveDataTableToExcel(loTable, loSheet)
                                    End Using
                                End If

                                ' A curve with zero passes adds no compaction curve sheet.
                                If loResults.HistoricalCurve.NumPasses > 0 Then
                                    loSheet = loBook.Sheets.Add(Norrilia.Languages.Strings.CompactionCurve)
                                    Using loTable As DataTable = CompactionCurveReports.ToDataTable(loResults.HistoricalCurve, MachineProject.MeasurementToString(loResults.HistoricalCurve.DataSource.GetValue()))
                                        ReportUtils.SaveDataTableToExcel(loTable, loSheet)
                                    End Using
                                End If

                                ' One sheet is added per correlation key. Its name combines a
                                ' fixed prefix with the spot test type's ShortName, found through
                                ' Items with the same key.
                                For Each lsKey As String In loResults.Correlations.Keys
                                    loSheet = loBook.Sheets.Add("Corr. - " & aoProject.SpotTestTypes.Items(lsKey).ShortName)
                                    Using loTable As DataTable = CorrelationReports.ToDataTable(aoProject.SpotTests, loResults.Correlations(lsKey))
                                        ReportUtils.SaveDataTableToExcel(loTable, loSheet)
                                    End Using
                                Next

                                ' For a Temperature result with final coverage, the name reads
                                ' base name, then measurement, then coverage name, then the
                                ' suffix, each joined by " - ".
                                If loBook.Sheets.Count <> 0 Then
                                    AutoSizeColumns(loBook)
                                    SaveFile(loBook, asFolder, lsBaseName & " - " & MachineProject.MeasurementToString(loResults.Measurement) & " - " & lsCoverageName & " - " & FileSuffix)
                                End If
                            End Using
                        Next
                    Next
                End If
            Next

            ' The whole sublot section, including the summary workbooks and the three helper
            ' reports, runs only when details are requested and at least one analysis has sublots.
            If aoReportSettings.IncludeSublotDetails.GetValue() Then
                If aoMachineProject.Analyses.Values.Any(Function(item) item.Sublots.Count > 0) Then
                    ' Produces one workbook per requested measurement, combining the sublots of
                    ' every analysis in the same sheets.
                    For Each lnMeasurementValue As Integer In aoReportSettings.Measurements
                        Dim lnMeasurement As eDataSource = CType(lnMeasurementValue, eDataSource)
                        Dim loSpec As DataSpecTemperature = Nothing
                        aoMachineProject.AnalysisSettings.Specification.TryGetValue(Of DataSpecTemperature)(lnMeasurement, loSpec)

                        Using loBook As New C1XLBook()
                            loBook.Sheets.Clear()

                            ' The same table is passed to every SummaryToTable call, so rows from
                            ' all analyses and sublots accumulate in one Distribution sheet.
                            Using loTable As New DataTable()
                                For Each loAnalysis As MachineAnalysis In aoMachineProject.Analyses.Values
                                    loGroup = aoProject.FilterLibrary.GetFilterGroup(loAnalysis.SourceFilterGroupKey)
                                    For Each loSublot As KeyValuePair(Of String, Sublots) In loAnalysis.Sublots
                                        Dim loDataSpec As DataSpec = Nothing
                                        Dim loAnalysisResults As AnalysisResultsCollection = Nothing
                                        ' Final coverage results are preferred and raw data is the
                                        ' fallback. When neither exists, loAnalysisResults stays
                                        ' Nothing and is still passed on.
                                        If Not loSublot.Value.TryGetAnalysis(eCoverageType.FinalCoverage, lnMeasurement, loAnalysisResults) Then
                                            loSublot.Value.TryGetAnalysis(eCoverageType.RawData, lnMeasurement, loAnalysisResults)
                                        End If
                                        ' The Overall flag is passed as False when no
                                        ' specification exists for this measurement.
                                        aoMachineProject.AnalysisSettings.Specification.TryGetValue(Of DataSpec)(lnMeasurement, loDataSpec)
                                        Dim loFilter As OperationFilter = Nothing
                                        ' Sublots whose key is not a known operation filter add no
                                        ' row.
                                        If aoProject.FilterLibrary.OperationFilters.TryGetValue(loSublot.Key, loFilter) Then
                                            SublotReports.SummaryToTable(loGroup.Name, loFilter.Name.GetValue(), aoMachineProject.AnalysisSettings, loDataSpec IsNot Nothing AndAlso loDataSpec.Overall.IsActive, loSublot.Value.Definitions, loAnalysisResults, loTable, True)
                                        End If
                                    Next
                                Next
                                RemoveColumn(loTable, "SublotKey")
                                ' This sheet is added even when the table has no rows, so every
                                ' measurement's workbook has at least one sheet.
                                loSheet = loBook.Sheets.Add(Norrilia.Languages.Strings.Distribution)
                                ReportUtils.SaveDataTableToExcel(loTable, loSheet)
                            End Using

                            ' Thermal segregation and differential sheets only make sense for
                            ' pavers measuring temperature, so other combinations keep just the
                            ' Distribution sheet.
                            If aoMachineProject.Category = eMachineCategory.Paver AndAlso lnMeasurement = eDataSource.Temperature Then
                                Using loTable As New DataTable()
                                    For Each loAnalysis As MachineAnalysis In aoMachineProject.Analyses.Values
                                        loGroup = aoProject.FilterLibrary.GetFilterGroup(loAnalysis.SourceFilterGroupKey)
                                        For Each loSublot As KeyValuePair(Of String, Sublots) In loAnalysis.Sublots
                                            Dim loAnalysisResults As AnalysisResultsCollection = Nothing
                                            loSublot.Value.TryGetAnalysis(eCoverageType.RawData, lnMeasurement, loAnalysisResults)
                                            Dim loFilter As OperationFilter = Nothing
                                            aoProject.FilterLibrary.OperationFilters.TryGetValue(loSublot.Key, loFilter)
                                            ' A row needs raw data results, a matching operation
                                            ' filter and the temperature specification fetched for
                                            ' this measurement, because the semivariogram settings
                                            ' come from that specification.
                                            If loAnalysisResults IsNot Nothing AndAlso loFilter IsNot Nothing AndAlso loSpec IsNot Nothing Then
                                                Semivariogram.AllSublotsToTableTransverse(loGroup.Name, loFilter.Name.GetValue(), loAnalysisResults, loSpec.Semivariogram, loTable, True)
                                            End If
                                        Next
                                    Next
                                    If loTable.Rows.Count > 0 Then
                                        RemoveColumn(loTable, "SublotKey")
                                        loSheet = loBook.Sheets.Add(Norrilia.Languages.Strings.ThermalSegregationIndex)
                                        ReportUtils.SaveDataTableToExcel(loTable, loSheet)
                                    End If
                                End Using

                                Using loTable As New DataTable()
                                    For Each loAnalysis As MachineAnalysis In aoMachineProject.Analyses.Values
                                        loGroup = aoProject.FilterLibrary.GetFilterGroup(loAnalysis.SourceFilterGroupKey)
                                        For Each loSublot As KeyValuePair(Of String, Sublots) In loAnalysis.Sublots
                                            Dim loFilter As OperationFilter = Nothing
                                            aoProject.FilterLibrary.OperationFilters.TryGetValue(loSublot.Key, loFilter)
                                            Dim loAnalysisResults As AnalysisResultsCollection = Nothing
                                            loSublot.Value.TryGetAnalysis(eCoverageType.RawData, lnMeasurement, loAnalysisResults)
                                            If loAnalysisResults IsNot Nothing AndAlso loFilter IsNot Nothing Then
                                                If loAnalysisResults.Any(Function(item) item.Differentials IsNot Nothing) Then
                                                    ' When no temperature specification exists, loSpec?.
                                                    ' yields Nothing for the thresholds, and If(...,
                                                    ' False) treats pricing as disabled instead of
                                                    ' passing Nothing.
                                                    DifferentialReports.DetailsToTable(loGroup.Name, loFilter.Name.GetValue(), loAnalysisResults, loSpec?.DifferentialThresholds, If(loSpec?.DifferentialPricing.IsEnabled.GetValue(), False), loTable, True)
                                                End If
                                            End If
                                        Next
                                    Next
                                    If loTable.Rows.Count > 0 Then
                                        ' Both columns are removed through RemoveColumn, which
                                        ' does nothing for a name the table does not contain.
                                        RemoveColumn(loTable, "Key")
                                        RemoveColumn(loTable, "SublotKey")
                                        loSheet = loBook.Sheets.Add(Norrilia.Languages.Strings.Differential)
                                        ReportUtils.SaveDataTableToExcel(loTable, loSheet)
                                    End If
                                End Using
                            End If

                            ' loSheet is the last sheet added to this book: Distribution, Thermal
                            ' Segregation Index or Differential. Only its row count decides
                            ' whether the file is saved.
                            If loSheet.Rows.Count > 0 Then
                                AutoSizeColumns(loBook)
                                ' The base name leaves out the group name because this file spans
                                ' every analysis.
                                lsBaseName = ProjectFilename & " - " & MachineCategory.ToString(aoMachineProject.Category)
                                lsBaseName = LORDATIX.Utility.CleanFileName(lsBaseName, "-"c)
                                SaveFile(loBook, asFolder, lsBaseName & " - Sublots - " & MachineProject.MeasurementToString(lnMeasurement) & " - " & FileSuffix)
                            End If
                        End Using
                    Next

                    ' The coverage and summary workbooks are each built across all analyses and
                    ' sublots, and each is saved only when its sheet received rows.
                    If aoReportSettings.IncludeSublotSummary.GetValue() Then
                        Using loBook As New C1XLBook()
                            loBook.Sheets.Clear()
                            ' The sheet is created before the table is filled, so the row count
                            ' check below guards against saving an empty book.
                            loSheet = loBook.Sheets.Add("Coverage")
                            Using loTable As New DataTable()
                                For Each loAnalysis As MachineAnalysis In aoMachineProject.Analyses.Values
                                    loGroup = aoProject.FilterLibrary.GetFilterGroup(loAnalysis.SourceFilterGroupKey)
                                    For Each loSublot As KeyValuePair(Of String, Sublots) In loAnalysis.Sublots
                                        Dim loFilter As OperationFilter = Nothing
                                        aoProject.FilterLibrary.OperationFilters.TryGetValue(loSublot.Key, loFilter)
                                        If loFilter IsNot Nothing Then
                                            SublotReports.CoverageToTable(loGroup.Name, loFilter.Name.GetValue(), aoMachineProject.AnalysisSettings, loSublot.Value, loTable, True)
                                        End If
                                    Next
                                Next
                                ' Columns appear only once some CoverageToTable call has defined
                                ' them; an untouched table is not written.
                                If loTable.Columns.Count > 0 Then
                                    RemoveColumn(loTable, "SublotKey")
                                    RemoveColumn(loTable, "SublotMidpoint")
                                    ReportUtils.SaveDataTableToExcel(loTable, loSheet)
                                End If
                            End Using
                            If loSheet.Rows.Count > 0 Then
                                AutoSizeColumns(loBook)
                                lsBaseName = ProjectFilename & " - " & MachineCategory.ToString(aoMachineProject.Category)
                                lsBaseName = LORDATIX.Utility.CleanFileName(lsBaseName, "-"c)
                                SaveFile(loBook, asFolder, lsBaseName & " - Sublots - Coverage - " & FileSuffix)
                            End If
                        End Using

                        Using loBook As New C1XLBook()
                            loBook.Sheets.Clear()
                            loSheet = loBook.Sheets.Add("Summary")
                            Using loTable As New DataTable()
                                For Each loAnalysis As MachineAnalysis In aoMachineProject.Analyses.Values
                                    loGroup = aoProject.FilterLibrary.GetFilterGroup(loAnalysis.SourceFilterGroupKey)
                                    For Each loSublot As KeyValuePair(Of String, Sublots) In loAnalysis.Sublots
                                        Dim loFilter As OperationFilter = Nothing
                                        aoProject.FilterLibrary.OperationFilters.TryGetValue(loSublot.Key, loFilter)
                                        If loFilter IsNot Nothing Then
                                            SublotReports.DetailsToTable(loGroup.Name, loFilter.Name.GetValue(), aoMachineProject, loSublot.Value, loTable, True)
                                        End If
                                    Next
                                Next
                                ' Unlike the coverage table, this table is written without a
                                ' column check; an empty table goes through the same row count
                                ' test before saving.
                                RemoveColumn(loTable, "SublotKey")
                                ReportUtils.SaveDataTableToExcel(loTable, loSheet)
                            End Using
                            If loSheet.Rows.Count > 0 Then
                                AutoSizeColumns(loBook)
                                lsBaseName = ProjectFilename & " - " & MachineCategory.ToString(aoMachineProject.Category)
                                lsBaseName = LORDATIX.Utility.CleanFileName(lsBaseName, "-"c)
                                SaveFile(loBook, asFolder, lsBaseName & " - Sublots - Summary - " & FileSuffix)
                            End If
                        End Using
                    End If

                    ' Each helper decides for itself whether it has anything to write and saves
                    ' its own file through SaveFile, so a save failure in any of them also affects
                    ' the final result.
                    CreateSublotLiftReports()
                    CreateSublotDataLotReports()
                    CreateAllSublotsReports()
                End If
            End If

            ' Reaching this line means no exception escaped, so the result depends only on whether
            ' any SaveFile call failed.
            lbResult = Not SaveFailed
        Catch ex As Exception
            ' An exception stops every report that has not been written yet; files already saved
            ' stay in the folder.
            ReportHelpers.HandleException(ex, GetType(ExcelGenerator))
            lbResult = False
        End Try

        Return lbResult
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Sizes every sheet in the book the same way; each workbook calls this once, after all of its
    ''' sheets are filled and before it is saved.
    ''' </summary>
    Private Shared Sub AutoSizeColumns(ByVal aoWorkbook As C1XLBook)
        For Each loSheet As XLSheet In aoWorkbook.Sheets
            AutoSizeColumns(aoWorkbook, loSheet)
        Next
    End Sub

    ''' <summary>
    ''' Fits each column to its widest non-empty cell. It measures the text as the cell would
    ''' display it, in that cell's font, rounds up to whole pixels and converts the result to twips
    ''' for the column width. Columns with no values keep their existing width.
    ''' </summary>
    Private Shared Sub AutoSizeColumns(ByVal aoWorkbook As C1XLBook, ByVal aoSheet As XLSheet)
        Using Graphics.FromHwnd(IntPtr.Zero)
            For lnColumn As Integer = 0 To aoSheet.Columns.Count - 1
                ' -1 means no value has been measured yet in this column, which keeps the width
                ' assignment below from running for empty columns.
                Dim lnMaxWidth As Integer = -1
                For lnRow As Integer = 0 To aoSheet.Rows.Count - 1
                    Dim loValue As Object = aoSheet(lnRow, lnColumn).Value
                    If loValue IsNot Nothing Then
                        Dim lsText As String = loValue.ToString()
                        Dim loStyle As XLStyle = aoSheet(lnRow, lnColumn).Style
                        Dim loFont As XLFont
                        Dim loSize As Size

                        ' When the cell has a number format and the value is formattable, the
                        ' Excel format is converted to a .NET format, so the measured text matches
                        ' what is shown. A value of 3.14159 in a "0.00" style is measured as
                        ' "3.14".
                        If loStyle IsNot Nothing AndAlso loStyle.Format.Length > 0 Then
                            Dim loFormattable As IFormattable = TryCast(loValue, IFormattable)
                            If loFormattable IsNot Nothing Then
                                Dim lsFormat As String = XLStyle.FormatXLToDotNet(loStyle.Format, CultureInfo.CurrentCulture)
                                lsText = loFormattable.ToString(lsFormat, CultureInfo.CurrentCulture)
                            End If
                        End If

                        ' Cells without their own font fall back to the workbook default, so every
                        ' measured cell has a font.
                        If loStyle IsNot Nothing AndAlso loStyle.Font IsNot Nothing Then
                            loFont = loStyle.Font
                        Else
                            loFont = aoWorkbook.DefaultFont
                        End If

                        ' Size.Ceiling rounds fractional measurements up, so a measured width of
                        ' 41.2 pixels counts as 42 and the text is not clipped.
                        loSize = Size.Ceiling(loFont.GetMeasure(lsText))
                        If loSize.Width > lnMaxWidth Then
                            lnMaxWidth = loSize.Width
                        End If
                    End If

                    ' The width is assigned again after every row once any value has been seen;
                    ' because lnMaxWidth only grows, the last assignment holds the maximum over
                    ' all rows.
                    If lnMaxWidth > -1 Then
                        aoSheet.Columns(lnColumn).Width = C1XLBook.PixelsToTwips(CDbl(lnMaxWidth))
                    End If
                Next
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Removes a column only when the table allows it. Looking up a name the table does not contain
    ''' returns Nothing, CanRemove is then False, and nothing happens, so callers may remove columns
    ''' that a report did not create.
    ''' </summary>
    Private Shared Sub RemoveColumn(ByVal aoTable As DataTable, ByVal asName As String)
        Dim loColumn As DataColumn
        Dim loColumns As DataColumnCollection = aoTable.Columns
        loColumn = loColumns(asName)
        If loColumns?.CanRemove(loColumn) Then
            loColumns.Remove(asName)
        End If
    End Sub

    ''' <summary>
    ''' Writes one lift workbook for the machine. The guards call None on the DRS or TSI check and
    ''' None on a source group FolderID test with a fixed key different from the data lot one, and
    ''' they need a temperature specification, whose thresholds, semivariogram and pricing settings
    ''' both sheets use.
    ''' </summary>
    Private Shared Sub CreateSublotLiftReports()
        Dim lsBaseName As String
        Dim loSheet As XLSheet
        Dim loSpec As DataSpecTemperature = Nothing

        If Not SelectedMachine.Analyses.Values.None(Function(item) item.HasDrsResults() OrElse item.HasTsiResults()) Then
            If Not SelectedMachine.Analyses.Values.None(Function(item) SelectedProject.FilterLibrary.GetFilterGroup(item.SourceFilterGroupKey).FolderID.GetValue() = "1649ECBF6950445BB3F1F50C257E270C") AndAlso SelectedMachine.AnalysisSettings.Specification.TryGetValue(Of DataSpecTemperature)(eDataSource.Temperature, loSpec) Then
                ' Once the guards pass, the book is always sized and saved, even when neither Any
                ' check below adds a sheet.
                Using loBook As New C1XLBook()
                    loBook.Sheets.Clear()

                    If SelectedMachine.Analyses.Values.Any(Function(item) item.HasDrsResults()) Then
                        ' Built from the library's filter groups and every analysis, using the
                        ' specification's differential thresholds and pricing in the machine's
                        ' current units.
                        Using loTable As DataTable = LiftReports.CreateDrsReport(SelectedProject.FilterLibrary.Groups, SelectedMachine.Analyses.Values, loSpec.DifferentialThresholds, loSpec.DifferentialPricing, SelectedMachine.CurrentUnits)
                            loSheet = loBook.Sheets.Add(Norrilia.Languages.Strings.Differential)
                            ReportUtils.SaveDataTableToExcel(loTable, loSheet)
                        End Using
                    End If

                    If SelectedMachine.Analyses.Values.Any(Function(item) item.HasTsiResults()) Then
                        Using loTable As DataTable = LiftReports.CreateTsiReport(SelectedProject.FilterLibrary.Groups, SelectedMachine.Analyses.Values, loSpec.Semivariogram.TsiSpecification, loSpec.Semivariogram.TsiPricing, SelectedMachine.CurrentUnits)
                            loSheet = loBook.Sheets.Add(Norrilia.Languages.Strings.ThermalSegregationIndex)
                            ReportUtils.SaveDataTableToExcel(loTable, loSheet)
                        End Using
                    End If

                    AutoSizeColumns(loBook)
                    lsBaseName = ProjectFilename & " - " & MachineCategory.ToString(SelectedMachine.Category)
                    lsBaseName = LORDATIX.Utility.CleanFileName(lsBaseName, "-"c)
                    SaveFile(loBook, TargetFolder, lsBaseName & " - Lift - " & FileSuffix)
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Follows the same guards and layout as CreateSublotLiftReports, but it tests the data lot
    ''' folder key and builds its tables through DataLotReports, saving under a " - Data Lot - "
    ''' name.
    ''' </summary>
    Private Shared Sub CreateSublotDataLotReports()
        Dim lsBaseName As String
        Dim loSheet As XLSheet
        Dim loSpec As DataSpecTemperature = Nothing

        If Not SelectedMachine.Analyses.Values.None(Function(item) item.HasDrsResults() OrElse item.HasTsiResults()) Then
            If Not SelectedMachine.Analyses.Values.None(Function(item) SelectedProject.FilterLibrary.GetFilterGroup(item.SourceFilterGroupKey).FolderID.GetValue() = "3363BC5ED724437287C205E58D10A277") AndAlso SelectedMachine.AnalysisSettings.Specification.TryGetValue(Of DataSpecTemperature)(eDataSource.Temperature, loSpec) Then
                Using loBook As New C1XLBook()
                    loBook.Sheets.Clear()

                    If SelectedMachine.Analyses.Values.Any(Function(item) item.HasDrsResults()) Then
                        Using loTable As DataTable = DataLotReports.CreateDrsReport(SelectedProject.FilterLibrary.Groups, SelectedMachine.Analyses.Values, loSpec.DifferentialThresholds, loSpec.DifferentialPricing, SelectedMachine.CurrentUnits)
                            loSheet = loBook.Sheets.Add(Norrilia.Languages.Strings.Differential)
                            ReportUtils.SaveDataTableToExcel(loTable, loSheet)
                        End Using
                    End If

                    If SelectedMachine.Analyses.Values.Any(Function(item) item.HasTsiResults()) Then
                        Using loTable As DataTable = DataLotReports.CreateTsiReport(SelectedProject.FilterLibrary.Groups, SelectedMachine.Analyses.Values, loSpec.Semivariogram.TsiSpecification, loSpec.Semivariogram.TsiPricing, SelectedMachine.CurrentUnits)
                            loSheet = loBook.Sheets.Add(Norrilia.Languages.Strings.ThermalSegregationIndex)
                            ReportUtils.SaveDataTableToExcel(loTable, loSheet)
                        End Using
                    End If

                    AutoSizeColumns(loBook)
                    lsBaseName = ProjectFilename & " - " & MachineCategory.ToString(SelectedMachine.Category)
                    lsBaseName = LORDATIX.Utility.CleanFileName(lsBaseName, "-"c)
                    SaveFile(loBook, TargetFolder, lsBaseName & " - Data Lot - " & FileSuffix)
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes cells directly instead of going through a DataTable. Captions go in row 0 and one row
    ''' per sublot item starts at row 1. The guards match CreateSublotDataLotReports, and the sheets
    ''' repeat the differential and thermal segregation data sublot by sublot.
    ''' </summary>
    Private Shared Sub CreateAllSublotsReports()
        Dim lnRow As Integer
        Dim lsBaseName As String
        Dim loSheet As XLSheet
        Dim loSpec As DataSpecTemperature = Nothing

        If Not SelectedMachine.Analyses.Values.None(Function(item) item.HasDrsResults() OrElse item.HasTsiResults()) Then
            If Not SelectedMachine.Analyses.Values.None(Function(item) SelectedProject.FilterLibrary.GetFilterGroup(item.SourceFilterGroupKey).FolderID.GetValue() = "3363BC5ED724437287C205E58D10A277") AndAlso SelectedMachine.AnalysisSettings.Specification.TryGetValue(Of DataSpecTemperature)(eDataSource.Temperature, loSpec) Then
                Using loBook As New C1XLBook()
                    loBook.Sheets.Clear()

                    If SelectedMachine.Analyses.Values.Any(Function(item) item.HasDrsResults()) Then
                        Dim loDrs As New AllSublotsDrs(SelectedProject.FilterLibrary, SelectedMachine.Analyses.Values, loSpec.DifferentialThresholds, SelectedMachine.CurrentUnits, True)
                        loSheet = loBook.Sheets.Add(Norrilia.Languages.Strings.Differential)
                        loSheet(0, 0).Value = loDrs.FilterGroupCaption
                        loSheet(0, 1).Value = loDrs.OperationFilterCaption
                        loSheet(0, 2).Value = loDrs.StartDistanceCaption
                        loSheet(0, 3).Value = loDrs.SublotLengthCaption
                        loSheet(0, 4).Value = loDrs.DrsValueCaption
                        loSheet(0, 5).Value = loDrs.DrsCategoryCaption
                        ' The price column is written only when pricing is enabled, and the same
                        ' check guards each data row, so headers and values stay in the same
                        ' columns.
                        If loSpec.DifferentialPricing.IsEnabled.GetValue() Then
                            loSheet(0, 6).Value = loDrs.PriceAdjustmentCaption
                        End If

                        lnRow = 1
                        For lnIndex As Integer = 0 To loDrs.Items.Count - 1
                            Dim loItem As SublotDrs = loDrs.Items(lnIndex)
                            loSheet(lnRow, 0).Value = loItem.FilterGroupName
                            loSheet(lnRow, 1).Value = loItem.OperationFilterName
                            loSheet(lnRow, 2).Value = loItem.StartDistance
                            loSheet(lnRow, 3).Value = loItem.SublotLength
                            loSheet(lnRow, 4).Value = loItem.Drs
                            loSheet(lnRow, 5).Value = loItem.DrsCategory
                            If loSpec.DifferentialPricing.IsEnabled.GetValue() Then
                                loSheet(lnRow, 6).Value = loItem.PriceAdjustment
                            End If
                            lnRow += 1
                        Next
                    End If

                    If SelectedMachine.Analyses.Values.Any(Function(item) item.HasTsiResults()) Then
                        ' Category columns follow their values only when the specification is
                        ' enabled, and the price column comes last when pricing is enabled. With
                        ' both on, columns 5 to 10 hold SD category, TSVI, TSVI category, TSI, TSI
                        ' category and price. With only pricing on, columns 5 to 7 hold TSVI, TSI
                        ' and price.
                        Dim lnColumn As Integer
                        Dim lbSpecEnabled As Boolean = loSpec.Semivariogram.TsiSpecification.IsEnabled.GetValue()
                        Dim lbPricingEnabled As Boolean = loSpec.Semivariogram.TsiPricing.IsEnabled.GetValue()
                        ' The enabled flags are read once before the loops, so the header and
                        ' every row use the same column layout.
                        Dim loTsi As New AllSublotsTsi(SelectedProject.FilterLibrary, SelectedMachine.Analyses.Values, loSpec.Semivariogram, SelectedMachine.CurrentUnits, True)

                        loSheet = loBook.Sheets.Add(Norrilia.Languages.Strings.ThermalSegregationIndex)
                        loSheet(0, 0).Value = loTsi.FilterGroupCaption
                        loSheet(0, 1).Value = loTsi.OperationFilterCaption
                        loSheet(0, 2).Value = loTsi.StartDistanceCaption
                        loSheet(0, 3).Value = loTsi.SublotLengthCaption
                        loSheet(0, 4).Value = loTsi.StandardDeviationCaption
                        lnColumn = 5
                        If lbSpecEnabled Then
                            loSheet(0, lnColumn).Value = loTsi.StandardDeviationCategoryCaption
                            lnColumn += 1
                        End If
                        loSheet(0, lnColumn).Value = loTsi.TsviCaption
                        lnColumn += 1
                        If lbSpecEnabled Then
                            loSheet(0, lnColumn).Value = loTsi.TsviCategoryCaption
                            lnColumn += 1
                        End If
                        loSheet(0, lnColumn).Value = loTsi.TsiCaption
                        lnColumn += 1
                        If lbSpecEnabled Then
                            loSheet(0, lnColumn).Value = loTsi.TsiCategoryCaption
                            lnColumn += 1
                        End If
                        If lbPricingEnabled Then
                            loSheet(0, lnColumn).Value = loTsi.PriceAdjustmentCaption
                        End If

                        lnRow = 1
                        For lnIndex As Integer = 0 To loTsi.Items.Count - 1
                            Dim loItem As SublotTsi = loTsi.Items(lnIndex)
                            loSheet(lnRow, 0).Value = loItem.FilterGroupName
                            loSheet(lnRow, 1).Value = loItem.OperationFilterName
                            loSheet(lnRow, 2).Value = loItem.StartDistance
                            loSheet(lnRow, 3).Value = loItem.SublotLength
                            loSheet(lnRow, 4).Value = loItem.StandardDeviation
                            ' Reset for each row so values follow the same optional-column
                            ' sequence as the header row above.
                            lnColumn = 5
                            If lbSpecEnabled Then
                                loSheet(lnRow, lnColumn).Value = loItem.StandardDeviationCategory
                                lnColumn += 1
                            End If
                            loSheet(lnRow, lnColumn).Value = loItem.Tsvi
                            lnColumn += 1
                            If lbSpecEnabled Then
                                loSheet(lnRow, lnColumn).Value = loItem.TsviCategory
                                lnColumn += 1
                            End If
                            loSheet(lnRow, lnColumn).Value = loItem.Tsi
                            lnColumn += 1
                            If lbSpecEnabled Then
                                loSheet(lnRow, lnColumn).Value = loItem.TsiCategory
                                lnColumn += 1
                            End If
                            If lbPricingEnabled Then
                                loSheet(lnRow, lnColumn).Value = loItem.PriceAdjustment
                            End If
                            lnRow += 1
                        Next
                    End If

                    ' The book is saved once the guards pass, holding whichever of the two sheets
                    ' had results.
                    AutoSizeColumns(loBook)
                    lsBaseName = ProjectFilename & " - " & MachineCategory.ToString(SelectedMachine.Category)
                    lsBaseName = LORDATIX.Utility.CleanFileName(lsBaseName, "-"c)
                    SaveFile(loBook, TargetFolder, lsBaseName & " - Sublot - " & FileSuffix)
                End Using
            End If
        End If
    End Sub
#End Region

End Class
