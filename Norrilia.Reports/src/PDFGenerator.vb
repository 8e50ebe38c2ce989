' Builds a PDF report for one project and its machine project, saves it under a timestamped name
' in a target folder and then tries to open it. Create is the only public entry point. It stores
' its inputs in the Current* properties, then writes project info, imported files, analysis
' settings and, for each analysis, coverage, paver stops, thermal profile, overall results and
' sublot results, each through a private Add* helper into the shared moPDF document. Every table
' goes through the one moTable grid, and several charts reuse the one moChartC1 chart. Each helper
' therefore binds its data, appends the rendered table or image and unbinds before the next helper
' runs. WPF chart controls are rendered on short-lived STA threads that the caller joins, and
' every image or stream handed to the document is kept in DisposableObjects until the generator
' itself is disposed.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports LORDATIX.Extensions
Imports LORDATIX.Reports.PDF
Imports LORDATIX.Collections
Imports LORDATIX.Units
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.Languages
Imports DevExpress.XtraCharts
Imports C1.WPF.C1Chart
Imports C1.Win.C1FlexGrid
Imports Telerik.Windows.Media.Imaging

''' <summary>
''' One instance can run Create more than once, and its fields carry state between calls: moPDF is
''' replaced on each call, while tracked images and streams pile up until Dispose. Callers should
''' dispose the generator once they are done with it, because the report images are released only
''' then.
''' </summary>
Public NotInheritable Class PDFGenerator
    Implements IDisposable

