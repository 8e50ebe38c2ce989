' Hosts one WPF analysis setup view, created in the constructor, inside this WinForms content
' page, and binds it to the view model passed to UpdateData. ClearData unbinds the view and has
' the view model clear its data, but keeps the reference.
Namespace Norrilia.WinForms
Friend NotInheritable Class AnalysisSetupContainer
    Inherits IAnalysisContent

    Sub New()

        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.HostedView = New Norrilia.WPFContent.AnalysisSetupV
        Me.hostContent.Child = Me.HostedView

    End Sub
    Friend Overrides Sub ClearData()
        Me.HostedView.DataContext = Nothing
        MyBase.ClearData()
        If HostedViewModel IsNot Nothing Then HostedViewModel.ClearData()
    End Sub
    Friend Sub UpdateData(ByVal aoViewModel As Norrilia.WPFContent.AnalysisSetupVM)
        ' A later call replaces the previous view model without clearing it.
        HostedViewModel = aoViewModel
        Me.HostedView.DataContext = Me.HostedViewModel
    End Sub
    Private Property HostedView As Norrilia.WPFContent.AnalysisSetupV
    Private Property HostedViewModel As Norrilia.WPFContent.AnalysisSetupVM
End Class
End Namespace
