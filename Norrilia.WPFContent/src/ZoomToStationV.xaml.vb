Imports System.Windows

''' <summary>
''' Interaction logic for ZoomToStationV.xaml
''' </summary>
Public NotInheritable Class ZoomToStationV

    ''' <summary>
    ''' Setting DialogResult closes the window and makes ShowDialog return True; WPF allows this
    ''' only for a window opened with ShowDialog.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
    End Sub
End Class