#Region "Class Level Variables"
    'Dispose variables
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' A new document is assigned at the start of each Create and disposed in Create's Finally
    ''' block. The Add* helpers all write to whichever document is current, so they only make sense
    ''' while Create is running.
    ''' </summary>
    Private _moPDF As PdfDocument
    ''' <summary>
    ''' Shared chart used for histograms, sublot summary charts and acceptance charts. Each user
    ''' sets its size (the sublot charts also call Initialize), draws into it and takes a PNG image
    ''' of it with GetImage before the next user redraws it.
    ''' </summary>
    Private ReadOnly _moChartC1 As New ChartEx
    ''' <summary>
    ''' Shared grid wrapper through which every table in the report is laid out. The usual sequence
    ''' is Reset, configure GridEx, bind a DataTable, add the grid to the PDF, then set DataSource
    ''' back to Nothing before the DataTable's Using block disposes it.
    ''' </summary>
    Private ReadOnly _moTable As New PdfTable

    Private _CurrentProject As Project
    Private _CurrentMachineProject As MachineProject
    Private _CurrentReportSettings As ReportSettings

    ''' <summary>
    ''' Holds every image, bitmap and memory stream passed to moPDF. They are disposed only in
    ''' Dispose(True), so they outlive Save and keep growing across repeated Create calls.
    ''' </summary>
    Private ReadOnly _DisposableObjects As New Collection(Of IDisposable)

#Region "Consts"
    ''' <summary>
    ''' Appearance name given to every chart created as a DXChartEx: coverage pies, semivariograms
    ''' and correlation charts.
    ''' </summary>
    Private Const csChartAppearance As String = "Nature Colors"
#End Region

#End Region

#Region "Properties"

    Private Property moPDF() As PdfDocument
        Get
            Return _moPDF
        End Get
        Set(ByVal value As PdfDocument)
            _moPDF = value
        End Set
    End Property

    Private ReadOnly Property moChartC1() As ChartEx
        Get
            Return _moChartC1
        End Get
    End Property

    Private ReadOnly Property moTable() As PdfTable
        Get
            Return _moTable
        End Get
    End Property

    Private Property CurrentProject As Project
        Get
            Return _CurrentProject
        End Get
        Set(value As Project)
            _CurrentProject = value
        End Set
    End Property

    Private Property CurrentMachineProject As MachineProject
        Get
            Return _CurrentMachineProject
        End Get
        Set(value As MachineProject)
            _CurrentMachineProject = value
        End Set
    End Property

    Private Property CurrentReportSettings As ReportSettings
        Get
            Return _CurrentReportSettings
        End Get
        Set(value As ReportSettings)
            _CurrentReportSettings = value
        End Set
    End Property

    Private ReadOnly Property DisposableObjects As Collection(Of IDisposable)
        Get
            Return _DisposableObjects
        End Get
    End Property

#End Region

#Region "Dispose Methods"

    ''' <summary>
    ''' Runs the managed cleanup and suppresses finalization, following the usual IDisposable
    ''' pattern.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Releases the tracked images and streams first, then the document, the shared chart and the
    ''' shared grid. Managed objects are touched only when disposing is True, and the disposedValue
    ''' flag turns any later call into a no-op.
    ''' </summary>
    Private Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                'Dispose of all tracked disposable objects
                If DisposableObjects IsNot Nothing Then
                    ' Objects are disposed in the order they were added; clearing the collection
                    ' afterwards drops the references to the disposed objects.
                    For Each loDisposableObject In DisposableObjects
                        loDisposableObject.Dispose()
                    Next

                    DisposableObjects.Clear()
                End If

                'MakeNothing objects
                moPDF?.Dispose()
                moChartC1?.Dispose()
                moTable?.Dispose()
            End If
        End If

        Me.disposedValue = True
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns True only when the whole report was built and saved. Any exception from building or
    ''' saving goes to ReportHelpers.HandleException and yields False, and then no file is opened.
    ''' The project info section is always written; every other section depends on flags in
    ''' aoReportSettings.
    ''' </summary>
    Public Function Create(ByVal aoProject As Project, ByVal aoMachineProject As MachineProject, ByVal asTargetFolder As String, ByVal aoReportSettings As ReportSettings) As Boolean
        ' Stays empty unless the save path is built, and is read after the Try only when lbSuccess
        ' is True.
        Dim lsFilename As String = ""
        Dim lsProjectName As String
        ' Declared outside the Try so that the Finally block can dispose the logo bitmap whether
        ' or not the build failed.
        Dim loHeaderImage As Bitmap = Nothing
        Dim lbSuccess As Boolean

        Try
            'Set reporting variables
            CurrentProject = aoProject
            CurrentMachineProject = aoMachineProject
            CurrentReportSettings = aoReportSettings

            'Create the PDF object
            moPDF = New PdfDocument(0.75F)
            ' The title is the localized report prefix followed by the project name. The project
            ' info page that follows is added regardless of report settings.
            moPDF.Title = Strings.ReportPrefix & aoProject.ProjectName.GetValue

            'ADD PROJECT INFO
            Using loData As DataTable = FileReports.ProjectInfoToTable(aoProject)
                'Clear table
                moTable.Reset()

                moTable.GridEx.SuspendRedraw()

                ' Top alignment in both the normal and the alternating row styles keeps cell text
                ' at the top once AutoSizeRows gives rows different heights.
                moTable.GridEx.Styles.Item(CellStyleEnum.Normal).TextAlign = TextAlignEnum.GeneralTop
                moTable.GridEx.Styles.Item(CellStyleEnum.Alternate).TextAlign = TextAlignEnum.GeneralTop

                moTable.GridEx.AutoGenerateColumns = True
                ' 7.0 is the width used for full-width tables in this class; the distribution,
                ' differential summary and semivariogram tables use 4.0 instead.
                moTable.GridEx.SetWidth(7.0#)

                moTable.GridEx.AutoResize = False
                ' One fixed header row holds the column captions and there is no fixed row-header
                ' column, so Cols(0) is the first data column.
                moTable.GridEx.Rows.Fixed = 1
                moTable.GridEx.Cols.Fixed = 0

                moTable.GridEx.DataSource = loData

                ' Formatting and sizing come after binding because they depend on the generated
                ' columns and on the cell contents.
                moTable.GridEx.UpdateColumnFormats()
                moTable.GridEx.AutoSizeCols()
                moTable.GridEx.AutoSizeRows()
                moTable.GridEx.AutoSizeHeight()

                moTable.GridEx.ResumeRedraw()

                'Add to page
                moPDF.AddPage()
                moPDF.AddParagraph(Strings.ProjectInfo, eStyle.Heading, True)
                moPDF.MoveDown()
                ' The grid must still be bound when AddTable runs. It is unbound just after, so it
                ' no longer refers to the DataTable when the Using block disposes that table.
                moPDF.AddTable(moTable.GridEx)

                'Clear grid
                moTable.GridEx.DataSource = Nothing
            End Using

            'ADD IMPORTED FILES INFO
            If aoReportSettings.ImportedFiles.GetValue OrElse aoReportSettings.ImportedFilesDetails.GetValue Then
                ' The Imported Files heading appears when either the summary table or the per-file
                ' details are requested. Move(0, 12) adds 12 extra units of space on top of the
                ' normal MoveDown.
                moPDF.Move(0, 12) 'extra move down
                moPDF.MoveDown()
                moPDF.AddParagraph(Strings.ImportedFiles, eStyle.Heading, True)

                ' The summary table lists all imported files in one grid, under a Summary title.
                If aoReportSettings.ImportedFiles.GetValue Then
                    Using loData As DataTable = FileReports.ImportedFilesToTable(aoMachineProject.ImportedFiles)
                        'Clear table
                        moTable.Reset()

                        moTable.GridEx.SuspendRedraw()

                        'Export data set to grid
                        moTable.GridEx.AutoGenerateColumns = True
                        moTable.GridEx.SetWidth(7.0#)

                        moTable.GridEx.AutoResize = False
                        moTable.GridEx.Rows.Fixed = 1
                        moTable.GridEx.Cols.Fixed = 0

                        moTable.GridEx.DataSource = loData

                        'Format labels
                        For liForIndex As Integer = 1 To moTable.GridEx.LastCol
                            ' Every column from index 1 on is right-aligned. Column 0 is hidden on
                            ' the next line, so only the remaining columns appear in the PDF.
                            moTable.GridEx.Cols(liForIndex).TextAlign = TextAlignEnum.RightTop
                        Next
                        moTable.GridEx.Cols(0).Visible = False
                        moTable.GridEx.UpdateColumnFormats()
                        moTable.GridEx.AutoSizeCols()
                        moTable.GridEx.AutoSizeHeight()

                        moTable.GridEx.ResumeRedraw()

                        'Add to page
                        moPDF.MoveDown()
                        moPDF.AddParagraph(Strings.Summary, eStyle.Title, True)
                        moPDF.MoveDown()
                        moPDF.AddTable(moTable.GridEx)

                        'Clear grid
                        moTable.GridEx.DataSource = Nothing
                    End Using
                End If

                If aoReportSettings.ImportedFilesDetails.GetValue Then
                    ' Details give each imported file's name and, when the file has header text,
                    ' that text under an original-file-information subtitle.
                    For Each loImportedFile In aoMachineProject.ImportedFiles
                        moPDF.MoveDown()
                        moPDF.AddParagraph(loImportedFile.Name.GetValue, eStyle.Title, True)

                        ' A file whose Headers value is empty gets only its name.
                        If loImportedFile.Headers.Length > 0 Then
                            moPDF.MoveDown()
                            moPDF.AddParagraph(Strings.OriginalFileInformation, eStyle.SubTitle, True)
                            moPDF.MoveDown()
                            moPDF.AddParagraph(loImportedFile.Headers.GetValue, eStyle.Normal)
                        End If
                    Next
                End If
            End If

            ' Kept for the page header that is added after all content pages.
            lsProjectName = aoProject.ProjectName.GetValue
            ' AddAnalysisSettings checks this same condition again itself. The settings page
            ' therefore appears only when at least one of overall results, sublot summary or
            ' sublot details is included.
            If aoReportSettings.IncludeOverall.GetValue OrElse aoReportSettings.IncludeSublotSummary.GetValue OrElse aoReportSettings.IncludeSublotDetails.GetValue Then AddAnalysisSettings()

            'ADD SECTIONS FOR EACH ANALYSIS
            For Each loAnalysis In aoMachineProject.Analyses.Values
                'Get filter group name
                Dim lsFilterGroupName As String = aoProject.FilterLibrary.GetFilterGroup(loAnalysis.SourceFilterGroupKey).Name

                'ADD DIVIDER PAGE
                moPDF.AddPage()
                ' Each analysis begins on its own divider page, titled with the name of its source
                ' filter group from the project's filter library.
                moPDF.AddParagraph(lsFilterGroupName, eStyle.Heading, True)

                'add coverage
                Dim loOverall As AnalysisResults
                ' Only the first overall result that has coverage entries produces the coverage
                ' section. Exit For stops after it, so each analysis gets at most one coverage
                ' section, on its own page.
                For Each loOverall In loAnalysis.OverallResults
                    If loOverall.Coverage.Count <> 0 Then
                        moPDF.AddPage()
                        AddCoverage(loOverall, aoProject.FilterLibrary.OperationFilters, lsFilterGroupName)
                        Exit For
                    End If
                Next

                'add thermal profile
                For Each loOverall In loAnalysis.OverallResults
                    ' Thermal profiles follow the same first-match rule. Paver stops and the
                    ' thermal profile image each get a page, and CreateThermalProfileImage later
                    ' finds this same first result by scanning OverallResults again.
                    If Not loOverall.ThermalProfile Is Nothing Then
                        moPDF.AddPage()
                        AddPaverStops(loOverall.ThermalProfile)

                        moPDF.AddPage()
                        AddThermalProfile(loAnalysis)
                        Exit For
                    End If
                Next

                'ADD OVERALL RESULTS
                If aoReportSettings.IncludeOverall.GetValue Then
                    Dim liDataTypesImported As Integer
                    ' The Overall Results heading page is added only when final coverage or
                    ' all-passes results exist. Setting liDataTypesImported to 1 lets the first
                    ' measurement share that page instead of starting a new one.
                    If loAnalysis.OverallResults.ContainsCoverageType(eCoverageType.FinalCoverage) OrElse loAnalysis.OverallResults.ContainsCoverageType(eCoverageType.AllPasses) Then
                        'ADD OVERALL HEADER
                        moPDF.AddPage()
                        moPDF.AddParagraph(Strings.OverallResults, eStyle.Title, True)
                        moPDF.Move(0, 12) 'extra move down
                        liDataTypesImported = 1
                    End If

                    'Check for data types
                    For Each liType As eDataSource In aoReportSettings.Measurements.Where(Function(aiType) loAnalysis.OverallResults.ContainsDataType(aiType))
                        ' Measurements come in the order of aoReportSettings.Measurements, limited
                        ' to those the analysis's overall results actually contain.
                        Dim loSpec As DataSpec = Nothing

                        'Add page for each data type
                        If liDataTypesImported = 0 Then
                            ' Worked example with a heading page and two measurements: the first
                            ' sees 1, moves down on the heading page and resets the flag to 0; the
                            ' second sees 0 and starts a new page. Without the heading, each
                            ' measurement starts its own page.
                            moPDF.AddPage()
                        Else
                            liDataTypesImported = 0
                            moPDF.MoveDown()
                        End If

                        moPDF.AddParagraph(MachineProject.MeasurementToString(liType), eStyle.SubTitle, True)

                        'Check for final specification
                        If aoMachineProject.AnalysisSettings.Specification.TryGetValue(liType, loSpec) Then
                            If loSpec.Overall.IsActive Then
                                moPDF.MoveDown()
                                moPDF.AddParagraph(loSpec.Overall.CreateSummary, eStyle.Normal, True)
                            End If
                        End If

                        'Loop through overall results
                        For Each loResults In loAnalysis.OverallResults.Where(Function(item) aoReportSettings.Coverages.Contains(item.CoverageType))
                            'Check if data type is present
                            If loResults.Measurement = liType Then
                                ' Results are limited to the coverage types chosen in the report
                                ' settings and to the current measurement. Each measurement
                                ' section therefore lists its all-passes, final coverage and
                                ' per-pass results under their own bullets.
                                moPDF.MoveDown()

                                'Add sub-heading
                                If loResults.CoverageType = eCoverageType.AllPasses Then
                                    moPDF.AddParagraph(Strings.AllPasses, eStyle.Bullet, False)
                                ElseIf loResults.CoverageType = eCoverageType.FinalCoverage Then
                                    moPDF.AddParagraph(Strings.FinalCoverage, eStyle.Bullet, False)
                                ElseIf loResults.CoverageType = eCoverageType.Pass Then
                                    ' A pass result is labelled with the pass text, a space and
                                    ' the result's Tag. Coverage types other than these three get
                                    ' no bullet but still get their distribution and correlations.
                                    moPDF.AddParagraph(Strings.Pass & " " & loResults.Tag, eStyle.Bullet, False)
                                End If

                                'add distribution
                                AddDistribution(loResults, MachineProject.MeasurementToString(liType))

                                'Add TSI Chart Results
                                For Each lsCorrelationTypeKey In loResults.Correlations.Keys
                                    ' A correlation chart is drawn only when the correlation key
                                    ' matches a spot test type in the current project; other keys
                                    ' are skipped without output.
                                    Dim loSpotTestType As SpotTestType = Nothing
                                    If CurrentProject.SpotTestTypes.Items.TryGetValue(lsCorrelationTypeKey, loSpotTestType) Then
                                        AddCorrelation(loResults, loSpotTestType, MachineProject.MeasurementToString(liType), aoProject.SpotTests)
                                    End If
                                Next
                            End If
                        Next
                    Next
                End If

                'Include sublot results
                AddSublotResults(loAnalysis)
            Next

            'Add signature
            If aoReportSettings.IncludeSignature.GetValue Then AddSignature(moPDF)

            'Add company logo
            If aoReportSettings.IncludeLogo.GetValue AndAlso File.Exists(aoReportSettings.LogoPath.GetValue) Then
                ' The logo is added only when it is requested and the file exists. The bitmap is
                ' disposed in Finally, which runs after Save.
                loHeaderImage = New Bitmap(aoReportSettings.LogoPath.GetValue)
                moPDF.AddHeaderImage(loHeaderImage, StringAlignment.Near, 0.4F, True)
            End If

            'Add headers and footers
            moPDF.AddHeader(lsProjectName, StringAlignment.Far)
            ' Footers show the application name and version on the near side. The far side shows
            ' the current date (abbreviated month name, day, year) followed by the culture's long
            ' time pattern ("T").
            moPDF.AddFooter(Strings.AppName & " " & Utils.ProductVersion, StringAlignment.Near)
            moPDF.AddFooter(Date.Now.ToString("MMM dd, yyyy ", CultureInfo.CurrentCulture) & Date.Now.ToString("T", CultureInfo.CurrentCulture), StringAlignment.Far)
            moPDF.AddFooters()

            'Save to file
            lsFilename = $"{Path.GetFileNameWithoutExtension(aoProject.Filename)} - {MachineCategory.ToString(aoMachineProject.Category)} - {Date.Now.ToString("yyyyMMdd - HHmmss", CultureInfo.InvariantCulture)}.pdf"
            ' The name joins the project file's base name, the machine category text and an
            ' invariant yyyyMMdd - HHmmss timestamp. A project file named Site.prj gives "Site -
            ' <category> - <eight-digit date> - <six-digit time>.pdf", so two reports made within
            ' the same second get the same name.
            lsFilename = Path.Combine(asTargetFolder, lsFilename)
            moPDF.Save(lsFilename)
            ' Set only after Save returns, so a failure at any earlier step leaves it False.
            lbSuccess = True
        Catch ex As Exception
            ' The exception is not rethrown; the caller learns of the failure only through the
            ' False return value.
            ReportHelpers.HandleException(ex, GetType(PDFGenerator))
            lbSuccess = False
        Finally
            ' The logo and the document are disposed on every path. The images kept in
            ' DisposableObjects are not, and wait for Dispose.
            loHeaderImage?.Dispose()
            moPDF?.Dispose()
        End Try

        'Open report for viewing
        If lbSuccess Then
            Try
                ' Any error while opening the saved report is ignored and does not change the
                ' result, because the file has already been written by then.
                Process.Start(lsFilename)
            Catch ex As Exception
                'An error was encountered opening the PDF.
            End Try
        End If

        Return lbSuccess
    End Function

#Region "Add Analysis Settings"

    ''' <summary>
    ''' Adds the Analysis Setup page: first the inputs (the radius and, for pavers, the stop
    ''' settings), then one subsection for each measurement specification that has active targets.
    ''' </summary>
    Private Sub AddAnalysisSettings()
        Dim loSpecIcmv As DataSpecIcmv

        If CurrentReportSettings.IncludeOverall.GetValue OrElse CurrentReportSettings.IncludeSublotSummary.GetValue OrElse CurrentReportSettings.IncludeSublotDetails.GetValue Then
            'add a new page
            moPDF.AddPage()
            moPDF.AddParagraph(Strings.AnalysisSetup, eStyle.Heading, True)
            moPDF.MoveDown()
            moPDF.AddParagraph(Strings.Inputs, eStyle.Title, True)
            moPDF.MoveDown()
            ' The radius line puts the radius's short unit text between the label and the colon,
            ' followed by the radius value's ToString.
            moPDF.AddParagraph(Strings.Radius & CurrentMachineProject.AnalysisSettings.Radius.NumericInfo.Unit.ToString(UnitFormat.Short) & ": " & CurrentMachineProject.AnalysisSettings.Radius.ToString, eStyle.Normal)

            ' Paver stop settings are listed only for paver machine projects.
            If CurrentMachineProject.Category = eMachineCategory.Paver Then
                moPDF.MoveDown()
                moPDF.AddParagraph(Strings.MinimumStopDuration & ": " & CurrentMachineProject.AnalysisSettings.MinPaverStop.ToString, eStyle.Normal)

                moPDF.MoveDown()
                moPDF.AddParagraph(Strings.RemovePaverStops & ": " & CurrentMachineProject.AnalysisSettings.RemovePaverStops.ToString, eStyle.Normal)
            End If

            ' The Specification title appears only when at least one data specification has active
            ' targets, and the loop below visits exactly those specifications.
            If CurrentMachineProject.AnalysisSettings.Specification.DataSpecifications.Any(Function(item) item.HasActiveTargets) Then
                moPDF.MoveDown()
                moPDF.AddParagraph(Strings.Specification, eStyle.Title, True)

                For Each loSpec In CurrentMachineProject.AnalysisSettings.Specification.DataSpecifications.Where(Function(item) item.HasActiveTargets)
                    Dim loTempSpec As DataSpecTemperature

                    moPDF.MoveDown()
                    moPDF.AddParagraph(MachineProject.MeasurementToString(loSpec.Key), eStyle.SubTitle, True)

                    'add cumulative
                    If loSpec.Overall.IsActive Then
                        moPDF.Move(0, 12) 'extra move down
                        moPDF.MoveDown()
                        moPDF.AddParagraph(Strings.Cumulative, eStyle.Normal)

                        moPDF.MoveDown()
                        moPDF.AddParagraph(loSpec.Overall.CreateSummary, eStyle.Normal)
                    End If

                    'add differential
                    loTempSpec = TryCast(loSpec, DataSpecTemperature)
                    ' TryCast gives Nothing for a specification that is not a temperature one. The
                    ' null-conditional then yields Nothing, which If treats as False, so only
                    ' temperature specs with enabled differential thresholds print the
                    ' Differential label. No threshold summary follows that label.
                    If loTempSpec?.DifferentialThresholds.IsEnabled.GetValue Then
                        moPDF.Move(0, 12) 'extra move down
                        moPDF.MoveDown()
                        moPDF.AddParagraph(Strings.Differential, eStyle.Normal)
                        moPDF.MoveDown()
                    End If

                    'Add temperature categories
                    If loTempSpec?.QualityControl?.IsActive Then
                        ' The same nullable pattern applies here: only temperature specs whose
                        ' QualityControl is set and active print the thresholds label and its
                        ' summary.
                        moPDF.Move(0, 12) 'extra move down
                        moPDF.MoveDown()
                        moPDF.AddParagraph(Strings.QualityControlThresholds, eStyle.Normal)
                        moPDF.MoveDown()
                        moPDF.AddParagraph(loTempSpec.QualityControl.CreateSummary, eStyle.Normal)
                    End If

                    ' Specifications of type DataSpecIcmv also get a table of their compactor pass
                    ' targets.
                    loSpecIcmv = TryCast(loSpec, DataSpecIcmv)
                    If loSpecIcmv IsNot Nothing Then
                        AddCompactorPassTargets(loSpecIcmv.PassTargets)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a two-column Pass/Summary table from the active pass targets and appends it through
    ''' the shared grid. With no active targets the table keeps its columns but has no rows.
    ''' </summary>
    Private Sub AddCompactorPassTargets(aoTargets As ObservableItemCollection(Of SpecTargetCompactor))
        Using loTempData As New DataTable()
            ' Uses the current culture, and the capacity hint counts all targets even though
            ' inactive ones are skipped.
            loTempData.Locale = CultureInfo.CurrentCulture
            loTempData.MinimumCapacity = aoTargets.Count
            ' The column names "Pass" and "Summary" are used to fill the rows below; the captions
            ' are set from the localized strings.
            loTempData.Columns.Add("Pass", GetType(String)).Caption = Strings.Pass
            loTempData.Columns.Add("Summary", GetType(String)).Caption = Strings.Summary

            For Each loTarget In aoTargets
                If loTarget.IsActive Then
                    Dim loRow As DataRow

                    loRow = loTempData.Rows.Add()
                    ' Format "f0" prints the pass count with no decimal places.
                    loRow("Pass") = loTarget.PassCount.ToString("f0", CultureInfo.CurrentCulture)
                    loRow("Summary") = loTarget.CreateSummary
                End If
            Next

            'Clear table
            moTable.Reset()

            moTable.GridEx.SuspendRedraw()

            'Export data set to grid
            moTable.GridEx.AutoGenerateColumns = True
            moTable.GridEx.SetWidth(7.0#)

            moTable.GridEx.AutoResize = False
            moTable.GridEx.Rows.Fixed = 1
            moTable.GridEx.Cols.Fixed = 0

            moTable.GridEx.DataSource = loTempData

            'Format labels
            moTable.GridEx.Cols(0).TextAlign = TextAlignEnum.RightTop
            moTable.GridEx.AutoSizeCols()
            moTable.GridEx.AutoSizeHeight()

            moTable.GridEx.ResumeRedraw()

            'Add to page
            moPDF.MoveDown()
            moPDF.AddTable(moTable.GridEx)

            'Clear grid
            moTable.GridEx.DataSource = Nothing
        End Using
    End Sub

    ''' <summary>
    ''' Adds the summary statistics table for one sublot group. DetailsToTable fills the table
    ''' passed in, and the SublotKey column it provides is hidden. Unlike most table helpers, this
    ''' one does not call moTable.Reset, so any grid settings not made here carry over from the
    ''' previously drawn table.
    ''' </summary>
    Private Sub AddSublotSummaryStats(aSublots As Sublots)
        Using loData As New DataTable
            SublotReports.DetailsToTable(CurrentMachineProject, aSublots, loData, True)

            moTable.GridEx.SuspendRedraw()

            'Export data set to grid
            moTable.GridEx.AutoGenerateColumns = True
            moTable.GridEx.SetWidth(7.0#)

            moTable.GridEx.AutoResize = False
            moTable.GridEx.Rows.Fixed = 1
            moTable.GridEx.Cols.Fixed = 0

            moTable.GridEx.DataSource = loData

            moTable.GridEx.Cols("SublotKey").Visible = False

            moTable.GridEx.UpdateColumnFormats()

            ' The header row (row 0) is fitted to its captions before the columns and the overall
            ' height are sized.
            moTable.GridEx.AutoSizeRow(0)
            moTable.GridEx.AutoSizeCols()
            moTable.GridEx.AutoSizeHeight()

            moTable.GridEx.ResumeRedraw()

            'Add to page
            moPDF.MoveDown()
            moPDF.Move(0, 12) 'extra move down
            moPDF.AddTable(moTable.GridEx)

            'Clear grid
            moTable.GridEx.DataSource = Nothing
        End Using
    End Sub

    ''' <summary>
    ''' Draws one coverage table for the sublot group, but only when at least one of its analyses
    ''' has a result with coverage. Exit For keeps it to a single table even when several analyses
    ''' match. The table is built from the whole Sublots object, not from the analysis that matched.
    ''' </summary>
    Private Sub AddSublotsCoverage(aSublots As Sublots)
        Dim loResults As AnalysisResultsCollection
        For Each loResults In aSublots.Analyses.Values
            If loResults.FirstOrDefault(Function(item) item.Coverage.Count > 0) IsNot Nothing Then
                Using loData As New DataTable
                    SublotReports.CoverageToTable(CurrentMachineProject.AnalysisSettings, aSublots, loData, True)

                    moTable.GridEx.SuspendRedraw()

                    'Export data set to grid
                    moTable.GridEx.AutoGenerateColumns = True
                    moTable.GridEx.SetWidth(7.0#)

                    moTable.GridEx.AutoResize = False
                    moTable.GridEx.Rows.Fixed = 1
                    moTable.GridEx.Cols.Fixed = 0

                    moTable.GridEx.DataSource = loData

                    ' SublotKey and SublotMidpoint come from CoverageToTable but are kept out of
                    ' the printed table.
                    moTable.GridEx.Cols("SublotKey").Visible = False
                    moTable.GridEx.Cols("SublotMidpoint").Visible = False

                    moTable.GridEx.UpdateColumnFormats()

                    moTable.GridEx.AutoSizeRow(0)
                    moTable.GridEx.AutoSizeCols()
                    moTable.GridEx.AutoSizeHeight()

                    moTable.GridEx.ResumeRedraw()

                    'Add to page
                    moPDF.MoveDown()
                    moPDF.AddParagraph(Strings.Coverage, eStyle.Bullet, False)
                    moPDF.MoveDown()
                    moPDF.Move(0, 12) 'extra move down
                    moPDF.AddTable(moTable.GridEx)

                    'Clear grid
                    moTable.GridEx.DataSource = Nothing
                End Using

                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds a Quality Control page for a sublot group, once, when any of its analyses holds surface
    ''' or IR temperature results. The charts themselves are drawn on an STA worker thread.
    ''' </summary>
    Private Sub AddSublotsQualityControl(aSublots As Sublots)
        Dim loResults As AnalysisResultsCollection
        For Each loResults In aSublots.Analyses.Values
            If loResults.FirstOrDefault(Function(item) item.Measurement = eDataSource.SurfaceTemperature OrElse item.Measurement = eDataSource.TemperatureIR) IsNot Nothing Then
                moPDF.AddPage()
                moPDF.AddParagraph(Strings.QualityControl, eStyle.Bullet, False)

                ' The charts are WPF controls, which need an STA thread. Join blocks until the
                ' worker has added its images, so moPDF is never written from two threads at once
                ' and the content stays in order.
                Dim loThread As New Thread(AddressOf AddQCCharts)
                loThread.SetApartmentState(ApartmentState.STA)
                loThread.Start(aSublots)
                loThread.Join()

                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds the TSI tables for one measurement's sublot results. The two category summaries appear
    ''' only when the TSI specification is enabled; the transverse table that follows appears
    ''' whenever it produces columns. These grids are not Reset, so settings such as Rows.Fixed and
    ''' AutoGenerateColumns come from earlier tables.
    ''' </summary>
    Private Sub AddSublotsTsiSummary(aSemivariogramSpec As SpecTargetSemivariogram, aResults As AnalysisResultsCollection)
        If aSemivariogramSpec.TsiSpecification.IsEnabled.GetValue Then
            Using loData As DataTable = Semivariogram.CategorySummaryToTable(aResults, aSemivariogramSpec)
                moTable.GridEx.SuspendRedraw()

                moTable.GridEx.SetWidth(7.0#)
                moTable.GridEx.DataSource = loData

                ' All header cells, from index 0 through LastCol, are aligned left and top.
                For liForIndex As Integer = 0 To moTable.GridEx.LastCol
                    moTable.GridEx.Cols(liForIndex).TextAlignFixed = TextAlignEnum.LeftTop
                Next

                moTable.GridEx.UpdateColumnFormats()
                moTable.GridEx.AutoSizeRow(0)
                moTable.GridEx.AutoSizeCols()
                moTable.GridEx.ResumeRedraw()

                'Add to page
                moPDF.MoveDown()
                moPDF.Move(0, 12) 'extra move down
                moPDF.AddTable(moTable.GridEx)

                'Clear grid
                moTable.GridEx.DataSource = Nothing
            End Using

            Using loData As DataTable = Semivariogram.TsiCategorySummaryToTable(aResults, aSemivariogramSpec)
                moTable.GridEx.SuspendRedraw()

                moTable.GridEx.SetWidth(7.0#)
                moTable.GridEx.DataSource = loData


                For liForIndex As Integer = 0 To moTable.GridEx.LastCol
                    moTable.GridEx.Cols(liForIndex).TextAlignFixed = TextAlignEnum.LeftTop
                Next

                moTable.GridEx.UpdateColumnFormats()
                moTable.GridEx.AutoSizeRow(0)
                moTable.GridEx.AutoSizeCols()
                moTable.GridEx.ResumeRedraw()

                'Add to page
                moPDF.MoveDown()
                moPDF.Move(0, 12) 'extra move down
                moPDF.AddTable(moTable.GridEx)

                'Clear grid
                moTable.GridEx.DataSource = Nothing
            End Using
        End If


        Using loData As New DataTable
            'Add transverse TSI data
            Semivariogram.AllSublotsToTableTransverse(aResults, aSemivariogramSpec, loData, False)

            ' AllSublotsToTableTransverse can leave the table with no columns, and in that case
            ' nothing is added to the report.
            If loData.Columns.Count > 0 Then
                moTable.GridEx.Redraw = False

                moTable.GridEx.DataSource = loData

                moTable.GridEx.Cols("SublotKey").Visible = False

                For liForIndex As Integer = 0 To moTable.GridEx.LastCol
                    moTable.GridEx.Cols(liForIndex).TextAlignFixed = TextAlignEnum.LeftTop
                Next

                moTable.GridEx.AutoSizeRow(0)
                moTable.GridEx.UpdateColumnFormats()
                moTable.GridEx.AutoSizeCols(10)
                moTable.GridEx.Redraw = True

                'Add to page
                moPDF.MoveDown()
                moPDF.Move(0, 12) 'extra move down
                moPDF.AddTable(moTable.GridEx)

                'Clear grid
                moTable.GridEx.DataSource = Nothing
            End If
        End Using

    End Sub

#End Region

#Region "Sublot Results"

    ''' <summary>
    ''' Adds the Sublot Results section for one analysis when it has sublots and sublot summary or
    ''' details are requested. Sublot groups are keyed by operation filter key, and a group whose
    ''' key is not in the project's filter library is skipped entirely, details included.
    ''' </summary>
    Private Sub AddSublotResults(aoAnalysis As MachineAnalysis)
        ' Declared once for the whole method and reused across all sublot groups and measurements.
        Dim loSpec As DataSpec = Nothing
        Dim loOverall As AnalysisResultsCollection = Nothing

        If aoAnalysis.Sublots.Count > 0 Then
            If CurrentReportSettings.IncludeSublotSummary.GetValue OrElse CurrentReportSettings.IncludeSublotDetails.GetValue Then
                moPDF.AddPage()
                moPDF.AddParagraph("Sublot Results", eStyle.Title, True)

                For Each loSublots As KeyValuePair(Of String, Sublots) In aoAnalysis.Sublots
                    Dim loTestFilter As OperationFilter = Nothing

                    If CurrentProject.FilterLibrary.OperationFilters.TryGetValue(loSublots.Key, loTestFilter) Then
                        moPDF.MoveDown()
                        moPDF.AddParagraph(loTestFilter.Name.GetValue, eStyle.SubTitle, True)
                        ' Order of the summary for each group: statistics table, coverage table,
                        ' optional quality control charts, then one block for each measurement in
                        ' the analysis settings.
                        If CurrentReportSettings.IncludeSublotSummary.GetValue Then
                            moPDF.MoveDown()
                            moPDF.AddParagraph(Strings.Summary, eStyle.Bullet, True)
                            AddSublotSummaryStats(loSublots.Value)

                            'Add coverage type
                            AddSublotsCoverage(loSublots.Value)

                            'Add quality control summary table
                            If CurrentReportSettings.QualityControlCharts.GetValue Then AddSublotsQualityControl(loSublots.Value)

                            ' The loop runs over AnalysisSettings.Measurements, whereas
                            ' AddSublotDetails runs over the report settings' Measurements.
                            For Each liTempType As eDataSource In CurrentMachineProject.AnalysisSettings.Measurements
                                ' Final coverage is preferred; AllCompaction, then a paver's raw data, are the fallbacks.
                                If Not loSublots.Value.TryGetAnalysis(eCoverageType.FinalCoverage, liTempType, loOverall) Then
                                    If Not loSublots.Value.TryGetAnalysis(eCoverageType.AllPasses, liTempType, loOverall) Then loSublots.Value.TryGetAnalysis(eCoverageType.RawData, liTempType, loOverall)
                                End If

                                'Add data summary table
                                If loOverall IsNot Nothing Then
                                    moPDF.MoveDown()
                                    moPDF.AddParagraph(MachineProject.MeasurementToString(liTempType), eStyle.Bullet, False)

                                    ' The distribution chart is always drawn. The summary table
                                    ' includes acceptance only when a specification exists and its
                                    ' Overall part is active. The acceptance chart is attempted
                                    ' only for measurements that have a specification, and it
                                    ' checks IsActive itself.
                                    AddSublotDistributionChart(loSublots.Value.Definitions, loOverall)

                                    If CurrentMachineProject.AnalysisSettings.Specification.TryGetValue(liTempType, loSpec) Then
                                        AddSublotSummaryTable(loSublots.Value.Definitions, loSpec.Overall.IsActive, loOverall)
                                        AddSublotSummaryAcceptanceChart(loSublots.Value.Definitions, loSpec, loOverall)
                                    Else
                                        AddSublotSummaryTable(loSublots.Value.Definitions, False, loOverall)
                                    End If

                                    Dim loSpecTemp As DataSpecTemperature

                                    loSpecTemp = TryCast(loSpec, DataSpecTemperature)
                                    ' Temperature specifications add the differential section and,
                                    ' when the analysis settings enable IncludeSVG, the TSI
                                    ' tables.
                                    If loSpecTemp IsNot Nothing Then
                                        Me.AddDifferential(loOverall, loSpecTemp.DifferentialThresholds, loSpecTemp.DifferentialPricing.IsEnabled.GetValue)

                                        If CurrentMachineProject.AnalysisSettings.IncludeSVG.GetValue Then
                                            AddSublotsTsiSummary(loSpecTemp.Semivariogram, loOverall)
                                        End If
                                    End If
                                End If
                            Next
                        End If

                        ' Details come right after the same group's summary, so each group's
                        ' details follow its own summary rather than being collected at the end.
                        If CurrentReportSettings.IncludeSublotDetails.GetValue Then AddSublotDetails(loSublots.Value)
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Gives each sublot definition its own page, headed by its start distance: the index times the
    ''' configured sublot length, formatted with no decimals, then the unit. With a length of 12.5,
    ''' sublot 3 gives 37.5, printed as "38" followed by the unit text.
    ''' </summary>
    Private Sub AddSublotDetails(aSublots As Sublots)
        Dim loResults As AnalysisResultsCollection = Nothing
        Dim loSpec As DataSpec = Nothing
        Dim lsLength As String
        Dim lfLength As Single

        moPDF.MoveDown()
        moPDF.AddParagraph(Strings.SublotDetailedResults, eStyle.Bullet, True)

        lfLength = CurrentMachineProject.AnalysisSettings.SublotLength.GetValue
        lsLength = CurrentMachineProject.AnalysisSettings.SublotLength.NumericInfo.Unit.ToString

        For liSublotIndex As Integer = 0 To aSublots.Definitions.Count - 1
            'Add page
            moPDF.AddPage()
            moPDF.AddParagraph(String.Format("{0:0} {1}", (liSublotIndex * lfLength), lsLength), eStyle.Bullet, False)

            'Add compaction curves
            If aSublots.Analyses.Values.Any(Function(item) item.Any(Function(item2) item2.Coverage IsNot Nothing)) Then AddSublotCompactionCurves(aSublots, liSublotIndex)

            ' Compaction curves are drawn when any result has a Coverage object. After that, every
            ' measurement in the report settings gets a bullet, even when no results exist for it.
            For Each liTempType As eDataSource In CurrentReportSettings.Measurements
                moPDF.MoveDown()
                moPDF.AddParagraph(MachineProject.MeasurementToString(liTempType), eStyle.Bullet, False)

                ' Final coverage is tried first; the all-passes and raw-data lookups run only
                ' while loResults is still Nothing.
                aSublots.TryGetAnalysis(eCoverageType.FinalCoverage, liTempType, loResults)

                If loResults Is Nothing Then aSublots.TryGetAnalysis(eCoverageType.AllPasses, liTempType, loResults)
                If loResults Is Nothing Then aSublots.TryGetAnalysis(eCoverageType.RawData, liTempType, loResults)

                If loResults IsNot Nothing Then
                    Dim loResults2 As AnalysisResults

                    ' Picks this sublot's result out of the collection by the definition's key. A
                    ' sublot with no result shows only the measurement bullet and any
                    ' specification summary.
                    loResults2 = loResults.GetItem(aSublots.Definitions(liSublotIndex).Key.GetValue)
                    If CurrentMachineProject.AnalysisSettings.Specification.TryGetValue(liTempType, loSpec) AndAlso loSpec.Overall.IsActive Then
                        moPDF.MoveDown()
                        moPDF.AddParagraph(loSpec.Overall.CreateSummary, eStyle.Normal, True)
                    End If

                    If loResults2 IsNot Nothing Then
                        AddDistribution(loResults2, MachineProject.MeasurementToString(liTempType))

                        If loResults2.Semivariogram IsNot Nothing Then
                            moPDF.MoveDown()
                            moPDF.AddParagraph(Strings.Semivariogram, eStyle.Bullet)
                            AddSemivariogram(loResults2.Semivariogram)
                        End If

                        ' The transverse semivariogram is drawn only when this measurement's
                        ' specification is a temperature specification, because its table also
                        ' needs the spec's semivariogram settings.
                        If loResults2.TransverseSemivariogram IsNot Nothing AndAlso TypeOf loSpec Is DataSpecTemperature Then
                            moPDF.MoveDown()
                            moPDF.AddParagraph(Strings.ThermalSegregationIndex, eStyle.Bullet)
                            Dim spec As DataSpecTemperature = CType(loSpec, DataSpecTemperature)
                            AddSemivariogram(loResults2.TransverseSemivariogram, spec.Semivariogram)
                        End If
                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Draws the acceptance chart only when the specification's Overall part is active, and passes
    ''' its target percentage to the drawing routine.
    ''' </summary>
    Private Sub AddSublotSummaryAcceptanceChart(aSublotDefinitions As IReadOnlyCollection(Of Sublot), aDataSpec As DataSpec, aResults As AnalysisResultsCollection)
        'Draw acceptance chart
        If aDataSpec.Overall.IsActive Then
            ' Every sublot chart calls Initialize on the shared chart and sets its size to 7.25 by
            ' 5.0 before drawing.
            moChartC1.Initialize(True, Nothing)
            moChartC1.SetSize(7.25, 5.0)

            SublotReports.DrawAcceptance(CurrentMachineProject.AnalysisSettings, aSublotDefinitions, aResults, aDataSpec.Overall.TargetPercentage.GetValue, moChartC1)
            ' The chart is captured as a PNG image and tracked, so it is released only when the
            ' generator is disposed, after the document has been saved.
            Dim loImg As Image = moChartC1.GetImage(Imaging.ImageFormat.Png)
            DisposableObjects.Add(loImg)
            moPDF.MoveDown()
            moPDF.Move(0, 12) 'extra move down
            moPDF.AddImage(loImg, False)
        End If
    End Sub

    ''' <summary>
    ''' Adds the sublot summary table only when SummaryToTable reports that it produced data.
    ''' aIncludeAcceptance controls whether acceptance columns are requested.
    ''' </summary>
    Private Sub AddSublotSummaryTable(aSublotDefinitions As IReadOnlyCollection(Of Sublot), aIncludeAcceptance As Boolean, aResults As AnalysisResultsCollection)
        Using loData As New DataTable
            'Draw summary table
            If SublotReports.SummaryToTable(CurrentMachineProject.AnalysisSettings, aIncludeAcceptance, aSublotDefinitions, aResults, loData, True) Then
                moTable.GridEx.SuspendRedraw()

                'Export data set to grid
                moTable.GridEx.AutoGenerateColumns = True
                moTable.GridEx.SetWidth(7.0#)

                moTable.GridEx.AutoResize = False
                moTable.GridEx.Rows.Fixed = 1
                moTable.GridEx.Cols.Fixed = 0

                moTable.GridEx.DataSource = loData
                moTable.GridEx.Cols("SublotKey").Visible = False

                For liForIndex As Integer = 0 To moTable.GridEx.LastCol
                    moTable.GridEx.Cols(liForIndex).TextAlignFixed = TextAlignEnum.RightTop
                Next

                moTable.GridEx.UpdateColumnFormats()

                moTable.GridEx.AutoSizeRow(0)

                moTable.GridEx.AutoSizeCols()
                moTable.GridEx.AutoSizeHeight()

                moTable.GridEx.ResumeRedraw()

                'Add to page
                moPDF.MoveDown()
                moPDF.Move(0, 12) 'extra move down
                moPDF.AddTable(moTable.GridEx)

                'Clear grid
                moTable.GridEx.DataSource = Nothing
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Draws the summary chart of all sublots for one measurement; DrawSummary4 is given
    ''' MeasurementToString so it can label measurements.
    ''' </summary>
    Private Sub AddSublotDistributionChart(aSublotDefinitions As IReadOnlyCollection(Of Sublot), aSublotResults As AnalysisResultsCollection)
        'Draw summary chart
        moChartC1.Initialize(True, Nothing)
        moChartC1.SetSize(7.25, 5.0)

        SublotReports.DrawSummary4(CurrentMachineProject.AnalysisSettings, aSublotDefinitions, aSublotResults, moChartC1, AddressOf MachineProject.MeasurementToString)

        Dim loImg As Image = moChartC1.GetImage(Imaging.ImageFormat.Png)
        DisposableObjects.Add(loImg)
        moPDF.MoveDown()
        moPDF.Move(0, 12) 'extra move down
        moPDF.AddImage(loImg, False)
    End Sub

    ''' <summary>
    ''' For one sublot index, draws a compaction curve from every analysis that has a result at that
    ''' index. IcmvSources measurements go through AddCompactionCurveIcmv, surface temperature goes
    ''' through AddCompactionCurveTemperature, and other measurements draw nothing.
    ''' </summary>
    Private Sub AddSublotCompactionCurves(aSublots As Sublots, aSublotIndex As Integer)
        Dim loResults As AnalysisResults

        moPDF.MoveDown()
        moPDF.AddParagraph(Strings.CompactionCurves, eStyle.Bullet, False)
        For Each loSublots As AnalysisResultsCollection In aSublots.Analyses.Values
            ' Collections shorter than the index are skipped, because not every analysis has a
            ' result for every sublot.
            If aSublotIndex < loSublots.Count Then
                loResults = loSublots(aSublotIndex)
                If loResults.CoverageType <> eCoverageType.AllPasses Then
                    ' When HistoricalCurve is Nothing, the nullable comparison gives Nothing,
                    ' Not(...) is also Nothing, and Continue For is not taken. The render routines
                    ' then draw nothing anyway, because their own NumPasses check fails in the
                    ' same way.
                    If Not (loResults.HistoricalCurve?.NumPasses > 0) Then Continue For
                End If

                If DataSourceType.IcmvSources.Contains(loResults.Measurement) Then
                    'Render compaction curve
                    Dim loThread As New Thread(AddressOf AddCompactionCurveIcmv)
                    loThread.SetApartmentState(ApartmentState.STA)
                    loThread.Start(loResults.HistoricalCurve)
                    loThread.Join()
                ElseIf loResults.Measurement = eDataSource.SurfaceTemperature Then
                    Dim loThread As New Thread(AddressOf AddCompactionCurveTemperature)
                    loThread.SetApartmentState(ApartmentState.STA)
                    loThread.Start(loResults.HistoricalCurve)
                    loThread.Join()
                End If
            End If
        Next
    End Sub

#End Region

#Region "Add Coverage"

    ''' <summary>
    ''' Adds the coverage section for one overall result: the summary table or tables, then a pie
    ''' chart for each coverage entry that has binned compaction area.
    ''' </summary>
    Private Sub AddCoverage(aoResults As AnalysisResults, aoOperationFilters As OperationFilterCollection, asFilterGroupName As String)
        Dim lsFilterName As String
        If aoResults.Coverage IsNot Nothing Then
            moPDF.AddParagraph(Strings.Coverage, eStyle.Title, True)

            ' When any entry has area bins, percentages and areas go into two separate tables with
            ' 12 units of space between them; otherwise a single table holds both.
            If aoResults.Coverage.Any(Function(item) item.Value.BinCompactionArea.Length > 0) Then
                'CHECK WHETHER TO DRAW A SEPERATE TABLE
                AddCoverageTable(aoResults.Coverage, aoOperationFilters, True, False)
                moPDF.Move(0, 12) 'extra move down
                AddCoverageTable(aoResults.Coverage, aoOperationFilters, False, True)
            Else
                AddCoverageTable(aoResults.Coverage, aoOperationFilters, True, True)
            End If

            For Each lsKey In aoResults.Coverage.Keys
                Dim loCoverageResults As CoverageResults = aoResults.Coverage.Item(lsKey)
                If loCoverageResults.BinCompactionArea.Length <> 0 Then
                    ' An empty key stands for overall coverage. Any other key is an operation
                    ' filter key whose name is looked up in the filter library.
                    If lsKey.IsNotEmpty Then
                        ' For group "G1" and an operation filter named "F1", the title is the
                        ' filter-combination text followed by ": G1", then a new line, then the
                        ' operation-filter text followed by ":F1".
                        lsFilterName = String.Format(CultureInfo.CurrentCulture, "{0}: {1}{2}{3}:{4}", Strings.FilterCombination, asFilterGroupName, vbNewLine, Strings.OperationFilter, CurrentProject.FilterLibrary.OperationFilters.Item(lsKey).Name.GetValue)
                    Else
                        lsFilterName = String.Format(CultureInfo.CurrentCulture, "{0}: {1}{2}{3}", Strings.FilterCombination, asFilterGroupName, vbNewLine, Strings.OverallResults)
                    End If

                    Dim loImg As Image
                    ' A new chart is made for each pie and disposed after export; only the
                    ' exported image outlives the Using block.
                    Using loChart As New DXChartEx
                        loChart.AppearanceName = csChartAppearance
                        loChart.SetSize(7.25, 5.0)
                        ' The pie colours come from the machine project's pass count legend.
                        CoverageReports.DrawPieChart(loChart, loCoverageResults, CurrentMachineProject.DataLegends.ItemByType(eDataSource.PassCount), lsFilterName)
                        loImg = loChart.ExportToImage()
                        DisposableObjects.Add(loImg)
                    End Using

                    moPDF.MoveDown()
                    moPDF.Move(0, 12) 'extra move down
                    moPDF.AddImage(loImg, False)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' abIncludePercent and abIncludeArea choose which value columns CreateSummaryTable builds; the
    ''' first column of the result is hidden.
    ''' </summary>
    Private Sub AddCoverageTable(aoResults As IDictionary(Of String, CoverageResults), aoOperationFilters As OperationFilterCollection, abIncludePercent As Boolean, abIncludeArea As Boolean)
        Using loData As DataTable = CoverageReports.CreateSummaryTable(aoResults, aoOperationFilters, abIncludePercent, abIncludeArea, False)
            'Clear table
            moTable.Reset()

            moTable.GridEx.SuspendRedraw()

            'Export data set to grid
            moTable.GridEx.AutoGenerateColumns = True
            moTable.GridEx.SetWidth(7.0#)

            moTable.GridEx.AutoResize = False
            moTable.GridEx.Rows.Fixed = 1
            moTable.GridEx.Cols.Fixed = 0

            moTable.GridEx.DataSource = loData

            moTable.GridEx.Cols(0).Visible = False
            ' Header text is aligned left and top, and AutoSizeRow(0) then fits the header height
            ' to its captions.
            moTable.GridEx.Rows(0).TextAlignFixed = TextAlignEnum.LeftTop

            moTable.GridEx.AutoSizeRow(0)

            moTable.GridEx.UpdateColumnFormats()

            moTable.GridEx.AutoSizeCols()
            moTable.GridEx.AutoSizeHeight()

            moTable.GridEx.ResumeRedraw()

            'Add to page
            moPDF.MoveDown()
            moPDF.AddTable(moTable.GridEx)

            'Clear grid
            moTable.GridEx.DataSource = Nothing
        End Using
    End Sub

#End Region

#Region "Distribution"

    ''' <summary>
    ''' Adds the statistics table and histogram for one result. A result without Statistics adds
    ''' nothing, not even the histogram.
    ''' </summary>
    Private Sub AddDistribution(aoResults As AnalysisResults, asMeasurement As String)
        If aoResults.Statistics IsNot Nothing Then
            'Add the data distribution summary
            Using loData As DataTable = DistributionReports.StatsToTable(aoResults.Statistics)
                'Clear table
                moTable.Reset()

                moTable.GridEx.SuspendRedraw()

                moTable.GridEx.AutoGenerateColumns = True
                ' This table is narrower (4.0) than the 7.0 used for full-width tables.
                moTable.GridEx.SetWidth(4.0#)

                moTable.GridEx.AutoResize = False
                moTable.GridEx.Rows.Fixed = 1
                moTable.GridEx.Cols.Fixed = 0

                ' Column 0 is aligned before binding; the last column is right-aligned after
                ' binding, once LastCol reflects the bound columns.
                moTable.GridEx.Cols(0).TextAlignFixed = TextAlignEnum.LeftTop
                moTable.GridEx.Cols(0).TextAlign = TextAlignEnum.LeftTop

                moTable.GridEx.DataSource = loData
                moTable.GridEx.UpdateColumnFormats()
                moTable.GridEx.Cols(moTable.GridEx.LastCol).TextAlign = TextAlignEnum.RightTop

                moTable.GridEx.AutoSizeCols()
                moTable.GridEx.AutoSizeHeight()

                moTable.GridEx.ResumeRedraw()

                'Add table to page
                moPDF.MoveDown()
                moPDF.AddTable(moTable.GridEx)

                'Clear grid
                moTable.GridEx.DataSource = Nothing
            End Using

            'Add the histogram
            moChartC1.SetSize(7.25, 4.0)
            ' The histogram reuses the shared chart without calling Initialize; it is only resized
            ' to 7.25 by 4.0 before DrawHistogram2 draws into it.
            DistributionReports.DrawHistogram2(moChartC1, aoResults.Histograms, asMeasurement)
            Dim loImg As Image = moChartC1.GetImage(Imaging.ImageFormat.Png)
            DisposableObjects.Add(loImg)
            moPDF.MoveDown()
            moPDF.Move(0, 12) 'extra move down
            moPDF.AddImage(loImg, False)
        End If
    End Sub

#End Region

#Region "Differential"

    ''' <summary>
    ''' The whole section is skipped when no result has differentials. The details table is added
    ''' only when DetailsToTable reports data.
    ''' </summary>
    Private Sub AddDifferential(aoSublotResults As AnalysisResultsCollection, aoCategories As SpecThresholdCollection, abPricingEnabled As Boolean)
        If aoSublotResults.Count <> 0 AndAlso aoSublotResults.Any(Function(item) item.Differentials IsNot Nothing) Then
            moPDF.MoveDown()
            moPDF.AddParagraph(Strings.Differential, eStyle.Bullet)

            ' The summary table is built from the results and the threshold collection and printed
            ' at width 4.0, directly under the Differential bullet with no title of its own.
            Using loData As DataTable = DifferentialReports.SummaryToTable(aoSublotResults, aoCategories)
                'Clear table
                moTable.Reset()

                moTable.GridEx.SuspendRedraw()

                'Export data set to grid
                moTable.GridEx.AutoGenerateColumns = True
                moTable.GridEx.SetWidth(4.0#)

                moTable.GridEx.AutoResize = False
                moTable.GridEx.Rows.Fixed = 1
                moTable.GridEx.Cols.Fixed = 0

                moTable.GridEx.DataSource = loData

                moTable.GridEx.UpdateColumnFormats()

                moTable.GridEx.AutoSizeCols()
                moTable.GridEx.AutoSizeHeight()

                moTable.GridEx.ResumeRedraw()

                moTable.GridEx.UpdateColumnFormats()

                'Add to page
                moPDF.MoveDown()

                moPDF.AddTable(moTable.GridEx)

                'Clear grid
                moTable.GridEx.DataSource = Nothing
            End Using

            Using loData As New DataTable
                ' Pricing output depends on abPricingEnabled. The Key and SublotKey columns that
                ' DetailsToTable also produces are hidden below.
                If DifferentialReports.DetailsToTable(aoSublotResults, aoCategories, abPricingEnabled, loData, True) Then
                    'Clear table
                    moTable.Reset()

                    moTable.GridEx.SuspendRedraw()

                    'Export data set to grid
                    moTable.GridEx.AutoGenerateColumns = True
                    moTable.GridEx.SetWidth(7.0#)

                    moTable.GridEx.AutoResize = False
                    moTable.GridEx.Rows.Fixed = 1
                    moTable.GridEx.Cols.Fixed = 0

                    moTable.GridEx.DataSource = loData

                    moTable.GridEx.Cols("Key").Visible = False
                    moTable.GridEx.Cols("SublotKey").Visible = False

                    moTable.GridEx.UpdateColumnFormats()

                    moTable.GridEx.AutoSizeCols()
                    moTable.GridEx.AutoSizeHeight()

                    moTable.GridEx.ResumeRedraw()

                    moTable.GridEx.UpdateColumnFormats()

                    'Add to page
                    moPDF.MoveDown()
                    moPDF.AddParagraph(Strings.DifferentialDetails, eStyle.Bullet)
                    moPDF.MoveDown()

                    moPDF.AddTable(moTable.GridEx)

                    'Clear grid
                    moTable.GridEx.DataSource = Nothing
                End If
            End Using
        End If
    End Sub

#End Region

#Region "Semivariogram"

    ''' <summary>
    ''' Adds a standard semivariogram: a 4.0-wide table from SublotToTableStandard, then a 7.25 by
    ''' 4.0 chart image. The chart pane is given a solid white fill so the exported image has a
    ''' white plot background.
    ''' </summary>
    Private Sub AddSemivariogram(aoResults As SVGResults)
        Using loData As DataTable = Semivariogram.SublotToTableStandard(aoResults)
            'Clear table
            moTable.Reset()

            moTable.GridEx.SuspendRedraw()

            moTable.GridEx.AutoGenerateColumns = True

            moTable.GridEx.SetWidth(4.0#)
            moTable.GridEx.AutoResize = False
            moTable.GridEx.Rows.Fixed = 1
            moTable.GridEx.Cols.Fixed = 0

            'Export data set to grid
            moTable.GridEx.DataSource = loData

            ' With no fixed columns, Cols(1) is the second column, and it is right-aligned.
            moTable.GridEx.Cols(1).TextAlign = TextAlignEnum.RightTop
            moTable.GridEx.AutoSizeCols()
            moTable.GridEx.AutoSizeHeight()

            moTable.GridEx.ResumeRedraw()

            'Add table to page
            moPDF.MoveDown()
            moPDF.AddTable(moTable.GridEx)

            'Clear grid
            moTable.GridEx.DataSource = Nothing
        End Using

        Dim loImg As Image
        Using loChart As New DXChartEx
            loChart.AppearanceName = csChartAppearance
            loChart.SetSize(7.25, 4.0)

            Semivariogram.DrawStandard(loChart, aoResults)

            CType(loChart.Diagram, XYDiagram).DefaultPane.FillStyle.FillMode = FillMode.Solid
            CType(loChart.Diagram, XYDiagram).DefaultPane.BackColor = Color.White

            loImg = loChart.ExportToImage
            DisposableObjects.Add(loImg)
        End Using

        moPDF.MoveDown()
        moPDF.Move(0, 12) 'extra move down
        moPDF.AddImage(loImg, False)
    End Sub

    ''' <summary>
    ''' The transverse overload uses the same layout as the standard one. Its table also takes the
    ''' semivariogram specification, while its chart is drawn from the results alone.
    ''' </summary>
    Private Sub AddSemivariogram(aoResults As TransverseSvgResult, aoSpec As SpecTargetSemivariogram)
        Using loData As DataTable = Semivariogram.SublotToTableTransverse(aoResults, aoSpec)
            'Clear table
            moTable.Reset()

            moTable.GridEx.SuspendRedraw()

            moTable.GridEx.AutoGenerateColumns = True

            moTable.GridEx.SetWidth(4.0#)
            moTable.GridEx.AutoResize = False
            moTable.GridEx.Rows.Fixed = 1
            moTable.GridEx.Cols.Fixed = 0

            'Export data set to grid
            moTable.GridEx.DataSource = loData

            moTable.GridEx.Cols(1).TextAlign = TextAlignEnum.RightTop
            moTable.GridEx.AutoSizeCols()
            moTable.GridEx.AutoSizeHeight()

            moTable.GridEx.ResumeRedraw()

            'Add table to page
            moPDF.MoveDown()
            moPDF.AddTable(moTable.GridEx)

            'Clear grid
            moTable.GridEx.DataSource = Nothing
        End Using

        Dim loImg As Image
        Using loChart As New DXChartEx
            loChart.AppearanceName = csChartAppearance
            loChart.SetSize(7.25, 4.0)

            Semivariogram.DrawTransverse(loChart, aoResults)

            CType(loChart.Diagram, XYDiagram).DefaultPane.FillStyle.FillMode = FillMode.Solid
            CType(loChart.Diagram, XYDiagram).DefaultPane.BackColor = Color.White

            loImg = loChart.ExportToImage
            DisposableObjects.Add(loImg)
        End Using

        moPDF.MoveDown()
        moPDF.Move(0, 12) 'extra move down
        moPDF.AddImage(loImg, False)
    End Sub

#End Region

#Region "Add Compaction Curve"

#Region "ICM"

    ''' <summary>
    ''' Worker-thread body for ICMV-type curves; the parameter is Object because Thread.Start passes
    ''' its argument that way. Anything other than a HistoricalCurve with at least one pass draws
    ''' nothing.
    ''' </summary>
    Private Sub AddCompactionCurveIcmv(aoIcmvCurve As Object)
        Dim loResults As HistoricalCurve = TryCast(aoIcmvCurve, HistoricalCurve),
            loVM As CompactionCurveChartVM

        If loResults?.NumPasses > 0 Then
            ' The view model is built from the curve and its ValuePercentChange; the temperature
            ' version uses ValueChange instead.
            loVM = New CompactionCurveChartVM(loResults, loResults.ValuePercentChange)

            Dim loCurve As New CompactionCurveIcmv

            loCurve.DataContext = loVM

            ' Runs the dispatcher down to Background priority so the control can apply its data
            ' context. Measure, Arrange and UpdateLayout then lay it out at its own Width and
            ' Height before export.
            loCurve.Dispatcher.Invoke(DispatcherPriority.Background, Function() True)
            loCurve.Measure(New System.Windows.Size(loCurve.Width, loCurve.Height))
            loCurve.Arrange(New Rect(New System.Windows.Size(loCurve.Width, loCurve.Height)))
            loCurve.UpdateLayout()

            ' The PNG is written into a memory stream and read back as a Bitmap. The stream is
            ' tracked rather than disposed because a GDI+ Bitmap created from a stream needs that
            ' stream to stay open for its lifetime.
            Dim loStream As New MemoryStream()
            DisposableObjects.Add(loStream)

            ' Only the chartIcmvValues child is exported, not the whole control.
            loCurve.chartIcmvValues.ExportToImage(loStream, New PngBitmapEncoder)

            ' Rewinds the stream after writing so the Bitmap reads the PNG from its start.
            loStream.Position = 0

            Dim loImg As New Bitmap(loStream)
            DisposableObjects.Add(loImg)
            moPDF.MoveDown()
            moPDF.Move(0, 12) 'extra move down
            moPDF.AddImage(loImg, False)
        End If
    End Sub

#End Region

#Region "Temperature"

    ''' <summary>
    ''' Temperature counterpart of AddCompactionCurveIcmv. It differs in using ValueChange for the
    ''' view model and in exporting the whole CompactionCurveTemperature control.
    ''' </summary>
    Private Sub AddCompactionCurveTemperature(aoTemperatureCurve As Object)
        Dim loResults As HistoricalCurve = TryCast(aoTemperatureCurve, HistoricalCurve),
            loVM As CompactionCurveChartVM

        If loResults?.NumPasses > 0 Then
            loVM = New CompactionCurveChartVM(loResults, loResults.ValueChange)

            Dim loCurve As New CompactionCurveTemperature

            loCurve.DataContext = loVM

            loCurve.Dispatcher.Invoke(DispatcherPriority.Background, Function() True)
            loCurve.Measure(New System.Windows.Size(loCurve.Width, loCurve.Height))
            loCurve.Arrange(New Rect(New System.Windows.Size(loCurve.Width, loCurve.Height)))
            loCurve.UpdateLayout()

            Dim loStream As New MemoryStream()
            DisposableObjects.Add(loStream)

            loCurve.ExportToImage(loStream, New PngBitmapEncoder)

            loStream.Position = 0

            Dim loImg As New Bitmap(loStream)
            DisposableObjects.Add(loImg)
            moPDF.MoveDown()
            moPDF.Move(0, 12) 'extra move down
            moPDF.AddImage(loImg, False)
        End If
    End Sub

#End Region

#End Region

#Region "Correlation"
    ''' <summary>
    ''' Adds a chart of one result's correlation with one spot test type. The correlation data is
    ''' read from aoResults.Correlations by the type's key, which the caller took from that same
    ''' dictionary.
    ''' </summary>
    Private Sub AddCorrelation(aoResults As AnalysisResults, aSpotTestType As SpotTestType, asMeasurement As String, aoSpotTests As SpotTestCollection)
        If aoResults IsNot Nothing Then
            Dim loImg As Image
            Using loChart As New DXChartEx
                loChart.AppearanceName = csChartAppearance
                loChart.SetSize(7.25, 4.0)
                CorrelationReports.DrawCorrelationChart(loChart, aoSpotTests, aoResults.Correlations(aSpotTestType.Key), asMeasurement, aSpotTestType.Name)

                CType(loChart.Diagram, XYDiagram).DefaultPane.FillStyle.FillMode = FillMode.Solid
                CType(loChart.Diagram, XYDiagram).DefaultPane.BackColor = Color.White

                loImg = loChart.ExportToImage
                DisposableObjects.Add(loImg)
            End Using

            moPDF.MoveDown()
            moPDF.Move(0, 12) 'extra move down
            moPDF.AddImage(loImg, False)
        End If
    End Sub
#End Region

#Region "Paver Stops"

    ''' <summary>
    ''' Adds the paver stops section: a notice when there are none, otherwise a table built from the
    ''' stops together with the results' spatial reference, the project's primary display SRS and
    ''' the current units.
    ''' </summary>
    Private Sub AddPaverStops(aoResults As ThermalProfileResults)
        If aoResults IsNot Nothing Then
            moPDF.AddParagraph(Strings.PaverStops, eStyle.Title, True)

            If aoResults.PaverStops.Count = 0 Then
                moPDF.MoveDown()
                moPDF.AddParagraph(Strings.NoPaverStops, eStyle.Normal)
            Else
                Using loData As DataTable = ThermalProfileReports.PaverStopsToTable(aoResults.PaverStops, aoResults.SpatialReference, CurrentProject.DisplaySRS.PrimarySRS, CurrentMachineProject.CurrentUnits, False)
                    'Clear table
                    moTable.Reset()

                    moTable.GridEx.SuspendRedraw()

                    'Export data set to grid
                    moTable.GridEx.AutoGenerateColumns = True
                    moTable.GridEx.SetWidth(7.0#)

                    moTable.GridEx.AutoResize = False
                    moTable.GridEx.Rows.Fixed = 1
                    moTable.GridEx.Cols.Fixed = 0

                    moTable.GridEx.DataSource = loData

                    moTable.GridEx.UpdateColumnFormats()

                    moTable.GridEx.Rows(0).TextAlignFixed = TextAlignEnum.LeftTop
                    moTable.GridEx.AutoSizeRow(0)
                    moTable.GridEx.AutoSizeCols()
                    moTable.GridEx.AutoSizeHeight()

                    moTable.GridEx.ResumeRedraw()

                    moTable.GridEx.UpdateColumnFormats()

                    'Add to page
                    moPDF.MoveDown()
                    moPDF.AddTable(moTable.GridEx)

                    'Clear grid
                    moTable.GridEx.DataSource = Nothing
                End Using
            End If
        End If
    End Sub

#End Region

#Region "Thermal Profile"

    ''' <summary>
    ''' Adds the Thermal Profile title, then renders the image on a joined STA thread because
    ''' CreateThermalProfileImage builds a WPF chart.
    ''' </summary>
    Private Sub AddThermalProfile(aAnalysis As MachineAnalysis)
        moPDF.AddParagraph(Strings.ThermalProfile, eStyle.Title, True)

        Dim loThread As New Thread(AddressOf CreateThermalProfileImage)
        loThread.SetApartmentState(ApartmentState.STA)
        loThread.Start(aAnalysis)
        loThread.Join()
    End Sub

    ''' <summary>
    ''' Uses the first overall result that has a thermal profile, plus the paver coverage data view.
    ''' If either is missing, only the title written by AddThermalProfile remains on the page.
    ''' </summary>
    Private Sub CreateThermalProfileImage(aAnalysis As Object)
        Dim loResults As ThermalProfileResults = Nothing
        Dim loAnalysis As MachineAnalysis = DirectCast(aAnalysis, MachineAnalysis)
        Dim loView As MachineDataView

        For Each loOverall In loAnalysis.OverallResults
            If loOverall.ThermalProfile IsNot Nothing Then
                loResults = loOverall.ThermalProfile
                Exit For
            End If
        Next

        ' The view is the paver's, as its analysis built it, on the analysis's modified filter group.
        loView = CurrentMachineProject.ObtainDataView(eCoverageType.PaverCoverage, loAnalysis.ModifiedFilterGroup, False, True)
        If loResults IsNot Nothing AndAlso loView IsNot Nothing Then
            'Render thermal profile
            Using loChart As New C1Chart
                ' Uses a fixed 696 by 816 layout size. The chart is measured and arranged before
                ' anything is drawn, so the drawing routines work on a laid-out control.
                Dim loSize As New System.Windows.Size(696, 816)
                loChart.Measure(loSize)
                loChart.Arrange(New Rect(loSize))
                loChart.UpdateLayout()


                ThermalProfileReports.InitializeThermalProfileChart(loChart)
                ThermalProfileReports.DrawChart(loChart, loView, loResults, CurrentProject.DisplaySRS.PrimarySRS, CurrentMachineProject.CurrentUnits)
                ThermalProfileReports.DrawThermalProfile(loChart, loView, CurrentMachineProject.DataLegends.ItemByType(eDataSource.ThermalProfileIndex))

                ' Processes pending dispatcher work down to Background priority so rendering has
                ' caught up before SaveToImage captures the chart.
                loChart.Dispatcher.Invoke(DispatcherPriority.Background, Function() True)

                Dim loImg As Image = ReportUtils.SaveToImage(loChart)
                DisposableObjects.Add(loImg)
                moPDF.MoveDown()
                moPDF.Move(0, 12) 'extra move down
                moPDF.AddImage(loImg, False)
            End Using
        End If
    End Sub

#End Region

#Region "Sublot QC Thermal Profile"

    ''' <summary>
    ''' Thermal charts prefer Final coverage and fall back to AllCompaction, then to a paver's raw
    ''' data. The temperature, differential and segregation (TSI) charts need passes, differentials
    ''' or transverse semivariograms to exist. IR data adds only the temperature chart.
    ''' </summary>
    Private Sub AddQCCharts(aoSublots As Object)
        ' Runs on the STA worker started by AddSublotsQualityControl. One QualityControlCharts
        ' creator serves every chart drawn for this sublot group.
        Dim loSublots As Sublots = DirectCast(aoSublots, Sublots)
        Dim loCreator As New QualityControlCharts(CurrentMachineProject.AnalysisSettings, loSublots)
        Dim loOverall As AnalysisResultsCollection = Nothing

        ' Because of AndAlso, the all-passes lookup runs only when final coverage fails, and the
        ' raw-data lookup only when both fail.
        If Not loSublots.TryGetAnalysis(eCoverageType.FinalCoverage, eDataSource.SurfaceTemperature, loOverall) AndAlso Not loSublots.TryGetAnalysis(eCoverageType.AllPasses, eDataSource.SurfaceTemperature, loOverall) Then loSublots.TryGetAnalysis(eCoverageType.RawData, eDataSource.SurfaceTemperature, loOverall)

        If loOverall IsNot Nothing Then
            ' For a result without a curve, HistoricalCurve?.NumPasses <> 0 is Nothing, and the
            ' lambda turns that into False. Only results with a curve whose pass count is not zero
            ' make the temperature chart appear.
            If loOverall.Any(Function(item) item.HistoricalCurve?.NumPasses <> 0) Then DrawQCChart(loCreator, eQualityControlChart.Temperature)
            If loOverall.Any(Function(item) item.Differentials IsNot Nothing) Then DrawQCChart(loCreator, eQualityControlChart.Differential)
            If loOverall.Any(Function(item) item.TransverseSemivariogram IsNot Nothing) Then DrawQCChart(loCreator, eQualityControlChart.Segregation)
        End If

        If Not loSublots.TryGetAnalysis(eCoverageType.FinalCoverage, eDataSource.TemperatureIR, loOverall) AndAlso Not loSublots.TryGetAnalysis(eCoverageType.AllPasses, eDataSource.TemperatureIR, loOverall) Then loSublots.TryGetAnalysis(eCoverageType.RawData, eDataSource.TemperatureIR, loOverall)
        If loOverall IsNot Nothing Then
            DrawQCChart(loCreator, eQualityControlChart.Temperature)
        End If
    End Sub

    ''' <summary>
    ''' Renders one quality control chart as a 696 by 768 line chart whose view and data are filled
    ''' by the creator. In the PDF it is preceded by the chart's name as a bullet.
    ''' </summary>
    Private Sub DrawQCChart(aoCreator As QualityControlCharts, aiChart As eQualityControlChart)
        Dim loBMP As Bitmap
        Dim loView As ChartView
        Dim loData As ChartData

        Using loC1Chart As New C1Chart
            Dim loSize As New System.Windows.Size(696.0, 768.0)
            loC1Chart.Measure(loSize)
            loC1Chart.Arrange(New Rect(loSize))
            loC1Chart.UpdateLayout()

            loC1Chart.ChartType = C1.WPF.C1Chart.ChartType.Line

            loView = New ChartView()

            loData = New ChartData()

            ' DrawChart fills the new ChartView and ChartData objects; these are then assigned to
            ' the chart, and its layout is updated again.
            aoCreator.DrawChart(aiChart, loView, loData)

            loC1Chart.View = loView
            loC1Chart.Data = loData

            loC1Chart.UpdateLayout()

            moPDF.MoveDown()
            moPDF.AddParagraph(QualityControlCharts.ToString(aiChart), eStyle.Bullet)
            moPDF.MoveDown()
            moPDF.Move(0, 12) 'extra move down

            ' Waits on this worker's own dispatcher (the chart's) until it reaches ContextIdle, so
            ' the chart is laid out before the capture; the WinForms host has no WPF Application.
            loC1Chart.Dispatcher.Invoke(Function() True, DispatcherPriority.ContextIdle)

            loBMP = ReportUtils.SaveToImage(loC1Chart)
            DisposableObjects.Add(loBMP)
            moPDF.AddImage(loBMP, False)
        End Using
    End Sub

#End Region

#Region "Add Signature"

    ''' <summary>
    ''' Adds the signature block: a Signature label with a line beside it and a Printed Name label
    ''' with a line beside it, placed with relative Move calls that end back at the left margin.
    ''' </summary>
    Private Sub AddSignature(ByVal aoPDF As PdfDocument)
        ' "Signature: ________________________"
        Dim loLine As New Bitmap(250, 1)
        Dim liY As Single
        DisposableObjects.Add(loLine)

        'CREATE THE LINE IMAGE
        Using loOverallGraphic As Graphics = Graphics.FromImage(loLine)
            loOverallGraphic.Clear(Color.Black)
        End Using

        aoPDF.MoveDown()
        aoPDF.Move(0, 24)
        aoPDF.AddParagraph(Strings.Signature, eStyle.Normal)

        'Get the current out point
        liY = aoPDF.CurrentArea.Height

        'ADD THE SIGNATURE LINE
        aoPDF.Move(50, liY)
        ' The offsets cancel out: +50 then -50 across, and +liY then -liY down, leaving the
        ' position where the Signature label ended.
        aoPDF.AddImage(loLine, False)
        'Set back to left margin, but don't move down, just yet
        aoPDF.Move(-50, -liY)

        'Move to printed name area
        aoPDF.Move(280, 0)
        ' Printed Name starts 280 units right of the margin and its line goes 30 units further
        ' right. Move(-310, 0) afterwards undoes 280 + 30 to return to the margin, while the
        ' downward move taken from CurrentArea.Height is kept.
        aoPDF.AddParagraph(Strings.PrintedName, eStyle.Normal)

        'Move down relative to currentposition.
        aoPDF.Move(30, aoPDF.CurrentArea.Height)
        aoPDF.AddImage(loLine, False)

        'Set back to left margin.
        aoPDF.Move(-310, 0)
    End Sub

#End Region

#End Region

End Class
