' The welcome dialog's window keeps a typed reference to its WelcomeVM from the DataContext and
' lets the user browse for a default project folder. When the window closes, it runs the view
' model's Accept command, which stores the chosen settings.
Imports System.Windows
Imports Ookii.Dialogs.Wpf
Imports Norrilia.Common

''' <summary>
''' Interaction logic for WelcomeV, the first-start settings dialog.
''' </summary>
Public NotInheritable Class WelcomeV

#Region "Fields"
    Public Const csName As String = "WelcomeV"

#End Region

#Region "Properties"
    Private Property ViewModel As WelcomeVM

#End Region

#Region "Methods"
    Sub New()
        InitializeComponent()

        AddHandler Me.DataContextChanged, AddressOf DataContextChangedHandler
    End Sub

    Private Sub WindowClosedHandler(sender As Object, e As EventArgs)
        If ViewModel IsNot Nothing Then
            ' Running Accept here saves the dialog's settings when the window closes, so the OK
            ' button only needs to close it.
            ViewModel.Accept.Execute(Nothing)
        End If
    End Sub

    Private Sub DataContextChangedHandler(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' TryCast leaves ViewModel as Nothing when the DataContext is not a WelcomeVM, so the
        ' close handler then skips Accept.
        ViewModel = TryCast(DataContext, WelcomeVM)
    End Sub

    Private Sub DefaultFolderBrowseClickHandler(sender As Object, e As RoutedEventArgs)
        Dim loFolderDialog As New VistaFolderBrowserDialog
        If Workspace.DialogPath.EndsWith(IO.Path.DirectorySeparatorChar, StringComparison.Ordinal) Then
            loFolderDialog.SelectedPath = ViewModel.DefaultProjectPath
        Else
            loFolderDialog.SelectedPath = ViewModel.DefaultProjectPath
        End If

        If loFolderDialog.ShowDialog() Then
            ' Only a confirmed choice replaces the path; cancelling the folder dialog keeps the
            ' previous one.
            ViewModel.DefaultProjectPath = loFolderDialog.SelectedPath
        End If
    End Sub

    Private Sub OkClickHandler(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub
#End Region

End Class
