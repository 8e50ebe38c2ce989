' Declares the user32 GetForegroundWindow call; the class cannot be instantiated.
Imports System.Runtime.InteropServices

Namespace Norrilia.WinForms
Friend NotInheritable Class NativeMethods

    <DllImport("user32.dll", EntryPoint:="GetForegroundWindow", SetLastError:=True)>
    Friend Shared Function GetForegroundWindow() As IntPtr
    End Function

    Private Sub New()
    End Sub

End Class
End Namespace
