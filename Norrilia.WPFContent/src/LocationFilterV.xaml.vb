' Code-behind for a WPF view that shows a grid of coordinate locations belonging to the selected
' filter of a LocationFilterVM. The DataContextChanged handler caches the view model, which every
' other handler reads. Grid columns are cut down to Northing and Easting, with captions and number
' format taken from TableVM. Context-menu visibility follows the grid selection, and the insert
' and remove handlers turn selected rows into indexes for the filter. The source button opens a
' modal dialog, bracketed by BeginUpdate and EndUpdate on the selected filter.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports LORDATIX.UI.Win.WindowsUtils

''' <summary>
''' LocationFilterV.xaml's Code
''' </summary>
Partial Public NotInheritable Class LocationFilterV

#Region " Constants "
	Private Const csName = "LocationFilterV"
#End Region

#Region " Properties "
	''' <summary>
	''' Get or set view model
	''' </summary>
	Private Property ViewModel As LocationFilterVM
#End Region

#Region " Private event handlers "
	''' <summary>
	''' Setting custom columns when the data grid column is auto generated
	''' </summary>
	''' <param name="sender">Sender</param>
	''' <param name="e">event data</param>
	Private Sub GrdItems_AutoGeneratingColumn(ByVal sender As Object,
		ByVal e As DataGridAutoGeneratingColumnEventArgs)

		' Columns can be generated before a LocationFilterVM is set as DataContext, so nothing is
		' changed then.
		If ViewModel Is Nothing Then Return

		Dim grid = TryCast(sender, DataGrid)

		If grid Is Nothing Then
			'wrong sender
			Return
		End If

		Dim column As DataGridTextColumn

		Select Case e.PropertyName
			Case "Northing"
				e.Column.Header = ViewModel.TableVM.NorthingCaption
			Case "Easting"
				e.Column.Header = ViewModel.TableVM.EastingCaption
			Case Else
				e.Cancel = True
		End Select

		If e.Cancel Then
			Return
		End If

		' DirectCast throws InvalidCastException if the generated column is not a
		' DataGridTextColumn.
		column = DirectCast(e.Column, DataGridTextColumn)
		column.Binding.StringFormat = ViewModel.TableVM.StringFormat
		column.EditingElementStyle = grid.FindResource("styleNumericTextBox")
		column.ElementStyle = grid.FindResource("styleNumericTextBlock")
	End Sub

	''' <summary>
	''' Handle current view model changed
	''' </summary>
	''' <param name="sender">Control raising the event</param>
	''' <param name="e">Event data</param>
	Private Sub LocationFilterV_DataContextChanged(ByVal sender As Object,
												   ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
		ViewModel = TryCast(DataContext, LocationFilterVM)
	End Sub

	Private Sub btnSource_Click(sender As Object, e As RoutedEventArgs)
		Dim VM As LocationFilterSourceVM
		Dim V As LocationFilterSourceV
		Dim helper As WindowInteropHelper

		VM = New LocationFilterSourceVM(ViewModel.CurrentProject.AlignmentFiles, ViewModel.SelectedFilter)
		V = New LocationFilterSourceV(VM)
		helper = New WindowInteropHelper(V)
		' The dialog is owned by the native handle of the form found from this control, so it
		' stays above that form.
		helper.Owner = FindParentForm(Me).Handle

		' The filter is held in update mode while the dialog edits it, and is released only after
		' any Refresh.
		ViewModel.SelectedFilter.BeginUpdate()

		V.ShowDialog()

		If VM.IsChanged Then
			ViewModel.Refresh()
		End If

		ViewModel.SelectedFilter.EndUpdate()
	End Sub

	Private Sub grdItems_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)
		' Insert needs exactly one selected row, while remove accepts any number; for example,
		' three selected rows show Remove but hide Insert.
		If Not grdItems.IsReadOnly AndAlso grdItems.SelectedItems.Count = 1 Then
			ViewModel.InsertVisibility = Visibility.Visible
		Else
			ViewModel.InsertVisibility = Visibility.Collapsed
		End If

		If Not grdItems.IsReadOnly AndAlso grdItems.SelectedItems.Count > 0 Then
			ViewModel.RemoveVisibility = Visibility.Visible
		Else
			ViewModel.RemoveVisibility = Visibility.Collapsed
		End If
	End Sub

	Private Sub InsertLocationClickHandler(sender As Object, e As RoutedEventArgs)
		If grdItems.SelectedIndex <> -1 Then
			ViewModel.TableInsertLocation(grdItems.SelectedIndex)
		End If
	End Sub

	Private Sub RemoveLocationsClickHandler(sender As Object, e As RoutedEventArgs)
		' When every row is selected, RemoveAll replaces building an index list.
		If grdItems.SelectedItems.Count = ViewModel.TableVM.Items.Count Then
			ViewModel.SelectedFilter.RemoveAll()
		Else
			Dim locations As New List(Of Integer)(grdItems.SelectedItems.Count)

			For Each item As CoordinateVM In grdItems.SelectedItems
				' Indexes follow selection order, not row order.
				locations.Add(ViewModel.TableVM.Items.IndexOf(item))
			Next

			ViewModel.SelectedFilter.RemoveLocations(locations)
		End If

	End Sub
#End Region

#Region " Initialization "
	''' <summary>
	''' Initializes a new instance of the <see cref="LocationFilterV"/> class
	''' </summary>
	Public Sub New()
		InitializeComponent()
		AddHandler DataContextChanged, AddressOf LocationFilterV_DataContextChanged
		AddHandler grdItems.ContextMenuOpening, AddressOf grdItems_ContextMenuOpening
	End Sub
#End Region
End Class
