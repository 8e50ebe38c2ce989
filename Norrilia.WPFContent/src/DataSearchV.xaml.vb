Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input
Imports LORDATIX

Partial Public NotInheritable Class DataSearchV
  Inherits LORDATIX.UI.Win.WPFDialogWindow

  Public Sub New()
    InitializeComponent()
    AddHandler Loaded, AddressOf WindowLoadedHandler
    AddHandler Closed, AddressOf WindowClosedHandler
  End Sub

  Private Sub WindowClosedHandler(sender As Object, e As EventArgs)
    Dim ViewModel As DataSearchVM = TryCast(DataContext, DataSearchVM)
    ' The view model is disposed only when DataContext holds a DataSearchVM.
    ViewModel?.Dispose()
  End Sub

  Private Sub WindowLoadedHandler(sender As Object, e As RoutedEventArgs)
    ' Focus goes to the first element that can take it.
    MoveFocus(New TraversalRequest(FocusNavigationDirection.First))
  End Sub

  Private Sub DataGrid_AutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs)
    Dim ViewModel As DataTable = Nothing
    Dim dg = TryCast(sender, DataGrid)
    ' The table comes from the grid's own DataContext, which can differ from the window's view
    ' model.
    If dg IsNot Nothing Then ViewModel = TryCast(dg.DataContext, DataTable)
    If ViewModel Is Nothing Then Return
    e.Column.Header = ViewModel.Columns(e.PropertyName).Caption
    Dim format As String = CStr(ViewModel.Columns(e.PropertyName).ExtendedProperties("format"))
    ' The format applies only to text columns, and only when it is not empty.
    If format.IsNotEmpty Then
      Dim dgTextColumn = TryCast(e.Column, DataGridTextColumn)
      If dgTextColumn IsNot Nothing Then
        dgTextColumn.Binding.StringFormat = format
      End If
    End If
  End Sub
End Class
