' Hosts a chart and a grid in one content panel and lets the user switch between them with two
' toolbar buttons. Initialize creates or disposes each view according to its flags. It shows the
' switcher toolbar only when both views are enabled, picks a default view on its first call, and
' applies it through SetView. SetView checks the matching button, moves the chart's own toolbar
' into the results toolbar panel or removes controls tagged "chart", sets padding and brings the
' chosen control to the front. Clear empties the grid and strips the toolbar, and grid selection
' changes are passed on through TableRowChanged.
Imports Norrilia.Common
Imports Norrilia.Languages
Imports LORDATIX.UI.Win
Imports LORDATIX.Common

Friend NotInheritable Class ResultsSwitcher
    Private Const csName As String = "ResultsSwitcher"

    ''' <summary>
    ''' Raised with the grid's current row index each time the grid's row or column selection
    ''' changes.
    ''' </summary>
    Friend Event TableRowChanged(ByVal aiRow As Integer)

#Region "Класс"

    Private moTable As GridEx
    Friend Property Table() As GridEx
        Get
            Return moTable
        End Get
        Private Set(ByVal value As GridEx)
            moTable = value
        End Set
    End Property

    Private moChart As ucChartC1
    Friend Property Chart() As ucChartC1
        Get
            Return moChart
        End Get
        Private Set(ByVal value As ucChartC1)
            moChart = value
        End Set
    End Property

    ''' <summary>
    ''' Reading reports whether a chart exists. Setting True creates one docked to fill the content
    ''' panel, but only if none exists yet. Setting False disposes the chart, and either way the
    ''' chart button is shown or hidden.
    ''' </summary>
    Private Property AllowChart() As Boolean
        Get
            Return Chart IsNot Nothing
        End Get
        Set(ByVal value As Boolean)
            tsbChart.Visible = value
            If value Then
                If Chart Is Nothing Then
                    Chart = New ucChartC1
                    Chart.Dock = DockStyle.Fill
                    pnlContent.Controls.Add(Chart)
                End If
            Else
                If Chart IsNot Nothing Then
                    Chart.Dispose()
                    Chart = Nothing
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Works like AllowChart for the grid, which starts read-only with copying allowed, no columns
    ''' and one fixed header row. Its RowColChange handler is attached when the grid is created and
    ''' detached before it is disposed.
    ''' </summary>
    Private Property AllowTable() As Boolean
        Get
            Return Table IsNot Nothing
        End Get
        Set(ByVal value As Boolean)
            tsbTable.Visible = value
            If value Then
                If moTable Is Nothing Then
                    Table = New GridEx
                    Table.AllowCopy = True
                    Table.AllowEditing = False
                    Table.BindingContext = New BindingContext()
                    Table.Cols.Count = 0
                    Table.Dock = DockStyle.Fill
                    Table.Rows.Count = 1
                    Table.Rows.Fixed = 1
                    Table.InitializeStyles(False)
                    Table.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.None

                    pnlContent.Controls.Add(Table)

                    AddHandler Table.RowColChange, AddressOf Table_RowColChange
                End If
            Else
                If moTable IsNot Nothing Then
                    RemoveHandler Table.RowColChange, AddressOf Table_RowColChange
                    moTable.Dispose()
                    moTable = Nothing
                End If
            End If
        End Set
    End Property

#End Region

