' Status window that sits over a Windows Forms owner and disables that owner while it is visible.
' WindowClosingHandler cancels every close, so the window goes away through HideForm or the
' Minimize command. A window hook turns Minimize into hiding this window and minimizing the owner.
' When the owner's location changes while it is Normal and the status is still Active, the window
' is shown again.
Imports System.Windows
Imports System.Windows.Interop

Public NotInheritable Class StatusV

#Region "Variables"
    ''' <summary>
    ''' Becomes True once the window has been visible and False after HideForm. It decides whether
    ''' owner moves bring the window back.
    ''' </summary>
    Private Property Active As Boolean
    Private mOwnerForm As Forms.Form
#End Region

#Region "Properties"
    Public Property OwnerForm As Forms.Form
        Get
            Return mOwnerForm
        End Get
        Set
            ' Setting Nothing only detaches the handler from the current owner.
            If Value Is Nothing Then
                If mOwnerForm IsNot Nothing Then
                    RemoveHandler mOwnerForm.LocationChanged, AddressOf OwnerForm_LocationChanged
                End If
            Else
                If mOwnerForm Is Nothing Then
                    mOwnerForm = Value
                Else
                    RemoveHandler mOwnerForm.LocationChanged, AddressOf OwnerForm_LocationChanged
                    mOwnerForm = Value
                End If
                ' The handler is moved so that only the current owner's moves are observed.
                AddHandler Value.LocationChanged, AddressOf OwnerForm_LocationChanged
            End If
        End Set
    End Property
#End Region

#Region "Form Methods"
    Private Sub OwnerForm_LocationChanged(sender As Object, e As EventArgs)
        If OwnerForm.WindowState = Forms.FormWindowState.Normal AndAlso Active Then
            Visibility = Visibility.Visible
        End If
    End Sub

    Private Sub WindowClosingHandler(sender As Object,
                                     e As System.ComponentModel.CancelEventArgs)
        e.Cancel = True
    End Sub

    Private Sub StatusV_IsVisibleChanged()
        If Visibility = Visibility.Visible Then
            ' Keeps the user from working in the owner form while the status window shows.
            OwnerForm.Enabled = False
            If Not Active Then
                Active = True
            End If
        Else
            OwnerForm.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Hides the Form
    ''' </summary>
    Public Sub HideForm()
        Active = False
        ' A window that is not Normal is not hidden here. Active being False still stops it from
        ' reappearing on owner moves.
        If WindowState = WindowState.Normal Then
            Hide()
        End If
    End Sub
#End Region

#Region "System Methods"
    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        MyBase.OnSourceInitialized(e)

        ' see https://wpfkb.codeplex.com/wikipage?title=KB15+Constrain%20or%20Disable%20Window%20Resizing&referringTitle=Home
        CType(HwndSource.FromVisual(Me), HwndSource).AddHook(AddressOf Me.WndProc)
    End Sub

    Private Function WndProc(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        Const WM_SYSCOMMAND = &H112
        Const SC_MINIMIZE = &HF020

        Select Case msg
            Case WM_SYSCOMMAND
                ' The low four bits of a system-command wParam are used internally by Windows, so
                ' they are masked off before comparing.
                If (wParam.ToInt32 And &HFFF0) = SC_MINIMIZE Then
                    Visibility = Visibility.Hidden
                    OwnerForm.WindowState = Forms.FormWindowState.Minimized
                    ' Marking the message handled stops the default minimize, so the owner is
                    ' minimized instead of this window.
                    handled = True
                    Return IntPtr.Zero
                End If
        End Select

        Return IntPtr.Zero
    End Function
#End Region

End Class
