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
    Private Function Settings(aiType As eReportType) As ReportSettings
        Dim loSettings = P.Project.ReportSettings.First(Function(item) item.Key = aiType)
        loSettings.Coverages.SetValues({eCoverageType.PlacementDate})
        loSettings.Measurements.SetValues({eDataSource.CCV})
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
