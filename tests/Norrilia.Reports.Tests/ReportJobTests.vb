Imports System.IO
Imports System.Threading
Imports NPOI.XSSF.UserModel
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.Reports
Imports Xunit

''' <summary>
''' A compactor project built from tests/data/common/grid.csv (four all-pass cells, CCV 20..50) and
''' analysed as the analysis setup does it; the report jobs of MachineReportVM run on it.
''' </summary>
Public NotInheritable Class AnalysedProject
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "reports-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Workspace As Workspace
    Public ReadOnly Project As Project
    Public ReadOnly Machine As MachineProject

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Folder)
        Workspace = New Workspace()
        Workspace.CreateProject()
        Project = Workspace.Project
        Using loManager As New FileSourceManagerDataFile({Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "grid.csv")}, Workspace.TempPath, Project.Servers)
            Project.AddFiles(loManager, Nothing, CancellationToken.None)
        End Using
        Machine = Project.MachineProjects(eMachineCategory.Compactor)
        Machine.AnalysisSettings.Coverages.SetValues({eCoverageType.PlacementDate})
        Machine.AnalysisSettings.Measurements.SetValues({eDataSource.CCV})
        Project.ProjectAnalysisSettings.UseCurrentSelections.SetValue(True)
        Project.ProjectAnalysisSettings.SelectedMachines.SetValues({CInt(eMachineCategory.Compactor)})
        Assert.Equal(eAnalysisStatus.Success, New ProjectAnalyzer().Analyze(Project, CancellationToken.None).Status)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Workspace.CloseProject()
        Workspace.Dispose()
        Directory.Delete(Folder, True)
    End Sub
End Class

