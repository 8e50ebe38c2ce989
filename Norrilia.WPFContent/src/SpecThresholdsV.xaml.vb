' Hosts the thresholds grid and forwards row removal to the SpecThresholdsVM held in its
' DataContext, picking it up again on every DataContext change.
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Readers
Imports c1charting = C1.WPF.C1Chart
Imports System.Linq

Public NotInheritable Class SpecThresholdsV
   Inherits UserControl


   Private Property ViewModel As SpecThresholdsVM

   Private Sub RemoveItem_Click()

      ' Removes a row only when exactly one cell is selected. That cell's row item is cast to
      ' SpecThresholdCategoryVM, so the grid's rows must be of that type.
      If (Me.grdItems.SelectedCells.Count = 1) Then
         Me.ViewModel.TableRemoveItem_Execute(CType(Me.grdItems.SelectedCells(0).Item, SpecThresholdCategoryVM))
      End If

   End Sub

   Public Sub New()

      Me.InitializeComponent()
      AddHandler Me.DataContextChanged, AddressOf Me.DataContextChangedHandler
   End Sub
   Private Sub DataContextChangedHandler(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
      ' TryCast leaves ViewModel as Nothing when the DataContext is of another type.
      Me.ViewModel = TryCast(Me.DataContext, SpecThresholdsVM)
   End Sub
   Private Sub DataGrid_AutoGeneratingColumn(ByVal sender As Object, ByVal e As DataGridAutoGeneratingColumnEventArgs)
      Dim loViewModel As SpecThresholdsVM = Me.ViewModel
   End Sub
End Class
