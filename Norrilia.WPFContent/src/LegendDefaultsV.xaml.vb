' Code-behind for a dialog that manages a project's data legends. It can save them as this
' computer's default or to a chosen XML file, import them from a file, and reset them. Each button
' asks the user to confirm where needed, then calls into the LegendDefaultsVM taken from the
' window's DataContext. Imports and resets only stage legends in the view model. OK pushes the
' staged legends to the project, while Cancel closes without doing so, which drops them.
Imports System.ComponentModel
Imports System.IO
Imports Microsoft.Win32
Imports System.Windows
Imports Norrilia.Common

Public NotInheritable Class LegendDefaultsV : Inherits LORDATIX.UI.Win.WPFDialogWindow

    ''' <summary>
    ''' Set whenever DataContext changes, and every click handler relies on it, so a
    ''' LegendDefaultsVM must be assigned as DataContext before any button is used.
    ''' </summary>
    Private Property ViewModel() As LegendDefaultsVM

    Public Sub New()
        Me.InitializeComponent()
        AddHandler Me.DataContextChanged, AddressOf WindowDataContextChangedHandler
        AddHandler Me.Loaded, AddressOf WindowLoadedHandler
    End Sub

    Private Sub WindowDataContextChangedHandler(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
        ' CType throws if the new DataContext is some other type, and a null DataContext leaves
        ' ViewModel as Nothing.
        Me.ViewModel = CType(MyBase.DataContext, LegendDefaultsVM)
    End Sub

    Private Sub WindowLoadedHandler(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Moves keyboard focus to the first focusable element once the window has loaded.
        Me.MoveFocus(New System.Windows.Input.TraversalRequest(System.Windows.Input.FocusNavigationDirection.First))
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Imported or reset legends reach the project here, through the view model's UpdateModel.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Me.ViewModel.UpdateModel()
        Me.Close()
    End Sub

    Private Sub SaveLegendsAsDefault_Click(sender As Object, e As RoutedEventArgs)
        If MessageBox.Show("Save current legends as the default for this computer?",
                           Languages.Strings.AppName,
                           MessageBoxButton.OKCancel,
                           MessageBoxImage.Warning) = MessageBoxResult.OK Then
            ' This writes the project's current legends, not legends staged by an import or reset
            ' that has not yet been confirmed with OK.
            Me.ViewModel.SaveLegendsAsDefault()
        End If
    End Sub

    Private Sub SaveLegendsToFile_Click(sender As Object, e As RoutedEventArgs)
        ' The UTC time is formatted with hyphens instead of colons, which Windows file names
        ' cannot contain; T and Z are copied as literal characters.
        Dim lsDefaultFileName As String = String.Format(System.Globalization.CultureInfo.CurrentCulture, "Norrilia Legends - {0:yyyy-MM-ddTHH-mm-ssZ}.xml", DateTime.Now.ToUniversalTime)
        Dim lsTargetFile As String = WpfUtils.AskFileSaveName(Me, _
                                                              ".xml", _
                                                              "Norrilia Legends (*.xml)|*.xml", _
                                                              lsDefaultFileName)
        ' An empty or null result is treated as a cancelled save, so nothing is written.
        If Not String.IsNullOrEmpty(lsTargetFile) Then
            Me.ViewModel.SaveLegendsToFile(lsTargetFile)
        End If
    End Sub

    Private Sub ImportLegends_Click(sender As Object, e As RoutedEventArgs)
        Dim lbResult As Boolean
        Dim loOFD = New OpenFileDialog
        loOFD.DefaultExt = ".xml"
        loOFD.Filter = "XML Files|*.xml"
        Try
            loOFD.InitialDirectory = Workspace.DialogPath
            ' GetValueOrDefault turns a Nothing dialog result into False, so only an explicit
            ' confirmation leads on to the import.
            lbResult = loOFD.ShowDialog.GetValueOrDefault
        Catch ex As Win32Exception
            loOFD.InitialDirectory = ""
            lbResult = loOFD.ShowDialog.GetValueOrDefault
        End Try

        If lbResult Then
            If MessageBox.Show("Replace legends in this project?",
                               Languages.Strings.AppName,
                               MessageBoxButton.OKCancel,
                               MessageBoxImage.Warning) = MessageBoxResult.OK Then
                If Not Me.ViewModel.ImportLegends(loOFD.FileName) Then
                    MessageBox.Show("Unable to import legends.", _
                                    Languages.Strings.AppName, _
                                    MessageBoxButton.OK, _
                                    MessageBoxImage.Warning)
                End If
                ' The folder is remembered even when the import failed, but not when the user
                ' declined the replacement prompt.
                Workspace.DialogPath = Path.GetDirectoryName(loOFD.FileName)
            End If
        End If
    End Sub

    Private Sub LegendsSoftReset_Click(sender As Object, e As RoutedEventArgs)
        If MessageBox.Show("Replace legends in this project with the defaults saved on this computer?",
                           Languages.Strings.AppName,
                           MessageBoxButton.OKCancel,
                           MessageBoxImage.Warning) = MessageBoxResult.OK Then

            ' This is the same path that SaveLegendsAsDefault in the view model writes to.
            Dim lsLegendsFileName As String = Path.Combine(Workspace.LocalAppDataPath, "Legends.xml")
            ' The result is ignored: if loading fails, ImportLegends leaves the staged legends
            ' unchanged and no message is shown.
            Me.ViewModel.ImportLegends(lsLegendsFileName)
        End If
    End Sub

    Private Sub LegendsHardReset_Click(sender As Object, e As RoutedEventArgs)
        If MessageBox.Show("Replace legends in this project with the defaults provided by Norrilia?",
                           Languages.Strings.AppName,
                           MessageBoxButton.OKCancel,
                           MessageBoxImage.Warning) = MessageBoxResult.OK Then

            ' Like the other replacements, this only stages legends until OK is pressed.
            Me.ViewModel.LegendsHardReset()
        End If
    End Sub

End Class
