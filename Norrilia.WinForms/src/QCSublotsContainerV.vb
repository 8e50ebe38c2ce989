''' <summary>
''' Creates its own QC sublots WPF view in the constructor and places it in hostContent, so
''' UpdateData can bind a view model without any separate setup call. ClearData runs the base
''' version, then clears and releases any current view model.
''' </summary>
Friend NotInheritable Class QCSublotsContainerV
    Inherits IAnalysisContent

#Region " Hosted control "

    Private Property HostedView As WPFContent.QCSublotsV
    Private Property HostedViewModel As WPFContent.QCSublotsVM

#End Region

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        HostedView = New WPFContent.QCSublotsV
        hostContent.Child = HostedView

    End Sub

    Friend Overrides Sub ClearData()
        MyBase.ClearData()

        If HostedViewModel IsNot Nothing Then
            HostedViewModel.ClearData()
            HostedViewModel = Nothing
        End If
    End Sub

    Friend Sub UpdateData(ByVal aoViewModel As WPFContent.QCSublotsVM)
        HostedViewModel = aoViewModel
        HostedView.DataContext = HostedViewModel
    End Sub

End Class
