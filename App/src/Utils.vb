' Shared helpers for the WinForms layer. They cover a single status window created on first show
' and reused afterwards, embedded-resource loading, and a save-file prompt that remembers its
' folder. ShowStatus marshals onto the owner form's UI thread through Invoke, while ShowStatusSync
' runs directly on the calling thread. UpdateStatus and HideStatus do nothing until a status
' window has been shown once. SaveLogs combines the save prompt with Workspace.SaveLogs.
Option Explicit On

Imports System.IO
Imports System.Reflection

Imports LORDATIX.UI.Win
Imports Norrilia.Languages
Imports Norrilia.Common
Imports Norrilia.WPFContent

Namespace Norrilia.WinForms
    Friend NotInheritable Class Utils
        ''' <summary>
        ''' The WPF status window and its view model stand in a class of their own, so that Utils
        ''' loads (and LoadResource works) where WPF is missing, as under Mono.
        ''' </summary>
        Private NotInheritable Class Status
            ''' <summary>
            ''' Both are set together on first show and never reset here, so later calls reuse the
            ''' same window.
            ''' </summary>
            Friend Shared Property VM As StatusVM
            Friend Shared Property V As StatusV
        End Class

        Friend Shared Sub HideStatus()
            Status.V?.HideForm()
        End Sub

        Private Shared Sub ShowStatusWrapper(aoOwner As Form, asMessage As String)
            If Status.V Is Nothing Then
                Status.VM = New StatusVM
                Status.V = New StatusV
                ' The owner is taken only at creation; later calls with a different form keep the
                ' first owner.
                Status.V.OwnerForm = aoOwner
                Status.V.DataContext = Status.VM
            End If
            Status.VM.Message = asMessage
            ' Only shows and activates a window that is not already visible, so repeated calls
            ' just update the message.
            If Status.V.Visibility <> Windows.Visibility.Visible Then
                Status.V.WindowState = Windows.WindowState.Normal
                Status.V.Show()
                Status.V.Activate()
            End If
        End Sub

        Friend Shared Sub ShowStatus(aoOwner As Form, asMessage As String)
            ' Invoke blocks the caller until the form's UI thread has run the wrapper.
            aoOwner.Invoke(New Action(Of Form, String)(AddressOf ShowStatusWrapper), aoOwner, asMessage)
        End Sub

        Friend Shared Sub ShowStatusSync(aoOwner As Form, asMessage As String)
            ' The caller must already be on the thread that owns the form and window.
            ShowStatusWrapper(aoOwner, asMessage)
        End Sub

        Friend Shared Sub UpdateStatus(asMessage As String)
            If Status.VM IsNot Nothing Then
                Status.VM.Message = asMessage
            End If
        End Sub

        Friend Shared Function LoadResource(asName As String) As Stream
            Dim oAssembly As [Assembly] = [Assembly].GetExecutingAssembly
            ' Names are prefixed with the root namespace, so "Add_16.png" looks up
            ' "Norrilia.WinForms.Add_16.png". GetManifestResourceStream returns Nothing when no
            ' resource matches.
            Return oAssembly.GetManifestResourceStream("Norrilia.WinForms." & asName)
        End Function

        Friend Shared Function LoadResourceAsImage(asName As String) As Image
            Dim oStream As Stream = LoadResource(asName)
            ' The stream stays open, as GDI+ needs for the bitmap's lifetime.
            Return New Bitmap(oStream)
        End Function

        Friend Shared Function AskFileSaveName(aoParentForm As IWin32Window, asExtension As String, asFilter As String, asFileName As String) As String
            Dim sFilePath As String = String.Empty
            Using oDialog As New SaveFileDialog
                oDialog.DefaultExt = asExtension
                oDialog.Filter = asFilter
                ' Repeats only when the chosen path is too long. OK with a usable path returns it,
                ' and Cancel returns an empty string.
                While True
                    ' Reset on every pass, so a retry opens in the last used folder with the
                    ' suggested name again.
                    oDialog.InitialDirectory = Workspace.DialogPath
                    oDialog.FileName = asFileName
                    If oDialog.ShowDialog(aoParentForm) = DialogResult.OK Then
                        Try
                            sFilePath = oDialog.FileName
                            ' Remembering the folder here makes the next dialog of any kind start
                            ' there.
                            Workspace.DialogPath = Path.GetDirectoryName(sFilePath)
                            Exit While
                        Catch ex As PathTooLongException
                            sFilePath = String.Empty
                            MessageBox.Show(aoParentForm, Strings.PathTooLong, Strings.AppName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        End Try
                    Else
                        sFilePath = String.Empty
                        Exit While
                    End If
                End While
            End Using
            Return sFilePath
        End Function

        Friend Shared Sub SaveLogs(aoParentForm As IWin32Window)
            ' The timestamp uses hyphens instead of colons, which Windows file names do not allow.
            Dim sFileName As String = AskFileSaveName(aoParentForm, ".zip", "ZIP Files (*.zip)|*.zip", "Norrilia 8 Log - " & Date.Now.ToString("yyyy-MM-dd HH-mm-ss"))
            ' An empty name means the user cancelled; the error box appears only when
            ' Workspace.SaveLogs reports failure.
            If sFileName.Length <> 0 AndAlso Not Workspace.SaveLogs(sFileName) Then
                WindowsUtils.ShowMessageBox(aoParentForm, Strings.ErrorSavingLogs, Strings.AppName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Sub
    End Class
End Namespace
