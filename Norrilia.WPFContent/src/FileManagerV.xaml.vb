' Code-behind for a grid of imported files that keeps the view model's selection flags current and
' runs the copy, remove and export menu actions. The view model is cached from DataContext when it
' changes, and every handler reads it from there, so actions rely on that change having happened
' first. Each action takes its rows from the grid selection or from the view model's file list,
' confirms or asks for a target where needed, and shows a StatusV window while the view model does
' the work. Removal runs on the UI dispatcher, while export runs on a worker task and is awaited.
Option Explicit On
Option Strict On
Imports System.Windows
Imports System.Windows.Controls
Imports System.Globalization
Imports System.Threading
Imports Ookii.Dialogs.Wpf
Imports LORDATIX.UI.Win.WindowsUtils
Imports Norrilia.Common
Imports Strings = Norrilia.Languages.Strings

Public NotInheritable Class FileManagerV

#Region "Private Properties"
    ''' <summary>
    ''' Set only by FileManagerV_DataContextChanged; stays Nothing until a FileManagerVM is assigned
    ''' as DataContext.
    ''' </summary>
    Private Property ViewModel As FileManagerVM

#End Region

#Region "Event Handlers"

    Private Sub grdItems_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Selection events can fire before the DataContext is assigned, so nothing is pushed until
        ' the view model exists.
        If ViewModel Is Nothing Then Return

        'Update public properties in VM so they can be accessed
        'by viewmodels and views that rely on Application selection
        ViewModel.SelectionCount = grdItems.SelectedItems.Count
        ' The two flags are mutually exclusive: one item enables single removal and two or more
        ' enable bulk removal, while an empty selection leaves both False.
        ViewModel.CanRemoveFile = (grdItems.SelectedItems.Count = 1)
        ViewModel.CanRemoveFiles = (grdItems.SelectedItems.Count > 1)

    End Sub

#End Region