#Region "Переключение"

    Private Enum eView
        Undefined
        Chart
        Table
    End Enum
    ''' <summary>
    ''' Stays Undefined until the first Initialize call, so later Initialize calls keep the view the
    ''' user last chose.
    ''' </summary>
    Private _View As eView
    Private Property View() As eView
        Get
            Return _View
        End Get
        Set(ByVal value As eView)
            _View = value
        End Set
    End Property

    ''' <summary>
    ''' A click on an already checked button does nothing, so SetView runs only when the view
    ''' actually changes.
    ''' </summary>
    Private Sub tsbChart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbChart.Click
        If Not tsbChart.Checked Then
            SetView(eView.Chart)
        End If
    End Sub
    Private Sub tsbTable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbTable.Click
        If Not tsbTable.Checked Then
            SetView(eView.Table)
        End If
    End Sub

    Private Sub Table_RowColChange(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent TableRowChanged(moTable.Row)
    End Sub

#End Region

    ''' <summary>
    ''' Controls tagged "switcher" stay; every other toolbar control, such as a joined chart
    ''' toolbar, is removed. The loop runs backwards so removals don't shift the indexes still to be
    ''' visited.
    ''' </summary>
    Friend Sub Clear()
        If Table IsNot Nothing Then
            Table.DataSource = Nothing
        End If
        For I As Integer = tspResults.Controls.Count - 1 To 0 Step -1
            If Not CStr(tspResults.Controls(I).Tag) = "switcher" Then
                tspResults.Controls.RemoveAt(I)
            End If
        Next
    End Sub

    Friend Sub Initialize(ByVal abAllowChart As Boolean, ByVal abAllowTable As Boolean)
        AllowChart = abAllowChart
        AllowTable = abAllowTable
        'показываем переключался только есди включено два варианта отовразения
        Dim liCount As Int32
        If AllowChart Then liCount += 1
        If AllowTable Then liCount += 1
        If liCount > 1 Then

            tsbChart.Visible = AllowChart
            tsbTable.Visible = AllowTable
            tsbSepViewSwitcher.Visible = True
            tspResults.Visible = True

            ' The join is skipped when the switcher is already present, so repeated Initialize
            ' calls never add it twice.
            If Not tspResults.Controls.Contains(tsSwitcher) Then
                tspResults.Join(tsSwitcher)
            End If
        Else
            tsbChart.Visible = False
            tsbTable.Visible = False
            tsbSepViewSwitcher.Visible = False
            tspResults.Visible = False
            tspResults.Controls.Remove(tsSwitcher)
        End If

        ' The chart wins as the default. If neither view is allowed, View stays Undefined and
        ' SetView matches no case, so it only refreshes the toolbar.
        If View = eView.Undefined Then
            If AllowChart Then
                View = eView.Chart
            ElseIf AllowTable Then
                View = eView.Table
            End If
        End If
        SetView(View)
    End Sub

    Private Sub SetView(ByVal aiView As eView)
        View = aiView
        Select Case View
            Case eView.Chart

                tsbChart.Checked = True
                tsbTable.Checked = False

                If moChart IsNot Nothing Then
                    If tspResults.Controls.Contains(tsSwitcher) Then
                        ' When the switcher is shown, the chart toolbar is placed directly to its
                        ' right in the first row; otherwise it is joined at the panel's default
                        ' position.
                        tspResults.Join(moChart.tsChart, tsSwitcher.Right, 0)
                    Else
                        tspResults.Join(moChart.tsChart)
                    End If
                    Chart.BringToFront()
                End If

                pnlContent.Padding = New Padding(0)
            Case eView.Table

                tsbChart.Checked = False
                tsbTable.Checked = True
                ' Controls tagged "chart" are removed in reverse order so the indexes stay valid.
                For I As Integer = tspResults.Controls.Count - 1 To 0 Step -1
                    If CStr(tspResults.Controls(I).Tag) = "chart" Then tspResults.Controls.RemoveAt(I)
                Next

                ' Leaves a one-pixel margin on the left, right and bottom of the grid; chart view
                ' resets this to zero.
                pnlContent.Padding = New Padding(1, 0, 1, 1)

                If Table IsNot Nothing Then
                    Table.BringToFront()
                End If
        End Select
        pnlToolbar.Refresh()
    End Sub

    ''' <summary>
    ''' Reapplies the localized button captions.
    ''' </summary>
    Friend Sub UpdateStrings()
        tsbChart.Text = Strings.Chart
        tsbTable.Text = Strings.Table
    End Sub

End Class
