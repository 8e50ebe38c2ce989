Imports System.IO
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.WPFContent
Imports Xunit

Partial Public Class ShellTests

    ''' <summary>The roller of grid.csv, imported into a new project, opens in the analysis setup with its defaults.</summary>
    <Fact>
    Public Sub AnalysisSetup_OfANewProjectsMachine_Opens()
        Using loWorkspace As New Workspace, loSetup As New Norrilia.WinForms.ucAnalysisSetup
            Assert.Equal(OpenProjectResult.Success, loWorkspace.CreateProject())
            Dim loProject = loWorkspace.Project
            Using loManager As New FileSourceManagerDataFile({Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "grid.csv")}, Workspace.TempPath, loProject.Servers)
                Assert.Equal(eFileImportResult.Success, loProject.AddFiles(loManager, Nothing, Threading.CancellationToken.None).Single().Result)
            End Using

            loSetup.UpdateData(New AnalysisMachineSetupVM(loProject.MachineProjects(eMachineCategory.Compactor)))
            loWorkspace.CloseProject()
        End Using
    End Sub

End Class