#Region "Menu Actions"
    Public Sub grdItems_CopyWithHeaders()
        CopyGridToClipboard(True)
    End Sub

    Public Sub grdItems_CopyWithoutHeaders()
        CopyGridToClipboard(False)
    End Sub

    ''' <summary>
    ''' Rows come from every entry in ViewModel.ImportedFiles, not from the grid selection, and are
    ''' tab separated so they paste as spreadsheet cells.
    ''' </summary>
    Private Sub CopyGridToClipboard(ByVal abIncludeHeaders As Boolean)
        Dim lsbForClipboard As New Text.StringBuilder

        'add headers
        If abIncludeHeaders Then
            Dim lslsHeaders As New List(Of String)

            For Each loCol As DataGridColumn In grdItems.Columns
                ' Header.ToString throws if a column has no header, so every column must have one.
                lslsHeaders.Add(loCol.Header.ToString())
            Next

            'convert line into tabbed format
            lsbForClipboard.Append(String.Join(vbTab, lslsHeaders.ToArray()))
        End If

        ' The line break after the header row is only added when at least one row follows, so
        ' headers with no files give a single line with no trailing newline.
        If ViewModel.ImportedFiles.Count > 0 Then
            If abIncludeHeaders Then
                lsbForClipboard.AppendLine()
            End If

            For Each loFile As Reports.ImportedFileVM In ViewModel.ImportedFiles
                lsbForClipboard.Append(loFile.Name)
                lsbForClipboard.Append(ControlChars.Tab)
                lsbForClipboard.Append(loFile.Source)
                lsbForClipboard.Append(ControlChars.Tab)
                ' Size and import time use the current culture, so the pasted text matches what
                ' the grid shows to this user.
                lsbForClipboard.Append(loFile.Size.ToString(CultureInfo.CurrentCulture))
                lsbForClipboard.Append(ControlChars.Tab)
                lsbForClipboard.Append(loFile.TimeImported.ToString(CultureInfo.CurrentCulture))
                lsbForClipboard.Append(ControlChars.Tab)
                lsbForClipboard.Append(loFile.NumDataFound)
                lsbForClipboard.Append(ControlChars.Tab)
                lsbForClipboard.Append(loFile.NumInvalidCoordinates)
                lsbForClipboard.Append(ControlChars.Tab)
                lsbForClipboard.Append(loFile.NumDataDuplicates)
                lsbForClipboard.Append(ControlChars.Tab)
                lsbForClipboard.Append(loFile.NumAdded)
                ' Each row ends with a tab before its newline, giving an empty last cell; with
                ' headers and two files the text is the header line followed by two such lines.
                lsbForClipboard.Append(ControlChars.Tab)
                lsbForClipboard.AppendLine()
            Next
        End If

        ' Passing True asks the clipboard to keep the text after the application exits, and any
        ' failure is swallowed so the menu action never raises.
        Try
            'Get the object into the clipboard
            System.Windows.Clipboard.SetDataObject(lsbForClipboard.ToString, True)
        Catch ex As System.Runtime.InteropServices.COMException
            'Leave the clipboard empty
        Catch
            'doesn't work - permissions issue - so we leave it empty and quiet.
        End Try
    End Sub

    Public Sub RemoveFile_Click()
        Using loStatus As TaskDialog = New TaskDialog
            loStatus.MainIcon = TaskDialogIcon.Warning
            ' Works on ViewModel.SelectedFile, which must be set; CanRemoveFile limits this to a
            ' selection of exactly one.
            loStatus.Content = String.Format(CultureInfo.CurrentCulture, Strings.RemoveFileConfirm, ViewModel.SelectedFile.Name)
            loStatus.WindowTitle = Strings.AppName

            Dim loButton As TaskDialogButton = New TaskDialogButton(ButtonType.Ok)
            loButton.Text = Strings.Remove
            loStatus.Buttons.Add(loButton)

            loButton = New TaskDialogButton(ButtonType.Cancel)
            loButton.Text = Strings.Cancel
            loStatus.Buttons.Add(loButton)

            Dim loResult As TaskDialogButton = loStatus.ShowDialog()

            'Bail out if user hit cancel on prompt
            If loResult Is Nothing OrElse loResult.ButtonType <> ButtonType.Ok Then
                ' A Nothing result, such as from closing the dialog, counts as a cancel.
                Exit Sub
            End If

            Dim loDisplay As New StatusV
            Using loVM As New StatusVM()
                loVM.Message = Strings.RemovingFile
                loDisplay.DataContext = loVM
                loDisplay.OwnerForm = FindParentForm(Me)
                loDisplay.Show()

                ' Invoke blocks until RemoveFile returns, and Background priority lets the
                ' just-shown status window render before the removal runs on the UI thread.
                Application.Current.Dispatcher.Invoke(New Action(Of String)(AddressOf ViewModel.RemoveFile),
                                                        System.Windows.Threading.DispatcherPriority.Background,
                                                        ViewModel.SelectedFile.Key)

            End Using

            ' The status window is hidden only after the synchronous removal has finished.
            loDisplay.HideForm()

        End Using
    End Sub

    Public Sub RemoveFiles_Click()
        ' The selection is copied up front so the list stays fixed while removal changes the
        ' grid's items and selection.
        Dim llToRemove As List(Of Reports.ImportedFileVM) = New List(Of Reports.ImportedFileVM)(grdItems.SelectedItems.Count)
        Dim lslsNames As List(Of String) = New List(Of String)(grdItems.SelectedItems.Count)

        For Each loFile As Reports.ImportedFileVM In grdItems.SelectedItems
            lslsNames.Add(loFile.Name)
            llToRemove.Add(loFile)
        Next

        Using loStatus As TaskDialog = New TaskDialog
            loStatus.MainIcon = TaskDialogIcon.Warning
            ' Names are placed one per line in the confirmation text.
            loStatus.Content = String.Format(CultureInfo.CurrentCulture, Strings.RemoveFilesConfirm, String.Join(vbCrLf, lslsNames.ToArray))
            loStatus.WindowTitle = Strings.AppName

            Dim loButton As TaskDialogButton = New TaskDialogButton(ButtonType.Ok)
            loButton.Text = Strings.Remove
            loStatus.Buttons.Add(loButton)

            loButton = New TaskDialogButton(ButtonType.Cancel)
            loButton.Text = Strings.Cancel
            loStatus.Buttons.Add(loButton)

            Dim loResult As TaskDialogButton = loStatus.ShowDialog()

            'Bail out if user hit cancel on prompt
            If loResult Is Nothing OrElse loResult.ButtonType <> ButtonType.Ok Then
                Exit Sub
            End If

            Dim loDisplay As New StatusV
            Using loVM As New StatusVM()
                ' The message picks singular or plural wording from the number of files being
                ' removed.
                If llToRemove.Count = 1 Then
                    loVM.Message = Strings.RemovingFile
                Else
                    loVM.Message = Strings.RemovingFiles
                End If

                loDisplay.DataContext = loVM
                loDisplay.OwnerForm = FindParentForm(Me)
                loDisplay.Show()

                ' As with single removal, the whole list is removed synchronously on the
                ' dispatcher after pending higher-priority work.
                Application.Current.Dispatcher.Invoke(New Action(Of IList(Of Reports.ImportedFileVM))(AddressOf ViewModel.RemoveFiles),
                                                        System.Windows.Threading.DispatcherPriority.Background,
                                                        llToRemove)

                loDisplay.HideForm()
            End Using

        End Using
    End Sub

    Public Async Sub Export_Click()
        ' The selection is snapshotted on the UI thread because the worker task must not read the
        ' grid.
        Dim llToExport As List(Of Reports.ImportedFileVM) = New List(Of Reports.ImportedFileVM)(grdItems.SelectedItems.Count)
        For Each loFile As Reports.ImportedFileVM In grdItems.SelectedItems
            llToExport.Add(loFile)
        Next

        Dim loBrowseDirectory = New Ookii.Dialogs.Wpf.VistaFolderBrowserDialog

        ' Verify DialogPath ends with a directory separator, add it if
        ' not.  VistaFolderBrowserDialog will disregard the selected path if
        ' it does not end with the directory separator character.
        If Workspace.DialogPath.EndsWith(IO.Path.DirectorySeparatorChar, StringComparison.Ordinal) Then
            loBrowseDirectory.SelectedPath = Workspace.DialogPath
        Else
            loBrowseDirectory.SelectedPath = Workspace.DialogPath & IO.Path.DirectorySeparatorChar
        End If

        If loBrowseDirectory.ShowDialog() Then
            ' Storing the chosen folder makes the next folder dialog open there.
            Workspace.DialogPath = loBrowseDirectory.SelectedPath

            Using loToken = New CancellationTokenSource
                ' The same token source is given to the status view model and to ExportFiles,
                ' linking the status display to the export it covers.
                Using loVM = New StatusVM(loToken)
                    If llToExport.Count = 1 Then
                        loVM.Message = Strings.ExportingFile
                    Else
                        loVM.Message = Strings.ExportingFiles
                    End If

                    Dim loStatus As New StatusV
                    loStatus.DataContext = loVM
                    loStatus.OwnerForm = FindParentForm(Me)
                    loStatus.Show()

                    ' Task.Run moves the export off the UI thread, and ConfigureAwait(True)
                    ' resumes on it so that HideForm and the disposals touch WPF objects from the
                    ' dispatcher.
                    Await Task.Run(Function() ViewModel.ExportFiles(llToExport, loBrowseDirectory.SelectedPath, loToken.Token)).ConfigureAwait(True)
                    loStatus.HideForm()
                End Using
            End Using

        End If

    End Sub

#End Region

    Private Sub FileManagerV_DataContextChanged()
        ' DirectCast throws if the DataContext is some other type; a Nothing DataContext clears
        ' the cached view model.
        ViewModel = DirectCast(DataContext, FileManagerVM)
    End Sub

    Public Sub ShowMapProviders()
        ' Passes the request straight to the embedded MapView control.
        MapView.ShowProviders()
    End Sub

    Public Sub HideMapProviders()
        MapView.HideProviders()
    End Sub

End Class
