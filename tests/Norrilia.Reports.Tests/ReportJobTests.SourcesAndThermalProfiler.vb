Imports System.IO
Imports System.Threading
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.Reports
Imports Xunit

''' <summary>More report jobs on the analysed compactor project of ReportJobTests, and on a thermal profiler's.</summary>
Partial Public Class ReportJobTests

    ''' <summary>
    ''' The sources MachineReportVM offers a compactor (Gridding, Grid, Autocalibration) have their
    ''' labels; checked as UpdateModel does, Gridding brings the all-passes CCV statistics into the
    ''' PDF, and the text export (as CreateReport: Gridding and Grid, Autocalibration is hidden)
    ''' writes the four cells of each view.
    ''' </summary>
    <Fact>
    Public Sub CompactorReportSourcesReachResults()
        For Each liSource In {eCoverageType.Gridding, eCoverageType.Grid, eCoverageType.Autocalibration}
            Assert.NotEmpty(CoverageType.ToString(liSource))
        Next
        Dim lsFolder As String = NewFolder()
        Using loGenerator As New PDFGenerator()
            Assert.True(loGenerator.Create(P.Project, P.Machine, lsFolder, Settings(eReportType.PDF, aiCoverage:=eCoverageType.Gridding)))
        End Using
        Assert.Contains(" " & Results.Statistics.Mean.ToString() & " ", PdfText(Directory.GetFiles(lsFolder, "*.pdf").Single()))
        For Each liSource In {eCoverageType.Gridding, eCoverageType.Grid}
            Dim lsFile As String = Path.Combine(lsFolder, liSource.ToString("d") & ".txt")
            Dim loView = P.Machine.ObtainDataView(liSource, P.Project.FilterLibrary.CreateCombinedGroup(P.Machine, P.Project.SelectedFilterGroup), False, True)
            Assert.True(TextGenerator.Create(P.Project, P.Machine, loView, lsFile))
            Assert.Equal(5, File.ReadAllLines(lsFile).Length)
        Next
    End Sub

    ''' <summary>
    ''' thermal.log (six rows of three sensors reading 150, 150.5 and 151 C) analysed with sublots in
    ''' one operation filter. The one source MachineReportVM offers a thermal profiler, Project,
    ''' exports the 18 points with their speed; the sublot table of the sublot views holds the mean
    ''' temperature of the one sublot.
    ''' </summary>
    <Fact>
    Public Sub ThermalProfilerReportsRun()
        Using loProject As Project = NewThermalProject()
            Dim loPaver = loProject.MachineProjects(eMachineCategory.Paver)
            loPaver.AnalysisSettings.IncludeSublots.SetValue(True)
            Assert.Equal(eAnalysisStatus.Success, New ProjectAnalyzer().Analyze(loProject, CancellationToken.None).Status)

            Dim lsFile As String = Path.Combine(NewFolder(), "points.txt")
            Dim loView = loPaver.ObtainDataView(eCoverageType.Project, loProject.FilterLibrary.CreateCombinedGroup(loPaver, loProject.SelectedFilterGroup), False, True)
            Assert.True(TextGenerator.Create(loProject, loPaver, loView, lsFile))
            Dim lasLines As String() = File.ReadAllLines(lsFile)
            Assert.Equal(19, lasLines.Length)
            Assert.Contains(MachineProject.MeasurementToString(eDataSource.Speed), lasLines(0))
            Using loTable As New DataTable
                Assert.True(SublotReports.DetailsToTable(loPaver, Assert.Single(loPaver.Analyses.Values.Single().Sublots.Values), loTable, True))
                Dim loColumn = loTable.Columns.Cast(Of DataColumn)().Single(Function(c) c.ColumnName.EndsWith("-average", StringComparison.Ordinal))
                Assert.InRange(CSng(Assert.Single(loTable.Rows.Cast(Of DataRow)())(loColumn)), 150.0F, 151.0F)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A new project holding thermal.log, with one operation filter (every design) in its selected
    ''' filter group; its analysis is of the paver.
    ''' </summary>
    Private Shared Function NewThermalProject() As Project
        Dim loProject As New Project()
        Assert.Equal(OpenProjectResult.Success, loProject.Open(String.Empty))
        Using loManager As New FileSourceManagerDataFile({Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "thermal.log")}, Workspace.TempPath, loProject.Servers)
            Assert.Equal(eFileImportResult.Success, loProject.AddFiles(loManager, Nothing, CancellationToken.None).Single().Result)
        End Using
        AddDesignsFilter(loProject)
        loProject.ProjectAnalysisSettings.UseCurrentSelections.SetValue(True)
        loProject.ProjectAnalysisSettings.SelectedMachines.SetValues({CInt(eMachineCategory.Paver)})
        Return loProject
    End Function

    ''' <summary>An operation filter over every design, in the project's filter libraries and its selected filter group.</summary>
    Private Shared Function AddDesignsFilter(aoProject As Project) As OperationFilter
        Dim loFilter As New OperationFilter
        ProjectFactory.InitializeFilter(loFilter, aoProject)
        loFilter.DataFilter.ItemAsInt32(eFilterVariable.DesignName).SelectAll.SetValue(True)
        Dim loFilters As New FilterLibraryCollection(aoProject.FilterLibrary)
        For Each loMachine In aoProject.MachineProjects
            loFilters.Add(loMachine.Category, loMachine.FilterLibrary)
        Next
        loFilters.AddFilter(loFilter, aoProject.MachineProjects)
        aoProject.SelectedFilterGroup.OperationFilterKeys.Append(loFilter.Key)
        Return loFilter
    End Function

End Class
