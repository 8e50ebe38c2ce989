' Shows semivariogram results for all sublots: two optional category grids (summary and TSI), plus
' a details table and chart inside ucResults. UpdateData builds the tables from the results and
' target, binds them, and draws or clears the chart; ClearData unbinds and disposes them. A row
' change in the details table sets SelectedSublotKey. Setting that key selects the matching row
' and raises SelectedSublotChanged, so selection works in both directions. LoadingData is set for
' the length of UpdateData, so row changes caused by rebinding and sorting clear the key instead
' of selecting a sublot.
Partial Friend NotInheritable Class AnalysisAllSublotsTransverseSVG

    Friend Event SelectedSublotChanged( _
    ByVal asSublotKey As String)

    Private Sub AnalysisSVGAllSublots_Resize( _
    ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles MyBase.Resize

        ' Makes ucResults fill the rest of the control, with a 3-pixel margin on the right and
        ' bottom.
        Me.ucResults.Size = New Size(Me.Width - Me.ucResults.Left - 3, Me.Height - ucResults.Top - 3)
    End Sub

    Private Sub ucResults_TableRowChanged( _
    ByVal aiRow As Integer) Handles ucResults.TableRowChanged

        ' Row 0 and below are not data rows; the setter also scans from row 1.
        If aiRow <= 0 OrElse Me.LoadingData Then
            SelectedSublotKey = String.Empty
        Else
            'find sublotkey
            SelectedSublotKey = DirectCast(ucResults.Table.Item(aiRow, "SublotKey"), String)

        End If
    End Sub
    Friend Sub New()

        MyBase.New()

        InitializeComponent()
        Me.grdSummary.InitializeStyles(False)
        Me.grdTsi.InitializeStyles(False)
        ' Starts with both flags true; UpdateData calls Initialize again with the first flag taken
        ' from aoTarget.IsActive.
        Me.ucResults.Initialize(True, True)
        ucResults.Chart.AllowDataCopy = False
        ucResults.Table.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row

        Me.DetailsTable = New DataTable
    End Sub
    Friend Overrides Sub ClearData()

        ' Each grid is unbound before its table is disposed, so no grid keeps a disposed source.
        Me.grdSummary.DataSource = Nothing


        If Not Me.SummaryTable Is Nothing Then
            SummaryTable.Dispose()
            SummaryTable = Nothing
        End If

        Me.grdTsi.DataSource = Nothing
        If Not TsiTable Is Nothing Then
            TsiTable.Dispose()
            TsiTable = Nothing
        End If
        Me.ucResults.Clear()
        If Not Me.DetailsTable Is Nothing Then
            DetailsTable.Dispose()

        End If

        Me.SublotResults = Nothing

    End Sub

    ''' <summary>
    ''' True only while UpdateData rebinds the details table.
    ''' </summary>
    Private Property LoadingData As Boolean
    Private Property TsiTable As DataTable
    Private Property SummaryTable As DataTable
    Private Property DetailsTable As DataTable

    Private Property SublotResults As Common.AnalysisResultsCollection

    Friend Sub UpdateData(ByVal aoSublotResults As Common.AnalysisResultsCollection, _
     ByVal aoSublotLength As LORDATIX.Properties.TGSingle, _
     ByVal aoTarget As Common.SpecTargetSemivariogram)

        Me.SublotResults = aoSublotResults

        Me.LoadingData = True

        ' With an inactive target, both category grids are hidden and the chart is cleared instead
        ' of drawn.
        If aoTarget.IsActive Then

            Me.SummaryTable = Reports.Semivariogram.CategorySummaryToTable(Me.SublotResults, aoTarget)
            Me.grdSummary.Visible = True

            Me.grdSummary.Redraw = False
            Me.grdSummary.DataSource = Me.SummaryTable
            Me.grdSummary.UpdateColumnFormats()
            Me.grdSummary.AutoSizeRow(0)
            Me.grdSummary.AutoSizeCols()
            Me.grdSummary.AutoSizeBoth()
            Me.grdSummary.Redraw = True


            Me.TsiTable = Reports.Semivariogram.TsiCategorySummaryToTable(Me.SublotResults, aoTarget)
            Me.grdTsi.Visible = True

            Me.grdTsi.Redraw = False
            Me.grdTsi.DataSource = Me.TsiTable
            Me.grdTsi.UpdateColumnFormats()
            Me.grdTsi.AutoSizeRow(0)
            Me.grdTsi.AutoSizeCols()
            Me.grdTsi.AutoSizeBoth()
            Me.grdTsi.Redraw = True


            Me.ucResults.Initialize(True, True)
        Else
            Me.grdSummary.Visible = False
            Me.grdTsi.Visible = False
            Me.ucResults.Initialize(False, True)
        End If

        ' Unbinds the old details table before it is disposed and replaced.
        Me.ucResults.Table.DataSource = Nothing

        If Not Me.DetailsTable Is Nothing Then
            DetailsTable.Dispose()
        End If
        Me.DetailsTable = New DataTable
        ' Fills the supplied table in place rather than returning a new one.
        Norrilia.Reports.Semivariogram.AllSublotsToTableTransverse(Me.SublotResults, aoTarget, Me.DetailsTable, False)

        Me.ucResults.Table.Redraw = False
        Me.ucResults.Table.DataSource = Me.DetailsTable

        ' The column is hidden but stays bound, because selection in both directions reads it.
        Me.ucResults.Table.Cols("SublotKey").Visible = False
        Me.ucResults.Table.AutoSizeRow(0)
        Me.ucResults.Table.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.SingleColumn
        ' Ascending sort on column 0, applied after binding; the row changes this causes are
        ' ignored because LoadingData is true.
        Me.ucResults.Table.Sort(C1.Win.C1FlexGrid.SortFlags.Ascending, 0)
        Me.ucResults.Table.UpdateColumnFormats()
        Me.ucResults.Table.AutoSizeCols(10)
        Me.ucResults.Table.Redraw = True

        If aoTarget.IsActive Then
            Norrilia.Reports.Semivariogram.DrawTsi( _
              ucResults.Chart.Chart, aoSublotResults, aoSublotLength, aoTarget.TsiSpecification)
        Else
            If Not ucResults.Chart Is Nothing Then
                ucResults.Chart.Clear()
            End If
        End If
        Me.LoadingData = False
        ucResults.UpdateStrings()
    End Sub
    Private mSelectedSublotKey As String = String.Empty

    Friend Property SelectedSublotKey As String
        Set(value As String)
            ' Only a real change acts. Setting the same key raises no event, and VB compares
            ' Nothing equal to an empty string, so Nothing after empty does nothing.
            If mSelectedSublotKey <> value Then
                mSelectedSublotKey = value

                If String.IsNullOrEmpty(mSelectedSublotKey) Then
                    ' Row -1 clears the grid selection.
                    ucResults.Table.Row = -1
                Else
                    With ucResults.Table
                        ' Skips the scan if the current row already holds the key. Otherwise it
                        ' scans the data rows in order. If no row matches, the grid row is left as
                        ' it was, but the event is still raised.
                        If .Row <= 0 OrElse Me.SelectedSublotKey <> DirectCast(.Item(.Row, "SublotKey"), String) Then
                            For r As Integer = 1 To .Rows.Count - 1
                                If Me.SelectedSublotKey = DirectCast(.Item(r, "SublotKey"), String) Then
                                    ucResults.Table.Row = r
                                    Exit For
                                End If
                            Next
                        End If
                    End With
                End If
                RaiseEvent SelectedSublotChanged(Me.SelectedSublotKey)

            End If
        End Set
        Get
            Return mSelectedSublotKey
        End Get
    End Property
End Class
