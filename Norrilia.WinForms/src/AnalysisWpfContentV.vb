''' <summary>
''' Hosts a caller-supplied WPF user control in the hostContent element and binds it to a report
''' view model. Initialize must run once, before UpdateData, because UpdateData sets the view's
''' DataContext, and a second Initialize throws. ClearData has the current view model clear itself,
''' then drops the reference.
''' </summary>
Friend NotInheritable Class AnalysisWpfContentV
    Inherits IAnalysisContent

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Property HostedView As System.Windows.Controls.UserControl
    Private Property HostedViewModel As Reports.ContentVM

    Public Sub Initialize(aoWpfView As System.Windows.Controls.UserControl)
        If HostedView IsNot Nothing Then Throw New InvalidOperationException(NameOf(Initialize) & " can only be called once.")

        HostedView = aoWpfView
        Me.hostContent.Child = HostedView
    End Sub

    Friend Overrides Sub ClearData()
        MyBase.ClearData()

        If HostedViewModel IsNot Nothing Then
            HostedViewModel.ClearData()
            HostedViewModel = Nothing
        End If
    End Sub

    Friend Sub UpdateData(aoViewModel As Reports.ContentVM)
        HostedViewModel = aoViewModel
        HostedView.DataContext = HostedViewModel
    End Sub
End Class
