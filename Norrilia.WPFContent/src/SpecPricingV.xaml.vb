' Code-behind for the pricing table view: it keeps its data context as a pricing view model and
' forwards row removal to it.
Imports System
Imports System.Windows

Partial Public NotInheritable Class SpecPricingV
  Private Property ViewModel() As SpecPricingVM

  Private Sub RemoveItem_Click()
    ' Acts only when exactly one cell is selected, and passes that cell's row item for removal.
    If grdItems.SelectedCells.Count <> 1 Then Exit Sub
    ViewModel.TableRemoveItem_Execute(grdItems.SelectedCells(0).Item)
  End Sub

  Sub New()
    InitializeComponent()
    AddHandler DataContextChanged, AddressOf DataContextChangedHandler
  End Sub

  Private Sub DataContextChangedHandler(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
    ViewModel = TryCast(DataContext, SpecPricingVM)
  End Sub

  Private Sub DataGrid_AutoGeneratingColumn(ByVal sender As Object, ByVal e As System.Windows.Controls.DataGridAutoGeneratingColumnEventArgs)
    If ViewModel Is Nothing Then Exit Sub
  End Sub
End Class
