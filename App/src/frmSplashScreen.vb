' Splash window that shows the product version and can report whether it is the foreground window.
' It does this by comparing the system's foreground handle with its own handle, which it caches
' when created.
Namespace Norrilia.WinForms
Public NotInheritable Class frmSplashScreen
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Cached so IsForeground can be called from another thread without reading Handle.
    ''' </summary>
    Private Property CachedHandle As IntPtr

    Private Function CheckIfForeground() As Boolean

        Dim hForeground As IntPtr
        Try
            hForeground = NativeMethods.GetForegroundWindow()
        Catch
        End Try
        Return hForeground = CachedHandle

    End Function

    Public Function IsForeground() As Boolean

        Return CheckIfForeground()

    End Function

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        lblVersion.Text = Norrilia.Common.Utils.ProductVersion()
        lblVersion.Visible = True
        AddHandler Me.HandleCreated, AddressOf HandleCreatedHandler

    End Sub

    Private Sub HandleCreatedHandler(sender As Object, e As EventArgs)

        CachedHandle = Me.Handle

    End Sub

End Class
End Namespace
