' Window that shows a LocationFilterSourceVM as its DataContext; OK has it apply its changes
' through UpdateModel before closing, while Cancel just closes.
Imports System.Windows
Imports System.Windows.Controls

Partial Public NotInheritable Class LocationFilterSourceV : Inherits Window

    Private ReadOnly Property ViewModel As LocationFilterSourceVM

    Public Sub New(ByVal aoViewModel As LocationFilterSourceVM)
        Me.InitializeComponent()
        Me.DataContext = aoViewModel
        Me._ViewModel = aoViewModel
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        Me.ViewModel.UpdateModel()
        Me.Close()
    End Sub

End Class
