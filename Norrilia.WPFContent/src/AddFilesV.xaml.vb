Option Explicit On

Imports System.ComponentModel
Imports Norrilia.Common
Imports LORDATIX.UI.Win
Imports System.Windows
Imports System.Windows.Input

''' Interaction logic for AddFilesV.xaml
Partial Public NotInheritable Class AddFilesV

#Region "Declarations"

    Private Const csName As String = "AddFilesV"

#End Region

#Region "Constructors"

    ''' Constructor
    Public Sub New()

        'This call is required by the designer.
        InitializeComponent()

        AddHandler Me.DataContextChanged, AddressOf DataContextChangedHandler
        AddHandler Me.Closing, AddressOf ClosingHandler
        AddHandler Me.Loaded, AddressOf WindowLoadedHandler

    End Sub

#End Region

#Region "Properties"

    ''' Used to know if ok is selected and the user normally closes the window.
    Private Property VerifyClose() As Boolean = True

    ''' The current view model for the add files window.
    Private Property ViewModel() As AddFilesVM

#End Region

#Region "Window Event Handlers"

    ''' When the window is loaded, focus is set to the first element.
    ''' This method sets focus to the first element in the dialog.
    Private Sub WindowLoadedHandler(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' Runs on Loaded because focus can only move once the elements exist. First moves
        ' focus to the first tab stop.
        Me.MoveFocus(New System.Windows.Input.TraversalRequest(System.Windows.Input.FocusNavigationDirection.First))

    End Sub

    ''' The window is being closed.  If a new project, confirm the user wants to exit as new project will not be saved.
    Private Sub ClosingHandler(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs)

        ' While the view model reports that cancelling is possible, the user is asked first.
        ' Yes runs the cancel and lets the close go ahead; No keeps the window open.
        If ViewModel.Cancel_CanExecute Then
            Dim lRes As MessageBoxResult
            If ViewModel.IsNewProject Then
                lRes = MessageBox.Show("Cancel adding files?", Norrilia.Languages.Strings.AppName, MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
            Else
                lRes = MessageBox.Show("Cancel adding remaining files?", Norrilia.Languages.Strings.AppName, MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
            End If
            If lRes = System.Windows.MessageBoxResult.Yes Then
                ViewModel.Cancel_Execute()
            Else
                e.Cancel = True
            End If
        Else
            ' VerifyClose is still True only when neither OK nor Cancel started this close,
            ' for example the title bar close button.
            If Me.VerifyClose Then
                'The window is being closed because either Ok or cancel has not been selected.  Verify with the user.
                If Not ConfirmWindowClose() Then
                    'User does not want to exit this window
                    e.Cancel = True
                End If
            End If
        End If

    End Sub

    ''' DataContext has changed.  Register for appropriate events.
    Private Sub DataContextChangedHandler(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)

        ' TryCast leaves ViewModel as Nothing for any other data context. ClosingHandler and
        ' ConfirmWindowClose use it directly, so an AddFilesVM must be set before the window
        ' closes.
        Me.ViewModel = TryCast(Me.DataContext, AddFilesVM)
        If ViewModel IsNot Nothing Then
            AddHandler Me.ViewModel.AddFilesComplete, AddressOf ViewModelAddFilesCompleteHandler
        End If

    End Sub

    ''' Add files completed.
    Private Sub ViewModelAddFilesCompleteHandler()

        ' Refreshes the map's providers once the view model signals that adding is complete.
        Me.MapView.ShowProviders()

    End Sub

#End Region

#Region "Private Button Handlers"

    ''' Ok button has been selected.
    ''' ClosingHandler will be called, but we want to close the window so set VerifyClose to false
    Private Sub OkClickHandler(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        '  Normal processing, set verify close to false
        VerifyClose = False
        ' VerifyClose is cleared first, so ClosingHandler skips the discard prompt. The cancel
        ' prompt above still applies.
        MyBase.Close()

    End Sub

    ''' Cancel button has been selected.
    ''' ClosingHandler will be called, but we want to verify the user wants to close so call ConfirmWindowClose.
    ''' If ConfirmWindowClose() returns true, VerifyClose is set to false and base.Close() is called.
    Private Sub CancelClickHandler(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        If ConfirmWindowClose() Then
            ' The user has already confirmed, so ClosingHandler must not ask again.
            VerifyClose = False
            MyBase.Close()
        End If

    End Sub

    ''' Confirm the user wants to close the window.  Set ViewModel.Canceled to true if the user wants to cancel.
    ''' Return true if the user wants to cancel
    Private Function ConfirmWindowClose() As Boolean

        Dim lRes As MessageBoxResult
        ' Only a new project with files ready to accept has anything to lose. Every other
        ' close counts as confirmed without a prompt.
        If ViewModel.IsNewProject AndAlso ViewModel.OkEnabled Then
            lRes = MessageBox.Show("Discard files?", Norrilia.Languages.Strings.AppName, MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
        Else
            lRes = MessageBoxResult.Yes
        End If
        If lRes = MessageBoxResult.Yes Then
            ' Set on every confirmed close, including those where no prompt was shown.
            ViewModel.Canceled = True
            Return True
        Else
            Return False
        End If

    End Function

#End Region

End Class  'AddFilesV
