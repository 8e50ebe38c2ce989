Imports System.IO
Imports System.Threading
Imports NPOI.XSSF.UserModel
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.Reports
Imports Xunit

''' <summary>
''' A compactor project built from tests/data/readers/roller.csvr, with one filter group, analysed
''' the way the program does it; the report jobs of MachineReportVM run on it.
''' </summary>
Public NotInheritable Class AnalysedProject
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "reports-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Workspace As New Workspace()
    Public ReadOnly Project As Project
    Public ReadOnly Machine As MachineProject

    Public Sub New()
        Workspace.CreateProject()
        Project = Workspace.Project
        Directory.CreateDirectory(Folder)
        Dim lsFile As String = Path.Combine(Folder, "roller.csvr")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "roller.csvr"), lsFile)
        Using loManager As New FileSourceManagerDataFile({lsFile}, Folder, Project.Servers)
            Project.AddFiles(loManager, Nothing, CancellationToken.None)
        End Using
        Machine = Project.MachineProjects.First()
        Dim loGenerator = DirectCast(Project.FilterLibrary.GroupGenerators.Item("1"), CustomLibraryGenerator)
        Project.SelectedFilterGroupKey.SetValue(loGenerator.CreateGroups(Project.FilterLibrary.Groups, New FilterGroupCustomName("Lot 1", "")))
        Project.ProjectAnalysisSettings.SelectedMachines.SetValues({CInt(Machine.Category)})
        Dim loStatus = New ProjectAnalyzer().Analyze(Project, CancellationToken.None)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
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

    Private Function Settings(aiType As eReportType) As ReportSettings
        Dim loSettings = P.Project.ReportSettings.First(Function(item) item.Key = aiType)
        loSettings.IncludeOverall.SetValue(True)
        loSettings.ImportedFiles.SetValue(True)
        Return loSettings
    End Function

    Private Function NewFolder() As String
        Dim lsFolder As String = Path.Combine(P.Folder, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(lsFolder)
        Return lsFolder
    End Function

    <Fact>
    Public Sub PdfHoldsProjectInfoAndCoverage()
        Dim lsFolder As String = NewFolder()
        Using loGenerator As New PDFGenerator()
            Assert.True(loGenerator.Create(P.Project, P.Machine, lsFolder, Settings(eReportType.PDF)))
        End Using
        Dim lsText As String = PdfText(Directory.GetFiles(lsFolder, "*.pdf").Single())
        Assert.Contains("(" & Norrilia.Languages.Strings.ProjectInfo & ")", lsText)
        Assert.Contains("(" & Norrilia.Languages.Strings.SelectedCoordinateSystem & ")", lsText)
        Assert.Contains("(" & Norrilia.Languages.Strings.Coverage & ")", lsText)
    End Sub

    <Fact>
    Public Sub ExcelWritesCoverageWorkbook()
        Dim lsFolder As String = NewFolder()
        Assert.True(ExcelGenerator.Create(P.Project, P.Machine, lsFolder, Settings(eReportType.Excel)))
        Dim lsFile As String = Directory.GetFiles(lsFolder, "* - " & Norrilia.Languages.Strings.Coverage & " - *.xlsx").Single()
        Using loStream = File.OpenRead(lsFile)
            Dim loSheet = New XSSFWorkbook(loStream).GetSheet(Norrilia.Languages.Strings.Coverage)
            Assert.Equal(Norrilia.Languages.Strings.OverallResults, loSheet.GetRow(1).GetCell(1).StringCellValue)
        End Using
    End Sub

    <Fact>
    Public Sub TextWritesRawPoints()
        Dim lsFile As String = Path.Combine(NewFolder(), "points.txt")
        Dim loView = P.Machine.ObtainDataView(eCoverageType.RawData, P.Project.FilterLibrary.CreateCombinedGroup(P.Machine, P.Project.SelectedFilterGroup), False, True)
        Assert.True(TextGenerator.Create(P.Project, P.Machine, loView, lsFile))
        Dim lasLines As String() = File.ReadAllLines(lsFile)
        Assert.Equal(4, lasLines.Length)
        Assert.StartsWith(Norrilia.Languages.Strings.File & vbTab & Norrilia.Languages.Strings.Timestamp, lasLines(0))
        Assert.Contains("2024-05-01 12:00:00.200", lasLines(2))
    End Sub

    <Fact>
    Public Sub CoverageTableHasOverallRow()
        Dim loResults = P.Machine.Analyses.Values.First().OverallResults.First(Function(item) item.Coverage.Count > 0)
        Using loTable = CoverageReports.CreateSummaryTable(loResults.Coverage, P.Project.FilterLibrary.OperationFilters, True, True, True)
            Assert.Equal(Norrilia.Languages.Strings.OverallResults, loTable.Rows(loTable.Rows.Count - 1)("Name"))
        End Using
    End Sub

    ''' <summary>The text of all content streams (PDFsharp writes WinAnsi literals).</summary>
    Private Shared Function PdfText(asFile As String) As String
        Dim loText As New Text.StringBuilder()
        Using loDoc = PdfSharp.Pdf.IO.PdfReader.Open(asFile, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
            For Each loPage As PdfSharp.Pdf.PdfPage In loDoc.Pages
                For Each loItem In loPage.Contents.Elements
                    Dim loStream = TryCast(If(TryCast(loItem, PdfSharp.Pdf.Advanced.PdfReference)?.Value, loItem), PdfSharp.Pdf.PdfDictionary)?.Stream
                    If loStream IsNot Nothing Then loText.Append(Text.Encoding.GetEncoding(1252).GetString(loStream.UnfilteredValue))
                Next
            Next
        End Using
        Return loText.ToString()
    End Function
End Class
