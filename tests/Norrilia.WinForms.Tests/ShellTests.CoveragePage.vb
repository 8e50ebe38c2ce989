Imports Norrilia.Common
Imports Norrilia.Readers
Imports Xunit

Partial Public Class ShellTests

    ''' <summary>The coverage page of grid.csv's roller, analysed without coverage: a right click on its grid opens the copy menu.</summary>
    <Fact>
    Public Sub CoveragePage_OfAnAnalysisWithoutCoverage_OpensTheGridMenu()
        ' Docking the view into a shown form gives it a handle and a size before UpdateData runs;
        ' the Using list disposes the view, then the form, then the workspace.
        Using loWorkspace As New Workspace, loForm As New Form, loView As New Norrilia.WinForms.ucAnalysisCoverage With {.Dock = DockStyle.Fill}
            Dim loRoller = NewGridRoller(loWorkspace)
            ' One coverage type and one measurement keep the run to a single analysis, which the
            ' call below picks with Single.
            loRoller.AnalysisSettings.Coverages.SetValues({eCoverageType.PlacementDate})
            loRoller.AnalysisSettings.Measurements.SetValues({eDataSource.CCV})
            AnalyzeRoller(loWorkspace.Project)
            loForm.Controls.Add(loView)
            loForm.Show()
            loView.UpdateData(loWorkspace.Project, loRoller, loRoller.Analyses.Values.Single())

            ' The recursive walk finds the grid however deep it sits; Single fails if the page
            ' holds none or several.
            Dim loGrid = AllControls(loView).OfType(Of LORDATIX.UI.Win.GridEx)().Single()
            loGrid.ContextMenuStrip.Show(loGrid, Point.Empty)
            Assert.True(loGrid.ContextMenuStrip.Visible)
            loGrid.ContextMenuStrip.Close()
            loWorkspace.CloseProject()
        End Using
    End Sub

End Class
