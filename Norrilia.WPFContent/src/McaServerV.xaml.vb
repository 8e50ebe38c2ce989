' Shows a McaServerVM in a dialog and copies its secure password into the password box. Edits to
' the password box are written back to the view model as a SecureString, and the view model is
' disposed when the window closes. Two input paths keep the check state of the selected session
' rows in step: the Space key, and the checkbox Checked and Unchecked events.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Norrilia.Common
Imports LORDATIX.UI.Win
Imports System.Linq
Imports LORDATIX.Utility

Public NotInheritable Class McaServerV
    Inherits WPFDialogWindow

#Region "Properties"

    Private Property ViewModel As McaServerVM

#End Region

#Region "Methods"

    Public Sub New(ByVal aViewModel As McaServerVM)

        ' This call is required by the designer.
        InitializeComponent()

        ' The view model is kept both as the binding source and in a field, so the code-behind can
        ' reach it directly.
        Me.ViewModel = aViewModel
        DataContext = aViewModel

        ' Add any initialization after the InitializeComponent() call.
        txtPassword.Password = LORDATIX.Utility.SecureStringToString(Me.ViewModel.Password)

        AddHandler Me.Loaded, AddressOf WindowLoadedHandler
        AddHandler Me.Closed, AddressOf WindowClosedHandler
    End Sub

    Private Sub WindowClosedHandler(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' DataContext is cleared before Dispose so that bindings detach before the view model is
        ' released.
        DataContext = Nothing

        If ViewModel IsNot Nothing Then ViewModel.Dispose()
    End Sub

    Private Sub WindowLoadedHandler(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' Moves focus to the first focusable element in the window.
        Me.MoveFocus(New TraversalRequest(FocusNavigationDirection.First))
    End Sub

    Private Sub txtPassword_PasswordChanged(sender As Object, e As RoutedEventArgs)

        ' The view model is re-read from DataContext, which is Nothing after close; the Nothing
        ' check covers that case.
        ViewModel = CType(DataContext, McaServerVM)
        If ViewModel IsNot Nothing Then ViewModel.Password = txtPassword.SecurePassword
    End Sub

    Private Sub DataGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)

        Dim oSelectedItems As List(Of McaSessionVM)
        Dim oState As Boolean

        If e.Key = Key.Space Then
            e.Handled = True

            ' The selection is copied first, so the new state is computed and applied to a fixed
            ' set of rows even when changing IsChecked raises checkbox events.
            oSelectedItems = New List(Of McaSessionVM)(Me.grdItems.SelectedItems.Count)

            For Each oItem As McaSessionVM In Me.grdItems.SelectedItems
                oSelectedItems.Add(oItem)
            Next

            ' If any selected row is unchecked, every selected row becomes checked; otherwise all
            ' become unchecked. For example, with 2 of 3 checked, all 3 become checked.
            oState = oSelectedItems.Any(Function(item) Not item.IsChecked)

            For Each oItem As McaSessionVM In oSelectedItems
                oItem.IsChecked = oState
            Next
        End If
    End Sub

    ''' <summary>
    ''' This is a re-entrancy guard: checking the other selected rows raises Checked on their
    ''' checkboxes, and without it the loop would start again.
    ''' </summary>
    Private mbIsCheckedOnCheck As Boolean = False

    Private Sub ItemCheckbox_Checked(sender As Object, e As RoutedEventArgs)
        Dim oItem As McaSessionVM

        e.Handled = True

        If Not mbIsCheckedOnCheck Then
            mbIsCheckedOnCheck = True

            For Each oItem In Me.grdItems.SelectedItems
                oItem.IsChecked = True
            Next

            mbIsCheckedOnCheck = False
        End If
    End Sub

    ''' <summary>
    ''' This is the same guard for Unchecked, kept separate so the two handlers do not block each
    ''' other.
    ''' </summary>
    Private mbIsCheckedOnUncheck As Boolean = False

    Private Sub ItemCheckbox_Unchecked(sender As Object, e As RoutedEventArgs)
        Dim oItem As McaSessionVM

        e.Handled = True

        If Not mbIsCheckedOnUncheck Then
            mbIsCheckedOnUncheck = True

            For Each oItem In Me.grdItems.SelectedItems
                oItem.IsChecked = False
            Next

            mbIsCheckedOnUncheck = False
        End If
    End Sub

#End Region
End Class
