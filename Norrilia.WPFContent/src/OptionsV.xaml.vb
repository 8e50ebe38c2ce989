' Dialog window for an OptionsVM, which serves both as the binding DataContext and as the target
' of the button handlers. OK calls UpdateModel before closing, while Cancel just closes, so
' nothing reaches the model through UpdateModel. The logo buttons set NewLogoPath from an
' open-file dialog or after a confirmation, and the cache button calls ClearCache only once the
' user confirms the warning. Each handler runs inside a telemetry activity named after the window
' and the handler.
Imports System.Windows

Public NotInheritable Class OptionsV
    Inherits LORDATIX.UI.Win.WPFDialogWindow

    Private Const csName As String = "OptionsV"

    Private ReadOnly Property ViewModel As OptionsVM

    Public Sub New(ByVal aoViewModel As OptionsVM)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = aoViewModel
        _ViewModel = aoViewModel
        AddHandler Loaded, AddressOf WindowLoadedHandler
    End Sub

    Private Sub WindowLoadedHandler(sender As Object, e As RoutedEventArgs)
        ' Runs after Loaded so the visual tree exists and focus can go to the first focusable
        ' control.
        Me.MoveFocus(New System.Windows.Input.TraversalRequest(System.Windows.Input.FocusNavigationDirection.First))
    End Sub
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(btnCancel_Click)}")
            Me.Close()
        End Using
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(btnOK_Click)}")
            ViewModel.UpdateModel()
            Me.Close()
        End Using
    End Sub
    Private Sub btnAddLogo_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Using oAct = TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(btnAddLogo_Click)}")
            Dim oDialog As New Microsoft.Win32.OpenFileDialog
            If oDialog.ShowDialog(Me).GetValueOrDefault() Then
                ' Only the file extension is tagged, and only when an activity exists and records
                ' all data.
                If oAct IsNot Nothing AndAlso oAct.IsAllDataRequested Then oAct.SetTag("file.type", System.IO.Path.GetExtension(oDialog.FileName))
                ViewModel.NewLogoPath = oDialog.FileName
            End If
        End Using
    End Sub
    Private Sub btnRemoveLogo_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(btnRemoveLogo_Click)}")
            If System.Windows.MessageBox.Show("Remove logo?", Norrilia.Languages.Strings.AppName, MessageBoxButton.OKCancel, MessageBoxImage.Exclamation) = MessageBoxResult.OK Then
                ViewModel.NewLogoPath = String.Empty
            End If
        End Using
    End Sub
    Private Sub btnClearCache_Click(sender As Object, e As RoutedEventArgs)
        Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(btnClearCache_Click)}")
            Dim sMessage = "Clearing the cache is not usually needed. If you proceed, ensure that no Norrilia projects are open."
            If System.Windows.MessageBox.Show(sMessage, Norrilia.Languages.Strings.AppName, MessageBoxButton.OKCancel, MessageBoxImage.Exclamation) = MessageBoxResult.OK Then
                ViewModel.ClearCache()
            End If
        End Using
    End Sub

End Class
