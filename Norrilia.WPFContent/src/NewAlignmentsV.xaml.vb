' Dialog for importing alignment files, bound to a NewAlignmentsVM. OK runs the import and commits
' it to the project only when every file succeeded; otherwise it shows the per-file summary and
' stays open. Cancel discards the results and closes.
Imports LORDATIX.UI.Win
Imports Norrilia.Languages

Public NotInheritable Class NewAlignmentsV
    Inherits WPFDialogWindow

#Region "Constructors"
    Public Sub New(aoViewModel As NewAlignmentsVM)
        Me.InitializeComponent()

        Me.DataContext = aoViewModel
        _ViewModel = aoViewModel

        AddHandler Me.Loaded, AddressOf WindowLoadedHandler
    End Sub
#End Region

#Region "Properties"
    Private _ViewModel As NewAlignmentsVM

    Public ReadOnly Property ViewModel() As NewAlignmentsVM
        Get
            Return _ViewModel
        End Get
    End Property

#End Region


#Region "Methods"

    Private Sub WindowLoadedHandler(sender As Object, e As Windows.RoutedEventArgs)
        ' Waiting for Loaded means the visual tree exists when focus moves to the first tab stop.
        MyBase.MoveFocus(New Windows.Input.TraversalRequest(Windows.Input.FocusNavigationDirection.First))
    End Sub

#End Region

#Region "Event Handlers"

    Private Sub btnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Me.ViewModel.Cancel_Execute()
        Me.Close()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Ok_Execute uses the Results that ImportFiles has just filled, so the two calls must run
        ' in this order.
        If (Me.ViewModel.ImportFiles()) Then
            Me.ViewModel.Ok_Execute()
            Me.Close()
        Else
            Windows.MessageBox.Show(Me.ViewModel.ResultsSummary, Strings.AppName, Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Exclamation)
        End If
    End Sub

#End Region

End Class
