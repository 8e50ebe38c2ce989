' Shows the coverage results of one machine analysis as a summary grid, with an optional pair of
' pie charts. UpdateData is the entry point: it picks the analysis result set that has coverage,
' builds and binds the summary table through LoadTable, then draws the overall chart and the chart
' for the selected grid row. Each grid row is keyed by operation filter, and the row with an empty
' Key holds the totals; the copy menu items and the detail chart use that Key to tell the two
' kinds apart. While data is shown, the control listens to the project's filter groups, so
' renaming the displayed group reloads everything; ClearData drops that subscription and the
' table.
Imports System.ComponentModel
Imports System.Data
Imports System.Globalization
Imports C1.Win.C1FlexGrid
Imports LORDATIX.Collections
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Readers
Imports Norrilia.Reports
Imports Norrilia.WPFContent.TelemetryHelpers

Friend NotInheritable Class ucAnalysisCoverage
    Private Const csName As String = "ucAnalysisCoverage"
    ''' <summary>
    ''' False while the grid is being rebound, so row-change events raised by binding do not redraw
    ''' the detail chart.
    ''' </summary>
    Private Property Ready As Boolean
    Private Property SelectedAnalysisResults As AnalysisResults
    Private Property CurrentProject As Project
    Private Property CurrentMachineProject As MachineProject
    ''' <summary>
    ''' Grid column where the bin-area column group begins, or -1 when no separator line should be
    ''' painted; BinPercentStartIndex works the same way.
    ''' </summary>
    Private Property BinAreaStartIndex As Integer
    Private Property BinPercentStartIndex As Integer
    Private Property SummaryTable As DataTable
    Private Property FilterGroupName As String
    ''' <summary>
    ''' True only when the coverage is not AllPasses and the filter group has operation filters;
    ''' both chart methods do nothing while it is False.
    ''' </summary>
    Private Property AllowCharts As Boolean
    ''' <summary>
    ''' Kept so that property-change senders can be matched by reference to the group on screen.
    ''' </summary>
    Private Property DisplayedFilterGroup As FilterGroup

    Private Sub FilterGroupCollection_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only a change to the Name of the displayed group triggers a refresh; other properties
        ' and other groups are ignored.
        If e.PropertyName = NameOf(FilterGroup.Name) Then
            If SelectedAnalysisResults IsNot Nothing AndAlso sender Is DisplayedFilterGroup Then
                Dim loFilterGroup As FilterGroup = CType(sender, FilterGroup)
                FilterGroupName = loFilterGroup.Name
                ' The new name feeds the chart captions, so both charts are redrawn before the
                ' table is rebuilt.
                DrawSummaryChart()
                DrawDetailsChart()
                LoadTable()
            End If
        End If
    End Sub

    Private Sub ucAnalysisCoverage3_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Gives the grid's GrandTotal cell style an orange background.
        grdSummary.Styles(CellStyleEnum.GrandTotal).BackColor = Color.Orange

        mnuGridCopy.Text = Strings.GridCopy
        mnuGridCopyDataOnly.Text = Strings.GridCopyDataOnly
        mnuGridCopyNoHeaders.Text = Strings.GridCopyNoHeaders
        mnuGridCopyNoSummary.Text = Strings.GridCopyNoSummary
        mnuGridCopySummaryNoHeaders.Text = Strings.GridCopySummaryOnly
        mnuGridCopySummary.Text = Strings.GridCopySummary
    End Sub

    Private Sub grdSummary_Paint(sender As Object, e As PaintEventArgs) Handles grdSummary.Paint
        ' Draws a vertical black separator just left of each bin column group, from the top of row
        ' 0 to the bottom of the last row, shifted by the horizontal scroll position.
        If BinAreaStartIndex <> -1 Then e.Graphics.DrawLine(Pens.Black, grdSummary.Cols(BinAreaStartIndex).Left - 1 + grdSummary.ScrollPosition.X, grdSummary.Rows(0).Top, grdSummary.Cols(BinAreaStartIndex).Left - 1 + grdSummary.ScrollPosition.X, grdSummary.Rows(grdSummary.LastRow).Bottom)
        If BinPercentStartIndex <> -1 Then e.Graphics.DrawLine(Pens.Black, grdSummary.Cols(BinPercentStartIndex).Left - 1 + grdSummary.ScrollPosition.X, grdSummary.Rows(0).Top, grdSummary.Cols(BinPercentStartIndex).Left - 1 + grdSummary.ScrollPosition.X, grdSummary.Rows(grdSummary.LastRow).Bottom)
    End Sub

    Private Sub grdSummary_RowColChange(sender As Object, e As EventArgs) Handles grdSummary.RowColChange
        ' Static, so the last handled row survives between events; moving to another column in the
        ' same row leaves the charts untouched.
        Static lnCurrentRow As Integer = -1
        If Ready AndAlso lnCurrentRow <> grdSummary.Row Then
            ' The last grid row holds the totals and has no operation filter, so the detail chart
            ' is emptied instead of drawn.
            If grdSummary.Row = grdSummary.LastRow Then
                chartDetails.Clear(String.Empty)
            Else
                DrawDetailsChart()
            End If
            lnCurrentRow = grdSummary.Row
        End If
    End Sub

    Private Sub mnuGrid_DropDownOpening(sender As Object, e As EventArgs) Handles mnuGrid.Opening
        ' A table with a single row holds only the totals row, so the options that copy the
        ' per-filter rows are hidden.
        If SummaryTable Is Nothing OrElse SummaryTable.Rows.Count = 1 Then
            mnuGridCopyNoSummary.Visible = False
            mnuGridCopyDataOnly.Visible = False
        Else
            mnuGridCopyNoSummary.Visible = True
            mnuGridCopyDataOnly.Visible = True
        End If
    End Sub

    Private Sub mnuGridCopy_Click(sender As Object, e As EventArgs) Handles mnuGridCopy.Click
        Using activity = WPFContent.TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(mnuGridCopy_Click)}")
            grdSummary.CopyToClipboard(True)
        End Using
    End Sub

    Private Sub mnuGridCopyDataOnly_Click(sender As Object, e As EventArgs) Handles mnuGridCopyDataOnly.Click
        Using activity = WPFContent.TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(mnuGridCopyDataOnly_Click)}")
            ' Keeps only rows with a non-empty Key, which are the per-operation-filter rows, and
            ' leaves out the totals row.
            Using loDataView As New DataView(SummaryTable, "Key <> ''", String.Empty, DataViewRowState.CurrentRows)
                grdSummary.CopyToClipboard(False, loDataView)
            End Using
        End Using
    End Sub

    Private Sub mnuGridCopyNoHeaders_Click(sender As Object, e As EventArgs) Handles mnuGridCopyNoHeaders.Click
        Using activity = WPFContent.TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(mnuGridCopyNoHeaders_Click)}")
            grdSummary.CopyToClipboard(False)
        End Using
    End Sub

    Private Sub mnuGridCopyNoSummary_Click(sender As Object, e As EventArgs) Handles mnuGridCopyNoSummary.Click
        Using activity = WPFContent.TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(mnuGridCopyNoSummary_Click)}")
            Using loDataView As DataView = New DataView(SummaryTable, "Key <> ''", String.Empty, DataViewRowState.CurrentRows)
                grdSummary.CopyToClipboard(True, loDataView)
            End Using
        End Using
    End Sub

    Private Sub mnuGridCopySummary_Click(sender As Object, e As EventArgs) Handles mnuGridCopySummary.Click
        Using activity = WPFContent.TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(mnuGridCopySummary_Click)}")
            ' Keeps only the rows whose Key is empty, which is the totals row.
            Using loDataView As DataView = New DataView(SummaryTable, "Key = ''", String.Empty, DataViewRowState.CurrentRows)
                grdSummary.CopyToClipboard(True, loDataView)
            End Using
        End Using
    End Sub

    Private Sub mnuGridCopySummaryNoHeaders_Click(sender As Object, e As EventArgs) Handles mnuGridCopySummaryNoHeaders.Click
        Using activity = WPFContent.TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(mnuGridCopySummaryNoHeaders_Click)}")
            Using loDataView As DataView = New DataView(SummaryTable, "Key = ''", String.Empty, DataViewRowState.CurrentRows)
                grdSummary.CopyToClipboard(False, loDataView)
            End Using
        End Using
    End Sub

    Friend Overrides Sub ClearData()
        BinAreaStartIndex = -1
        BinPercentStartIndex = -1
        ' The grid is unbound before the table is disposed, so it does not keep displaying a
        ' disposed source.
        grdSummary.DataSource = Nothing
        If SummaryTable IsNot Nothing Then SummaryTable.Dispose()
        SelectedAnalysisResults = Nothing
        If CurrentProject IsNot Nothing Then
            ' Unsubscribing here stops a cleared control from reloading when a group is renamed.
            RemoveHandler CurrentProject.FilterLibrary.Groups.PropertyChanged, AddressOf FilterGroupCollection_PropertyChanged
            CurrentProject = Nothing
        End If
    End Sub

    Friend Sub UpdateData(aoProject As Project, aoMachine As MachineProject, aoAnalysis As MachineAnalysis)
        CurrentProject = aoProject
        CurrentMachineProject = aoMachine

        Dim loFilterGroup As FilterGroup = CurrentProject.FilterLibrary.GetFilterGroup(aoAnalysis.SourceFilterGroupKey)
        FilterGroupName = loFilterGroup.Name
        DisplayedFilterGroup = loFilterGroup
        ' SingleOrDefault returns Nothing when no result has coverage and throws when more than
        ' one does.
        SelectedAnalysisResults = aoAnalysis.OverallResults.SingleOrDefault(Function(aoItem) aoItem.Coverage.Count <> 0)
        ' The handler is removed before the early return and added again at the end, so repeated
        ' calls leave at most one subscription, and an empty result leaves none.
        RemoveHandler CurrentProject.FilterLibrary.Groups.PropertyChanged, AddressOf FilterGroupCollection_PropertyChanged

        ' With no coverage the table is not loaded and the grid is emptied.
        If SelectedAnalysisResults Is Nothing Then
            Ready = False
            AllowCharts = False
            BinAreaStartIndex = -1
            BinPercentStartIndex = -1
            grdSummary.DataSource = Nothing
            pnlCharts.Visible = False
            Return
        End If

        LoadTable()
        ' IndexOf gives the column position in the table; adding 1 maps it past the grid's fixed
        ' column, so BinArea0 at table column 5 becomes grid column 6.
        BinAreaStartIndex = 1 + SummaryTable.Columns.IndexOf("BinArea0")
        BinPercentStartIndex = 1 + SummaryTable.Columns.IndexOf("BinPercent0")

        ' For example, non-AllPasses coverage with two operation filter keys enables the charts,
        ' while AllPasses coverage or zero keys hides the chart panel.
        AllowCharts = (SelectedAnalysisResults.CoverageType <> eCoverageType.AllPasses) AndAlso loFilterGroup.OperationFilterKeys.Length > 0

        pnlCharts.Visible = AllowCharts
        DrawSummaryChart()
        DrawDetailsChart()

        AddHandler CurrentProject.FilterLibrary.Groups.PropertyChanged, AddressOf FilterGroupCollection_PropertyChanged
    End Sub

    Private Sub LoadTable()
        If SummaryTable IsNot Nothing Then SummaryTable.Dispose()
        ' The previous table is disposed and a new one is built from the selected coverage and the
        ' project's operation filters.
        SummaryTable = CoverageReports.CreateSummaryTable(SelectedAnalysisResults.Coverage, CurrentProject.FilterLibrary.OperationFilters, True, True, False)
        ' Clearing Ready while rebinding keeps grdSummary_RowColChange from drawing against a
        ' half-bound grid.
        Ready = False
        grdSummary.DataSource = SummaryTable
        ' The Key column is hidden but kept in the table, because DrawDetailsChart and the copy
        ' filters read it.
        grdSummary.Cols("Key").Visible = False
        grdSummary.UpdateColumnFormats()
        grdSummary.AutoSizeCols()
        grdSummary.AutoSizeRow(0)
        Ready = True
    End Sub

    Private Sub DrawDetailsChart()
        If AllowCharts Then
            ' Reads the hidden Key of the current row; an empty value marks the totals row.
            Dim lsOperationFilterKey As String = CStr(grdSummary.GetData(grdSummary.Row, "Key"))
            If String.IsNullOrEmpty(lsOperationFilterKey) Then
                chartDetails.Clear(String.Empty)
            Else
                ' Builds a two-line caption from the filter group name and the display name of the
                ' row's operation filter.
                Dim lsDesc As String = String.Format(CultureInfo.CurrentCulture, Strings.FilterCombination & ": {0}" & vbCrLf & Strings.OperationFilter & ":{1}", FilterGroupName, CurrentProject.FilterLibrary.OperationFilters.Item(lsOperationFilterKey).Name.GetValue())
                CoverageReports.DrawPieChart(chartDetails.Chart, SelectedAnalysisResults.Coverage.Item(lsOperationFilterKey), CurrentMachineProject.DataLegends.ItemByType(eDataSource.PassCount), lsDesc)
            End If
        End If
    End Sub

    Private Sub DrawSummaryChart()
        If AllowCharts Then
            Dim lsDesc As String = String.Format(CultureInfo.CurrentCulture, Strings.FilterCombination & ": {0}" & vbCrLf & Strings.OverallResults, FilterGroupName)
            ' The overall coverage is stored under the empty key, the same key the totals row
            ' carries in the grid.
            CoverageReports.DrawPieChart(chartSummary.Chart, SelectedAnalysisResults.Coverage.Item(String.Empty), CurrentMachineProject.DataLegends.ItemByType(eDataSource.PassCount), lsDesc)
        End If
    End Sub
End Class
