' Shows the differential results for all sublots of a data group in three views: a summary grid, a
' details table inside ucResults, and a chart. UpdateData builds both tables from an
' AnalysisResultsCollection and draws the chart. The selected sublot is kept in step with the
' details table's current row in both directions: a row change sets SelectedSublotKey, setting the
' key moves the row, and after a sort the row is found again. Each real change of the key raises
' SelectedSublotChanged.
Imports LORDATIX.Properties
Imports Norrilia.Common
Imports Norrilia.Reports
Imports C1.Win.C1Chart
Imports C1.Win.C1FlexGrid

''' <summary>
''' This grid displays all of the differential results for all sublots in a data group.
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class ucAnalysisDifferentialAllLots
    Inherits IAnalysisContent
    ''' <summary>
    ''' Raised by the SelectedSublotKey setter only when the key actually changes, including a
    ''' change to an empty key.
    ''' </summary>
    Friend Event SelectedSublotChanged(ByVal asSublotKey As String)

    ''' <summary>
    ''' True while UpdateData rebinds and sorts the grids, so ucResults_TableRowChanged clears the
    ''' selection instead of taking a row's key.
    ''' </summary>
    Private Property LoadingData As Boolean
    Private Property SummaryTable As DataTable
    Private Property DetailsTable As DataTable
    Private Property SublotResults As AnalysisResultsCollection

    Private mSelectedSublotKey As String = String.Empty
    ''' <summary>
    ''' Assigning the current value does nothing. An empty or null key clears the current row. Any
    ''' other key is searched for in the SublotKey column; if no row matches, the row stays put, but
    ''' the key is still stored and the event still raised.
    ''' </summary>
    Friend Property SelectedSublotKey() As String
        Get
            Return mSelectedSublotKey
        End Get
        Set(value As String)
            If mSelectedSublotKey <> value Then
                mSelectedSublotKey = value

                If String.IsNullOrEmpty(mSelectedSublotKey) Then
                    ucResults.Table.Row = -1
                Else
                    With ucResults.Table
                        ' Row 0 is the header row, so the search runs when no data row is
                        ' current or the current one holds a different key.
                        If (.Row <= 0) OrElse (SelectedSublotKey <> CStr(.Item(.Row, "SublotKey"))) Then
                            ' Linear scan of the data rows. For example, if the key sits in row 3,
                            ' Row becomes 3. If moving the row re-enters this setter through
                            ' ucResults_TableRowChanged with the same key, the equality check
                            ' above makes that call a no-op.
                            For liLoop As Int32 = 1 To .Rows.Count - 1
                                If SelectedSublotKey = CStr(.Item(liLoop, "SublotKey")) Then
                                    ucResults.Table.Row = liLoop
                                    Exit For
                                End If
                            Next liLoop
                        End If
                    End With
                End If
                RaiseEvent SelectedSublotChanged(SelectedSublotKey)
            End If
        End Set
    End Property

    ''' <summary>
    ''' A sort reorders the rows, so the current row may no longer hold the selected sublot. This
    ''' finds that sublot's row again. The key is unchanged, so no event is raised.
    ''' </summary>
    Private Sub Table_AfterSort(sender As Object, e As C1.Win.C1FlexGrid.SortColEventArgs)
        If SelectedSublotKey.Length > 0 Then
            With ucResults.Table
                For liLoop As Int32 = 1 To .Rows.Count - 1
                    If SelectedSublotKey = CStr(.Item(liLoop, "SublotKey")) Then
                        ucResults.Table.Row = liLoop
                        Exit For
                    End If
                Next liLoop
            End With
        End If
    End Sub

    Private Sub ucAnalysisDifferentialSummary_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Stretches the results control to fill the rest of this control, leaving a 3-pixel margin
        ' on the right and bottom.
        ucResults.Size = New Size(Me.Width - ucResults.Left - 3, Me.Height - ucResults.Top - 3)
    End Sub

    Private Sub ucResults_TableRowChanged(aiRow As Integer) Handles ucResults.TableRowChanged
        ' Row 0 is the header row. Any non-data row, and every row change during loading, clears
        ' the selection.
        If (aiRow > 0) AndAlso (Not LoadingData) Then
            SelectedSublotKey = CStr(ucResults.Table(aiRow, "SublotKey"))
        Else
            SelectedSublotKey = String.Empty
        End If
    End Sub

    Friend Sub New()
        ' This call is necessary for the Form Designer.
        Me.InitializeComponent()

        ' Add custom code after the InitializeComponent() call here.
        Me.grdSummary.InitializeStyles(False)
        Me.ucResults.Initialize(True, True)
        ' Use this selection mode, so we won't highlight result rows in red.
        ucResults.Table.SelectionMode = SelectionModeEnum.Row
        ' Table belongs to ucResults, so its AfterSort event is wired here rather than with a
        ' Handles clause.
        AddHandler Me.ucResults.Table.AfterSort, AddressOf Table_AfterSort
    End Sub

    Friend Overrides Sub ClearData()
        grdSummary.DataSource = Nothing
        If SummaryTable IsNot Nothing Then
            SummaryTable.Dispose()
            SummaryTable = Nothing
        End If
        ucResults.Clear()

        DetailsTable?.Dispose()
        SublotResults = Nothing
    End Sub

    Friend Sub UpdateData(aoSublotResults As AnalysisResultsCollection, aoSublotLength As TGSingle, aoDifferentialCategories As SpecThresholdCollection, abPricingEnabled As Boolean)
        SublotResults = aoSublotResults
        LoadingData = True

        ' Populate summary grid.
        If SummaryTable IsNot Nothing Then SummaryTable.Dispose()
        SummaryTable = DifferentialReports.SummaryToTable(SublotResults, aoDifferentialCategories)
        grdSummary.BeginUpdate()
        grdSummary.DataSource = SummaryTable
        grdSummary.UpdateColumnFormats()
        grdSummary.AutoSizeCols()
        grdSummary.EndUpdate()


        ' Populate results grid.
        ucResults.Table.DataSource = Nothing
        ' The grid was unbound on the previous line, so the old table is not disposed while it is
        ' still bound.
        If DetailsTable IsNot Nothing Then DetailsTable.Dispose()
        DetailsTable = New DataTable()
        DifferentialReports.DetailsToTable(SublotResults, aoDifferentialCategories, abPricingEnabled, DetailsTable, False)

        ucResults.Table.BeginUpdate()
        ucResults.Table.DataSource = DetailsTable
        ' Key and SublotKey stay in the table for row lookups but are hidden from the user.
        ucResults.Table.Cols("Key").Visible = False
        ucResults.Table.Cols("SublotKey").Visible = False
        ucResults.Table.AutoSizeRow(0)
        ucResults.Table.AllowSorting = AllowSortingEnum.SingleColumn
        ' Opens in ascending StartDistance order; later user sorts go through Table_AfterSort.
        ucResults.Table.Sort(SortFlags.Ascending, ucResults.Table.Cols.IndexOf("StartDistance"))
        ucResults.Table.UpdateColumnFormats()
        ucResults.Table.AutoSizeCols(10)
        ucResults.Table.EndUpdate()

        ' Update chart.
        DifferentialReports.DrawDifferentials(ucResults.Chart.Chart, aoSublotResults, aoSublotLength, aoDifferentialCategories)

        ' Cleared only after binding and sorting, so the row changes those steps cause do not
        ' select a sublot.
        LoadingData = False

        ucResults.UpdateStrings()
    End Sub
End Class
