' A dialog window that binds to the server view model it is given and disposes that view model
' when the window closes.
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.Languages
Imports LORDATIX.UI.Win

Public NotInheritable Class VoegeleServerV
    Inherits WPFDialogWindow

    Private Property ViewModel As VoegeleServerVM

    Public Sub New(ByVal aViewModel As VoegeleServerVM)
        InitializeComponent()
        Me.ViewModel = aViewModel
        Me.DataContext = aViewModel
    End Sub

    Private Sub VoegeleServerV_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' The data context is detached first so that bindings stop reading the view model while it
        ' is being disposed.
        Me.DataContext = Nothing

        If ViewModel IsNot Nothing Then
            ViewModel.Dispose()
        End If
    End Sub

End Class