Public Class ReportJobTests
    Implements IClassFixture(Of AnalysedProject)

    Private ReadOnly P As AnalysedProject

    Public Sub New(aoProject As AnalysedProject)
        P = aoProject
    End Sub

    ''' <summary>As MachineReportVM.UpdateModel: the checked data source (all passes) and measurement (CCV).</summary>
    Private Function Settings(aiType As eReportType, Optional aoProject As Project = Nothing, Optional aiCoverage As eCoverageType = eCoverageType.PlacementDate, Optional aiMeasurement As eDataSource = eDataSource.CCV) As ReportSettings
        Dim loSettings = If(aoProject, P.Project).ReportSettings.First(Function(item) item.Key = aiType)
        loSettings.Coverages.SetValues({aiCoverage})
        loSettings.Measurements.SetValues({aiMeasurement})
        loSettings.IncludeOverall.SetValue(True)
        loSettings.ImportedFiles.SetValue(True)
        Return loSettings
    End Function

    Private Function NewFolder() As String
        Dim lsFolder As String = Path.Combine(P.Folder, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(lsFolder)
        Return lsFolder
    End Function

    Private ReadOnly Property Results As AnalysisResults
        Get
            Return P.Machine.Analyses.Values.Single().OverallResults.Single()
        End Get
    End Property

    ''' <summary>The PDF holds the project info (display coordinate system) and the CCV statistics of the overall results.</summary>
    <Fact>
    Public Sub PdfHoldsProjectInfoAndStatistics()
        Dim lsFolder As String = NewFolder()
        Using loGenerator As New PDFGenerator()
            Assert.True(loGenerator.Create(P.Project, P.Machine, lsFolder, Settings(eReportType.PDF)))
        End Using
        Dim lsText As String = PdfText(Directory.GetFiles(lsFolder, "* - Compactor - *.pdf").Single())
        Assert.Contains(Norrilia.Languages.Strings.ProjectInfo & " ", lsText)
        Assert.Contains(Norrilia.Languages.Strings.SelectedCoordinateSystem & " " & P.Project.DisplaySRS.PrimarySRS.ToString(), lsText)
        Assert.Contains(Norrilia.Languages.Strings.OverallResults & " ", lsText)
        Assert.Contains(Results.Statistics.Mean.ToString(), lsText)
    End Sub

    ''' <summary>The measurement workbook has the Distribution sheet with the statistics table under its captions.</summary>
    <Fact>
    Public Sub ExcelWritesMeasurementWorkbook()
        Dim lsFolder As String = NewFolder()
        Assert.True(ExcelGenerator.Create(P.Project, P.Machine, lsFolder, Settings(eReportType.Excel)))
        Dim lsFile As String = Directory.GetFiles(lsFolder, "* - " & Norrilia.Languages.Strings.AllPasses & " - *.xlsx").Single()
        Using loStream = File.OpenRead(lsFile)
            Dim loBook As New XSSFWorkbook(loStream)
            Assert.NotNull(loBook.GetSheet("Histogram"))
            Dim loSheet = loBook.GetSheet(Norrilia.Languages.Strings.Distribution)
            Assert.Equal(Norrilia.Languages.Strings.Statistic, loSheet.GetRow(0).GetCell(0).StringCellValue)
            Assert.StartsWith(Norrilia.Languages.Strings.Mean, loSheet.GetRow(1).GetCell(0).StringCellValue)
            Assert.Equal(Results.Statistics.Mean.ToString(), loSheet.GetRow(1).GetCell(1).StringCellValue)
        End Using
    End Sub

    ''' <summary>
    ''' grid.csv with 1 m sublots, as RollerSublotSummaryHasItsCcvColumn, its CCV spec then removed: the
    ''' Excel report with sublot details completes.
    ''' </summary>
    <Fact>
    Public Sub ExcelSublotsOfAMeasurementWithoutSpec()
        Using loProject = AnalyseEmptyGroup("grid.csv", eMachineCategory.Compactor,
                Sub(aoRoller, aoFilter)
                    aoRoller.AnalysisSettings.Coverages.SetValues({eCoverageType.FullCoverage})
                    aoRoller.AnalysisSettings.Measurements.SetValues({eDataSource.CCV})
                    aoRoller.AnalysisSettings.IncludeSublots.SetValue(True)
                    aoRoller.AnalysisSettings.SublotLength.SetValue(1.0F, LORDATIX.Units.eUnit.Meter)
                End Sub)
            Dim loRoller = loProject.MachineProjects(eMachineCategory.Compactor)
            Dim loSpec As DataSpec = Nothing
            Assert.True(loRoller.AnalysisSettings.Specification.TryGetValue(eDataSource.CCV, loSpec))
            loRoller.AnalysisSettings.Specification.DataSpecifications.Remove(loSpec)
            Dim loSettings = Settings(eReportType.Excel, loProject, eCoverageType.FullCoverage, eDataSource.CCV)
            loSettings.IncludeSublotDetails.SetValue(True)
            Assert.True(ExcelGenerator.Create(loProject, loRoller, NewFolder(), loSettings))
        End Using
    End Sub

    ''' <summary>
    ''' thermal.log with DRS and TSI results, as ExcelDrsTsiOfEmptyGroup, its temperature spec then removed:
    ''' the Excel and PDF sublot reports are written, without the thermal segregation tables that read the spec.
    ''' </summary>
    <Fact>
    Public Sub PaverSublotReportsWithoutTemperatureSpec()
        Using loProject = AnalyseEmptyGroup("thermal.log", eMachineCategory.Paver, AddressOf SetUpDrsTsi)
            Dim loPaver = loProject.MachineProjects(eMachineCategory.Paver)
            Dim loSpec As DataSpecTemperature = Nothing
            Assert.True(loPaver.AnalysisSettings.Specification.TryGetValue(Of DataSpecTemperature)(eDataSource.Temperature, loSpec))
            loPaver.AnalysisSettings.Specification.DataSpecifications.Remove(loSpec)
            Dim loSettings = Settings(eReportType.Excel, loProject, eCoverageType.Project, eDataSource.Temperature)
            loSettings.IncludeSublotDetails.SetValue(True)
            Dim lsFolder As String = NewFolder()
            Assert.True(ExcelGenerator.Create(loProject, loPaver, lsFolder, loSettings))
            Assert.Single(Directory.GetFiles(lsFolder, "* - Sublots - *.xlsx"))
            loSettings = Settings(eReportType.PDF, loProject, eCoverageType.Project, eDataSource.Temperature)
            loSettings.IncludeSublotDetails.SetValue(True)
            Using loGenerator As New PDFGenerator()
                Assert.True(loGenerator.Create(loProject, loPaver, lsFolder, loSettings))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' roller3.csvr analysed as in AnalysisTests.LocationFilterGivesPassCountCoverage (operation filter
    ''' "Lane 1" with a 12-cell inclusion area: 3 passes 8.33 %, 2 passes 25 %, 1 pass 41.67 %): the PDF
    ''' shows the coverage tables and the coverage workbook holds them (percent and area per bin).
    ''' </summary>
    <Fact>
    Public Sub CoverageGoesToPdfAndWorkbook()
        Using loProject As New Project()
            Assert.Equal(OpenProjectResult.Success, loProject.Open(String.Empty))
            Using loManager As New FileSourceManagerDataFile({Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "roller3.csvr")}, Workspace.TempPath, loProject.Servers)
                loManager.DetermineFileTypes()
                Dim loInit = DirectCast(loManager.CreateReader(0), DataFileReaderBase).CreateImportSettings(loManager, loManager.FileSources(0))
                loInit.DrumWidth.SetValue(0.6F, LORDATIX.Units.eUnit.Meter)
                Assert.Equal(eFileImportResult.Success, loProject.AddFiles(loManager, loInit, CancellationToken.None).Single().Result)
            End Using
            Dim loRoller = loProject.MachineProjects(eMachineCategory.Compactor)
            Dim loFilter As New OperationFilter
            ProjectFactory.InitializeFilter(loFilter, loProject)
            loFilter.Name.SetValue("Lane 1")
            loFilter.DataFilter.ItemAsInt32(eFilterVariable.DesignName).SelectAll.SetValue(True)
            Dim loFilters As New FilterLibraryCollection(loProject.FilterLibrary)
            For Each loMachine In loProject.MachineProjects
                loFilters.Add(loMachine.Category, loMachine.FilterLibrary)
            Next
            loFilters.AddFilter(loFilter, loProject.MachineProjects)
            loProject.SelectedFilterGroup.OperationFilterKeys.Append(loFilter.Key)
            Dim loArea = loFilter.LocationFilters.Inclusion()
            loArea.Source.SetValue(eLocationFilterSource.Custom)
            Dim loUtm = LORDATIX.GeoFramework.KnownSpatialReferences.FromUTMZoneID(32, LORDATIX.GeoFramework.eHemisphere.North)
            For Each laCorner In {({0, 0}), ({4, 0}), ({4, 3}), ({0, 3})}
                loArea.AddLocation(512345.3304 + laCorner(0) * 0.3048, 5399999.868 + laCorner(1) * 0.3048, loUtm)
            Next
            loRoller.AnalysisSettings.Coverages.SetValues({eCoverageType.FullCoverage})
            loRoller.AnalysisSettings.Measurements.SetValues({eDataSource.AllPassesPassCount})
            loProject.ProjectAnalysisSettings.UseCurrentSelections.SetValue(True)
            loProject.ProjectAnalysisSettings.SelectedMachines.SetValues({CInt(eMachineCategory.Compactor)})
            Assert.Equal(eAnalysisStatus.Success, New ProjectAnalyzer().Analyze(loProject, CancellationToken.None).Status)

            Dim lsFolder As String = NewFolder()
            Using loGenerator As New PDFGenerator()
                Assert.True(loGenerator.Create(loProject, loRoller, lsFolder, Settings(eReportType.PDF, loProject, eCoverageType.FullCoverage, eDataSource.AllPassesPassCount)))
            End Using
            Dim lsText As String = PdfText(Directory.GetFiles(lsFolder, "* - Compactor - *.pdf").Single())
            Dim lsPercent As String = " (%) "
            Assert.Contains(Norrilia.Languages.Strings.Coverage & " " & Norrilia.Languages.Strings.Name & " Covered" & lsPercent, lsText)
            Assert.Contains("3 " & Norrilia.Languages.Strings.Passes & lsPercent, lsText)
            Assert.Contains(String.Format("Lane 1 {0:F1} {1:F1} {1:F1} {1:F1} {1:F1} {1:F1} {2:F1} {3:F1} {4:F1} ", 75, 0, 8.33, 25, 41.67), lsText)
            Assert.True(ExcelGenerator.Create(loProject, loRoller, lsFolder, Settings(eReportType.Excel, loProject, eCoverageType.FullCoverage, eDataSource.AllPassesPassCount)))
            Using loStream = File.OpenRead(Directory.GetFiles(lsFolder, "* - " & Norrilia.Languages.Strings.Coverage & " - *.xlsx").Single())
                Dim loSheet = New XSSFWorkbook(loStream).GetSheet(Norrilia.Languages.Strings.Coverage)
                ' Name, covered area and percent, filter area, then nine bin areas and nine bin percents (8+ ... 1, none).
                Assert.Equal("3 " & Norrilia.Languages.Strings.Passes & " (%)", loSheet.GetRow(0).GetCell(18).StringCellValue)
                Assert.Equal("Lane 1", loSheet.GetRow(1).GetCell(0).StringCellValue)
                Assert.Equal(8.33, loSheet.GetRow(1).GetCell(18).NumericCellValue, 2)
            End Using
        End Using
    End Sub

    ''' <summary>As MachineReportVM.CreateReport for text: the view of the checked source, one tab-separated line per point.</summary>
    <Fact>
    Public Sub TextWritesRawPoints()
        Dim lsFile As String = Path.Combine(NewFolder(), "points.txt")
        Dim loView = P.Machine.ObtainDataView(eCoverageType.PlacementDate, P.Project.FilterLibrary.CreateCombinedGroup(P.Machine, P.Project.SelectedFilterGroup), False, True)
        Assert.True(TextGenerator.Create(P.Project, P.Machine, loView, lsFile))
        Dim lasLines As String() = File.ReadAllLines(lsFile)
        Assert.Equal(5, lasLines.Length)
        Assert.StartsWith(Norrilia.Languages.Strings.File & vbTab & Norrilia.Languages.Strings.Timestamp, lasLines(0))
        Assert.Contains("2024-05-01 12:00:01.000", lasLines(2))
    End Sub

    ''' <summary>
    ''' The statistics table the distribution grid shows, in a GridEx, copied as the grid's copy
    ''' command does it (STA thread, as WinForms needs for the clipboard).
    ''' </summary>
    <Fact>
    Public Sub StatisticsTableCopiesFromGridAsText()
        Dim lsText As String = Nothing
        Dim loError As Exception = Nothing
        Dim loThread As New Thread(Sub()
                                       Try
                                           Using loTable = DistributionReports.StatsToTable(Results.Statistics), loGrid As New LORDATIX.UI.Win.GridEx()
                                               loGrid.AutoGenerateColumns = True
                                               loGrid.DataSource = loTable
                                               loGrid.CopyToClipboard(True)
                                               lsText = Windows.Forms.Clipboard.GetText()
                                           End Using
                                       Catch ex As Exception
                                           loError = ex
                                       End Try
                                   End Sub)
        loThread.SetApartmentState(ApartmentState.STA)
        loThread.Start()
        loThread.Join()
        Assert.Null(loError)
        Dim lasLines As String() = lsText.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(Norrilia.Languages.Strings.Statistic & vbTab & Norrilia.Languages.Strings.Value, lasLines(0))
        Assert.StartsWith(Norrilia.Languages.Strings.Mean, lasLines(1))
        Assert.EndsWith(vbTab & Results.Statistics.Mean.ToString(), lasLines(1))
        Assert.Equal(Norrilia.Languages.Strings.SampleSize & vbTab & Results.Statistics.SampleSize.ToString(), lasLines(7))
    End Sub

    ''' <summary>The strings shown by the pages' text operators, joined by spaces (PDFsharp writes WinAnsi literals; table cells wrap).</summary>
    Private Shared Function PdfText(asFile As String) As String
        Dim loText As New List(Of String)
        Using loDoc = PdfSharp.Pdf.IO.PdfReader.Open(asFile, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
            For Each loPage As PdfSharp.Pdf.PdfPage In loDoc.Pages
                For Each loItem In PdfSharp.Pdf.Content.ContentReader.ReadContent(loPage).OfType(Of PdfSharp.Pdf.Content.Objects.COperator)()
                    If loItem.Name = "Tj" Then loText.Add(DirectCast(loItem.Operands(0), PdfSharp.Pdf.Content.Objects.CString).Value)
                Next
            Next
        End Using
        Return String.Join(" ", loText) & " "
    End Function
End Class
