' Code-behind for the TelvorixServerVM dialog. The constructor sets the view model as DataContext
' and fills the password box from it. Each password change writes SecurePassword back, because a
' PasswordBox password cannot be data-bound. Space and the row checkboxes apply one check state to
' all selected grid rows, and closing the window detaches and disposes the view model.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class TelvorixServerV
	Inherits LORDATIX.UI.Win.WPFDialogWindow
	Private Property ViewModel As TelvorixServerVM

	Public Sub New(ByVal aViewModel As TelvorixServerVM)
		InitializeComponent()
		Me.ViewModel = aViewModel
		With aViewModel
			Me.DataContext = aViewModel
			txtPassword.Password = LORDATIX.Utility.SecureStringToString(ViewModel.Password)
		End With

	End Sub

	Private Sub txtPassword_PasswordChanged(sender As Object, e As RoutedEventArgs)
		' Reads the view model again from DataContext, so no password is written once Closed has
		' cleared it.
		ViewModel = CType(DataContext, TelvorixServerVM)

		If ViewModel IsNot Nothing Then
			ViewModel.Password = txtPassword.SecurePassword
		End If
	End Sub

	Private Sub TelvorixServerV_Closed(sender As Object, e As EventArgs) Handles Me.Closed
		Me.DataContext = Nothing
		If ViewModel IsNot Nothing Then ViewModel.Dispose()
	End Sub

	Private Sub DataGrid_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
		' Space toggles the whole selection. With three rows selected and one unchecked, all three
		' become checked; if all were checked, all become unchecked. Handled stops the grid from
		' also acting on the key.
		If e.Key = Input.Key.Space Then
			e.Handled = True
			Dim selectedItems As New List(Of TelvorixProjectSetting)(grdItems.SelectedItems.Count)

			For Each item As TelvorixProjectSetting In grdItems.SelectedItems
				selectedItems.Add(item)
			Next

			'If any of the selected items are unchecked, the selection should be set to checked
			Dim setChecked = selectedItems.Any(Function(item) Not item.IsChecked)

			For Each item In selectedItems
				item.IsChecked = setChecked
			Next

		End If
	End Sub


	Private Sub ItemCheckbox_Checked(sender As Object, e As RoutedEventArgs)
		' Setting IsChecked on the selected rows can raise this event again from their own
		' checkboxes. The static flag lasts across calls, so those nested calls return at once.
		Static lbNoRecursivePropertyUpdates As Boolean
		e.Handled = True
		If lbNoRecursivePropertyUpdates Then Return

		lbNoRecursivePropertyUpdates = True

		For Each item As TelvorixProjectSetting In grdItems.SelectedItems
			item.IsChecked = True
		Next

		lbNoRecursivePropertyUpdates = False

	End Sub

	Private Sub ItemCheckbox_Unchecked(sender As Object, e As RoutedEventArgs)
		Static lbNoRecursivePropertyUpdates As Boolean
		e.Handled = True
		If lbNoRecursivePropertyUpdates Then Return

		lbNoRecursivePropertyUpdates = True

		For Each item As TelvorixProjectSetting In grdItems.SelectedItems
			item.IsChecked = False
		Next

		lbNoRecursivePropertyUpdates = False
	End Sub

End Class
