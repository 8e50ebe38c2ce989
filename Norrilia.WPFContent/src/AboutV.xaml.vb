' Code-behind for the About window: pressing Escape closes it, and a requested hyperlink is opened
' by starting a process on its absolute URI, with any failure to start ignored.
Option Explicit On

Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Navigation

''' Interaction logic for AboutV.xaml
Partial Public NotInheritable Class AboutV

    ''' Constructor
    Public Sub New()
        InitializeComponent()

    End Sub

    ''' KeyDown
    Private Sub AboutV_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown

        If e.Key() = Key.Escape Then
            Close()
        End If

    End Sub

    ''' Hyperlink has been requested.
    Private Sub Hyperlink_RequestNavigate(ByVal sender As Object, ByVal e As System.Windows.Navigation.RequestNavigateEventArgs)

        Try
            Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri))
        Catch
            'Do nothing
        End Try
        ' Set whether or not the launch succeeded, so the event is not routed on to other
        ' handlers.
        e.Handled = True

    End Sub

End Class
