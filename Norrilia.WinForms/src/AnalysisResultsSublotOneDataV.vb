' Shows one data set's sublot analysis results on tabs: acceptance, mean and distribution views, a
' semivariogram and a differential view, with a map page hosted from WPF. UpdateData reads
' everything from the view model, redraws the charts, rebinds the grid and shows or hides tabs
' depending on what the data contains. SelectedSublotKey is the shared selection: the grid and
' both child controls write it, and its setter passes it back to the grid, the children and the
' view model. Show and Hide switch the map providers on and off, and ClearData empties every view.
' UpdateData must run before Show or any selection change, because those paths use ViewModel.
Imports System.Windows.Controls
Imports System.Windows.Forms.Integration
Imports LORDATIX
Imports LORDATIX.Properties
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Reports
Imports Norrilia.WPFContent

Friend NotInheritable Class AnalysisResultsSublotOneDataV
    Inherits IAnalysisContent


    ''' <summary>
    ''' Objeto de bloqueo
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly Property moStatus As New Status()

    Private Property MapV As MapParentV

    Private Property ViewModel As AnalysisSublotsOneDataVM

    Private mSelectedSublotKey As String = String.Empty

    Friend Property SelectedSublotKey As String
        Get
            Return mSelectedSublotKey
        End Get
        Set(value As String)
            ' Nothing happens when the key is unchanged, so a child control echoing the same key
            ' back through SelectedSublotChanged does not start another round of updates.
            If mSelectedSublotKey <> value Then
                mSelectedSublotKey = value
                If Not String.IsNullOrEmpty(value) Then
                    With grdDistribution
                        ' The grid is searched only when its current row holds a different key.
                        ' The search starts at 1 because row 0 is the fixed header row, and the
                        ' first matching row wins.
                        If .Row > 0 AndAlso SelectedSublotKey <> DirectCast(.Item(.Row, "SublotKey"), String) Then
                            For liRow As Integer = 1 To .Rows.Count - 1
                                If SelectedSublotKey = DirectCast(.Item(liRow, "SublotKey"), String) Then
                                    .Row = liRow
                                    Exit For
                                End If
                            Next
                        End If
                    End With
                End If
                ' The children and the view model also receive an empty key, which clears their
                ' selection.
                ucDifferential.SelectedSublotKey = SelectedSublotKey
                ucSemivariogram.SelectedSublotKey = SelectedSublotKey
                ViewModel.CurrentSublotKey = value
            End If
        End Set
    End Property

    Private Sub chartMean_DataForExport(ByRef aoTable As DataTable) Handles chartMean.DataForExport
        aoTable = Norrilia.Reports.SublotReports.SummaryTableForChart(ViewModel.CurrentMachineProject.AnalysisSettings,
                                                                  ViewModel.OperationSublots.Definitions,
                                                                  ViewModel.SelectedResults,
                                                                  False)
    End Sub

    Private Sub chartAcceptance_DataForExport(ByRef aoTable As DataTable) Handles chartAcceptance.DataForExport
        aoTable = Norrilia.Reports.SublotReports.AcceptanceToTable(ViewModel.CurrentMachineProject.AnalysisSettings,
                                                                     ViewModel.OperationSublots.Definitions,
                                                                     ViewModel.SelectedResults,
                                                                     False)
    End Sub

    Private Sub grd_RowColChange(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' With no data row selected, or no columns bound, the selection becomes an empty key
        ' instead of a header cell.
        If grdDistribution.Row > 0 AndAlso grdDistribution.Cols.Count > 1 Then
            'Mirar si cambio la fila seleccionada/activa y si cambia, avisar a las pestanas que tienen fila seleccionada
            SelectedSublotKey = grdDistribution.Item(grdDistribution.Row, 0)
        Else
            SelectedSublotKey = String.Empty
        End If
    End Sub

    Private Sub Child_SelectedSublotChanged(asSublotKey As String)
        SelectedSublotKey = asSublotKey
    End Sub

    Sub New()

        ' Llamada necesaria para el Diseñador.
        InitializeComponent()

        ' The map view is created once and kept for the life of the control. UpdateData only swaps
        ' its DataContext.
        MapV = New MapParentV()
        Me.hostMap.Child = MapV
        '
        ' Inicializaciones específicas
        '
        grdDistribution.AllowCopy = True
        grdDistribution.AllowEditing = False
        ' The grid starts with only the fixed header row. Its columns come from the bound
        ' SummaryTable in UpdateData.
        grdDistribution.Cols.Count = 0
        grdDistribution.Rows.Count = 1
        grdDistribution.Rows.Fixed = 1
        grdDistribution.InitializeStyles(False)


        Me.tbpAcceptance.Text = Norrilia.Languages.Strings.AcceptanceStatus
        Me.tbpDistribution.Text = Norrilia.Languages.Strings.Distribution
        Me.tbpSVG.Text = Norrilia.Languages.Strings.ThermalSegregationIndex
        Me.tbpMean.Text = Norrilia.Languages.Strings.Mean
        Me.tbpDifferential.Text = Norrilia.Languages.Strings.Differential
        ' These handlers are attached after the designer setup, so the grid changes made above
        ' cannot reach the selection logic.
        AddHandler grdDistribution.RowColChange, AddressOf grd_RowColChange
        AddHandler ucDifferential.SelectedSublotChanged, AddressOf Child_SelectedSublotChanged
        AddHandler ucSemivariogram.SelectedSublotChanged, AddressOf Child_SelectedSublotChanged
    End Sub


    Friend Sub UpdateData(ByVal aoViewModel As AnalysisSublotsOneDataVM)

        moStatus.Ready = False

        ' The map's DataContext is replaced only when a different view model instance arrives.
        ' Calling again with the same instance redraws the other views without rebinding the map.
        If ViewModel IsNot aoViewModel Then
            ViewModel = aoViewModel
            'Actualizar el viewmodel del mapa
            MapV.DataContext = ViewModel.MapVM
        End If

        Dim loTarget = ViewModel.SpecTarget
        ' The acceptance tab appears only when a spec target exists and its overall target is
        ' active. The chart uses that target percentage.
        If loTarget IsNot Nothing AndAlso loTarget.Overall.IsActive Then
            tbpAcceptance.PageVisible = True
            Norrilia.Reports.SublotReports.DrawAcceptance(ViewModel.CurrentMachineProject.AnalysisSettings, ViewModel.OperationSublots.Definitions,
                                                      ViewModel.SelectedResults, loTarget.Overall.TargetPercentage.GetValue(),
                                                      chartAcceptance.Chart)
        Else
            chartAcceptance.Clear()
            tbpAcceptance.PageVisible = False
        End If

        ' The differential tab appears if at least one selected result has differentials.
        If ViewModel.SelectedResults.Any(Function(item) item.Differentials IsNot Nothing) Then
            Dim loSpecTemperature As DataSpecTemperature = Nothing
            ' If TryGetValue finds no spec for the measurement, loSpecTemperature stays Nothing,
            ' and the null-conditional calls pass Nothing for the thresholds and the pricing flag.
            aoViewModel.CurrentMachineProject.AnalysisSettings.
                        Specification.TryGetValue(aoViewModel.Measurement, loSpecTemperature)
            'Actualizar el acerado diferencial comparativo
            ucDifferential.UpdateData(ViewModel.SelectedResults,
                                      aoViewModel.CurrentMachineProject.AnalysisSettings.SublotLength, loSpecTemperature?.DifferentialThresholds,
                                      loSpecTemperature?.DifferentialPricing.IsEnabled.GetValue())
            tbpDifferential.PageVisible = True
        Else
            ucDifferential.ClearData()
            tbpDifferential.PageVisible = False
        End If


        If ViewModel.CurrentMachineProject.AnalysisSettings.IncludeSVG.GetValue() Then
            ' The semivariogram needs the spec target to be a temperature spec, since its
            ' Semivariogram settings come from there.
            Dim loSpecTemperature = TryCast(ViewModel.SpecTarget, DataSpecTemperature)
            If loSpecTemperature Is Nothing Then
                tbpSVG.PageVisible = False
            Else
                ucSemivariogram.UpdateData(ViewModel.SelectedResults, ViewModel.CurrentMachineProject.AnalysisSettings.SublotLength, loSpecTemperature.Semivariogram)
                tbpSVG.PageVisible = True
            End If
        Else
            tbpSVG.PageVisible = False
            ucSemivariogram.ClearData()
        End If

        'Dibuja el grafico
        Norrilia.Reports.SublotReports.DrawSummary4(ViewModel.CurrentMachineProject.AnalysisSettings,
                                                ViewModel.OperationSublots.Definitions,
                                                ViewModel.SelectedResults,
                                                chartMean.Chart, AddressOf MachineProject.MeasurementToString)

        ' Clearing DataSource first drops the old binding before the new summary table is attached
        ' inside BeginUpdate/EndUpdate.
        grdDistribution.DataSource = Nothing
        grdDistribution.BeginUpdate()
        grdDistribution.DataSource = ViewModel.SummaryTable
        grdDistribution.AutoSizeRow(0)
        ' SublotKey stays in the grid, hidden, because the SelectedSublotKey setter looks rows up
        ' by it.
        grdDistribution.Cols("SublotKey").Visible = False
        grdDistribution.UpdateColumnFormats()
        grdDistribution.AutoSizeCols()
        grdDistribution.EndUpdate()

        ' When data rows exist, the first one is made active, so a sublot starts out selected.
        If grdDistribution.Rows.Count > 1 Then
            grdDistribution.Row = 1
        End If

        moStatus.Ready = True

    End Sub

    Private Sub DrawMap()
        ' The view model builds the shapes, and the map view shows them through its DataContext.
        ViewModel.CreateMapShapes()
    End Sub

    Friend Overrides Sub ClearData()
        MapV.DataContext = Nothing
        chartAcceptance.Clear()
        chartMean.Clear()
        ucDifferential.ClearData()
        ucSemivariogram.ClearData()
        ' This goes through the property setter, so the grid, the children and the view model are
        ' told the selection is empty.
        SelectedSublotKey = String.Empty
    End Sub

    Friend Overrides Sub Hide()
        ' The check keeps HideProviders from running again when the control is already hidden.
        If Me.Visible Then
            Me.Visible = False
            MapV.HideProviders()
        End If
    End Sub

    Friend Overrides Sub Show()
        Me.Visible = True
        MapV.ShowProviders()
        ' The map shapes are rebuilt from the current view model every time the control is shown.
        DrawMap()
    End Sub

End Class
