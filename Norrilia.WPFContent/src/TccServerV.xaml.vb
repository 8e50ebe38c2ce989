' Code-behind for a WPF dialog bound to a TccServerVM. It copies the password between the
' PasswordBox and the view model as a SecureString, and it applies checkbox changes and the Space
' key to every selected grid row. While the view model's Cancel command can execute, closing is
' refused; after the window closes, the data context is cleared, Logoff is awaited and the view
' model is disposed.
Imports System.ComponentModel
Imports DotSpatial.Positioning
Imports LORDATIX.UI.Win
Imports Norrilia.Languages
Imports Norrilia.Readers.C
Imports Norrilia.Wpf.C
Imports Norrilia.Wpf.C.ViewModels
Imports TELVORIX.PaveIR.eRoutesDownloader

Public NotInheritable Class TccServerV
Inherits WPFDialogWindow

#Region "Properties"

Private Property ViewModel As TccServerVM

#End Region

#Region "Construction"
Public Sub New(aViewModel As TccServerVM)
InitializeComponent()


' Set the data context which is the view model.
ViewModel = aViewModel

DataContext = aViewModel
' PasswordBox.Password cannot be data-bound, so the stored password is copied in by hand here.
Me.txtPassword.Password = LORDATIX.Utility.SecureStringToString(Me.ViewModel.Password)
End Sub
#End Region


#Region "Eventhandlers PasswordBox "

Private Sub txtPassword_PasswordChanged(sender As Object, e As System.Windows.RoutedEventArgs)
ViewModel = DirectCast(DataContext, TccServerVM)

If ViewModel IsNot Nothing Then
ViewModel.Password = txtPassword.SecurePassword
End If
End Sub
#End Region

#Region "EventHandlers Items datagrid "


Private Sub DataGridPreviewKeyDownHandler(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
If e.Key = Windows.Input.Key.Space Then
e.Handled = True
' Space checks every selected row if any of them is unchecked. Only when all are already checked
' does it clear them; for example, checked plus unchecked becomes both checked.
Dim Checked As Boolean
For Each c As TccSelectionVM In Me.grdItems.SelectedItems
If c.IsChecked = False Then
Checked = True
Exit For
End If
Next
For Each c As TccSelectionVM In Me.grdItems.SelectedItems
c.IsChecked = Checked
Next
End If
End Sub
Private _checkBoxCheckedReentrancy As Boolean = False
Private Sub ItemCheckbox_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs)
e.Handled = True
' Setting IsChecked on other selected rows can raise this handler again, and the flag stops those
' nested calls from looping over the selection.
If Me._checkBoxCheckedReentrancy Then
Exit Sub
End If
Me._checkBoxCheckedReentrancy = True
For Each c As TccSelectionVM In Me.grdItems.SelectedItems
c.IsChecked = True
Next
Me._checkBoxCheckedReentrancy = False
End Sub

Private _checkBoxUncheckedReentrancy As Boolean = False
Private Sub ItemCheckbox_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs)
e.Handled = True
If Me._checkBoxUncheckedReentrancy Then
Exit Sub
End If
Me._checkBoxUncheckedReentrancy = True
For Each c As TccSelectionVM In Me.grdItems.SelectedItems
c.IsChecked = False
Next
Me._checkBoxUncheckedReentrancy = False
End Sub
 #End Region

Private Sub TccServerV_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
' The window can close only once the Cancel command reports that it cannot execute.
If ViewModel?.Cancel.CanExecute(Nothing) = True Then
e.Cancel = True
Exit Sub
End If
End Sub

Private Async Sub TccServerV_Closed(sender As Object, e As EventArgs) Handles Me.Closed
' The bindings are detached before Logoff runs and the view model is disposed.
DataContext = Nothing
Await ViewModel?.Logoff()
ViewModel?.Dispose()
End Sub

End Class
