Imports System.IO
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Readers
Imports Norrilia.WPFContent
Imports Xunit

Partial Public Class ShellTests

    ''' <summary>The roller of grid.csv, imported into a new project, opens in the analysis setup with its defaults.</summary>
    <Fact>
    Public Sub AnalysisSetup_OfANewProjectsMachine_Opens()
        Using loWorkspace As New Workspace, loSetup As New Norrilia.WinForms.ucAnalysisSetup
            loSetup.UpdateData(New AnalysisMachineSetupVM(NewGridRoller(loWorkspace)))
            loWorkspace.CloseProject()
        End Using
    End Sub

    ''' <summary>
    ''' The roller of grid.csv: its setup names its three sources (all passes, final coverage, individual
    ''' passes), and all three ticked give results per pass.
    ''' </summary>
    <Fact>
    Public Sub AnalysisSetup_IndividualPasses_GiveResultsPerPass()
        Using loWorkspace As New Workspace
            Dim loRoller = NewGridRoller(loWorkspace)
            Dim loSetup As New AnalysisMachineSetupVM(loRoller)
            Assert.Equal({Strings.AllPasses, Strings.FinalCoverage, Strings.IndividualPasses}, loSetup.DataSourceList.Select(Function(item) item.Text))
            For Each loItem In loSetup.DataSourceList
                loItem.Checked = True
            Next
            loSetup.UpdateModel()
            AnalyzeRoller(loWorkspace.Project)
            Assert.Contains(loRoller.Analyses.Values.Single().OverallResults, Function(item) item.CoverageType = eCoverageType.IndividualPass AndAlso item.Tag = "1")
            loWorkspace.CloseProject()
        End Using
    End Sub

End Class
