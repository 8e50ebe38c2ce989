' Forwards requests to show or hide map providers to MapView, and adjusts each column the grid
' generates automatically from the view model's table metadata. The column of the same name in
' vm.Table supplies the header text, and may supply a display format.
Imports System.Windows.Controls

Public NotInheritable Class PaverStopsV

  Public Sub ShowMapProviders()
    MapView.ShowProviders()
  End Sub

  Public Sub HideMapProviders()
    MapView.HideProviders()
  End Sub

  Private Sub grdItems_AutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs) Handles grdItems.AutoGeneratingColumn

    Dim vm = DirectCast(DataContext, AnalysisPaverStopsVM)

    If vm IsNot Nothing Then
      ' When the data context is not set, vm is Nothing, so the generated columns keep their
      ' default headers and formats.
      e.Column.Header = vm.Table.Columns(e.PropertyName).Caption

      ' Reads the extended property stored under key 0 as the format. Only text columns receive
      ' it, so an empty value leaves the binding unchanged.
      Dim strFormat = DirectCast(vm.Table.Columns(e.PropertyName).ExtendedProperties(0),
                                 String)
      If LORDATIX.Extensions.IsNotEmpty(strFormat) Then
        Dim x = TryCast(e.Column, DataGridTextColumn)
        If x IsNot Nothing Then

          x.Binding.StringFormat = strFormat

        End If
      End If
    End If

  End Sub
End Class
