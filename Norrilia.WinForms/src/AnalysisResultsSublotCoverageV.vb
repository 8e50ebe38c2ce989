' Shows sublot coverage results as a summary grid, a coverage chart and a hosted WPF map, all fed
' from the view model passed to UpdateData. UpdateData rebinds the grid, redraws the chart and
' selects the first data row while the status flag is cleared. Picking a grid row sets
' SelectedSublotKey, which forwards the key to the view model. Show draws the map through the view
' model, so it expects UpdateData to have run.
Imports System.Diagnostics.CodeAnalysis
Imports System.Windows
Imports Norrilia.Common
Imports Norrilia.Reports
Imports Norrilia.WPFContent
Imports LORDATIX.UI.Win

Friend NotInheritable Class AnalysisResultsSublotCoverageV
    Inherits IAnalysisContent

    ''' <summary>
    ''' Ready is false while UpdateData rebinds the grid, so grd_RowColChange ignores row changes
    ''' made by the code.
    ''' </summary>
    Private ReadOnly _moStatus As New LORDATIX.Status
    Private ReadOnly Property moStatus As LORDATIX.Status
        Get
            Return _moStatus
        End Get
    End Property
#Region "WPF"
    Private Property MapV As MapParentV
    Private Property ViewModel As AnalysisSublotsCoverageVM
#End Region
    Public Sub New()
        Me.InitializeComponent()

        MapV = New MapParentV
        hostMap.Child = MapV

        Me.ucResults.Initialize(True, True)
        Me.ucResults.Chart.AllowDataCopy = False
        Me.ucResults.Table.AllowCopy = True
        Me.ucResults.Table.AllowEditing = False
        Me.ucResults.Table.Cols.Count = 0
        Me.ucResults.Table.Rows.Count = 1
        Me.ucResults.Table.Rows.Fixed = 1
        ucResults.Table.InitializeStyles(False)
        AddHandler ucResults.Table.RowColChange, AddressOf grd_RowColChange
    End Sub

    Friend Sub UpdateData(ByVal aoViewModel As AnalysisSublotsCoverageVM)
        moStatus.Ready = False
        ' The map's data context is reassigned only when a different view model arrives.
        If Not ViewModel Is aoViewModel Then
            ViewModel = aoViewModel
            MapV.DataContext = ViewModel.MapVM
        End If
#Region "Data Grid"
        ucResults.Table.Redraw = False
        ucResults.Table.DataSource = Nothing
        ' Clearing DataSource first makes the grid rebind even when the same table is passed
        ' again.
        ucResults.Table.DataSource = ViewModel.SummaryTable
        ucResults.Table.AutoSizeRow(0)
        ' These columns stay bound because SelectedSublotKey reads SublotKey from the grid, but
        ' users do not see them.
        ucResults.Table.Cols("SublotKey").Visible = False
        ucResults.Table.Cols("SublotMidpoint").Visible = False
        ucResults.Table.UpdateColumnFormats()
        ucResults.Table.AutoSizeCols()
        ucResults.Table.Redraw = True
#End Region
#Region "Chart"
        Dim dataSpec As DataSpec = Nothing
        ' With no spec for the measurement, dataSpec stays Nothing and the chart gets no
        ' thresholds.
        ViewModel.CurrentMachineProject.AnalysisSettings.Specification.TryGetValue(ViewModel.Measurement, dataSpec)
        SublotReports.DrawCoverage(Me.ucResults.Chart.Chart, ViewModel.SublotResults, ViewModel.CurrentMachineProject.AnalysisSettings.SublotLength, If(dataSpec Is Nothing, Nothing, dataSpec.CoverageThresholds))
#End Region
        ' Row 0 is the fixed header, so row 1 is the first data row.
        If ucResults.Table.Rows.Count > 1 Then
            ucResults.Table.Row = 1
        End If
        Me.ucResults.UpdateStrings()
        moStatus.Ready = True
    End Sub

    Private Sub DrawMap()
        ViewModel.CreateMapShapes()
    End Sub

    Friend Overrides Sub ClearData()
        MapV.DataContext = Nothing
        ' Going through the setter also sends the empty key to the view model.
        Me.SelectedSublotKey = String.Empty
    End Sub


    Friend Overrides Sub Hide()
        If Visible Then
            Visible = False
            MapV.HideProviders()
        End If
    End Sub

    Friend Overrides Sub Show()
        Visible = True
        MapV.ShowProviders()
        DrawMap()
    End Sub

    Private mSelectedSublotKey As String = String.Empty
    Friend Property SelectedSublotKey() As String
        Get
            Return mSelectedSublotKey
        End Get
        Set(ByVal Value As String)
            ' Setting .Row below raises RowColChange, which sets this property again with the same
            ' key, and this return ends that round trip.
            If mSelectedSublotKey = Value Then Return
            mSelectedSublotKey = Value
            With Me.ucResults.Table
                ' If no data row matches, the grid row stays put but the key is still stored and
                ' sent on.
                If .Row > 0 AndAlso SelectedSublotKey <> CStr(.Item(.Row, "SublotKey")) Then
                    For i As Integer = 1 To .Rows.Count - 1
                        If SelectedSublotKey = CStr(.Item(i, "SublotKey")) Then
                            .Row = i
                            Exit For
                        End If
                    Next
                End If
            End With
            ViewModel.CurrentSublotKey = Value
        End Set
    End Property

    Private Sub grd_RowColChange(ByVal sender As Object, ByVal e As EventArgs)
        If Not moStatus.Ready Then Exit Sub
        With Me.ucResults.Table
            ' Row 0 is the header, so no data row is selected and the key is cleared.
            If .Row > 0 Then
                SelectedSublotKey = CStr(.Item(.Row, "SublotKey"))
            Else
                SelectedSublotKey = String.Empty
            End If
        End With
    End Sub

End Class
