' Hosts one WPF QC sublots view, created in the constructor, inside this WinForms content page,
' and binds it to the view model passed to UpdateData. ClearData has the current view model clear
' its own data and drops the reference, while the view keeps its data context.
Namespace Norrilia.WinForms
Friend NotInheritable Class QCSublotsContainerV
    Inherits IAnalysisContent

    Sub New()

        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.HostedView = New Norrilia.WPFContent.QCSublotsV
        Me.hostContent.Child = Me.HostedView

    End Sub
    Friend Overrides Sub ClearData()
        MyBase.ClearData()
        If HostedViewModel IsNot Nothing Then
            HostedViewModel.ClearData()
            HostedViewModel = Nothing
        End If
    End Sub
    Private Property HostedView As Norrilia.WPFContent.QCSublotsV
    Private Property HostedViewModel As Norrilia.WPFContent.QCSublotsVM
    Friend Sub UpdateData(ByVal aoViewModel As Norrilia.WPFContent.QCSublotsVM)
        Me.HostedViewModel = aoViewModel
        Me.HostedView.DataContext = Me.HostedViewModel
    End Sub
End Class
End Namespace
