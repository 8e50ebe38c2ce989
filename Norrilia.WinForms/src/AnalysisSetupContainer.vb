Friend NotInheritable Class AnalysisSetupContainer
    Inherits IAnalysisContent

    Private Property HostedView As WPFContent.AnalysisSetupV
    Private Property HostedViewModel As WPFContent.AnalysisSetupVM

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        HostedView = New WPFContent.AnalysisSetupV
        hostContent.Child = HostedView
    End Sub

    ''' <summary>
    ''' The view is detached before the model is cleared, so no binding still points at it.
    ''' </summary>
    Friend Overrides Sub ClearData()
        ' Clean-up the XAML views so view models can be released from memory.
        HostedView.DataContext = Nothing

        MyBase.ClearData()

        'Clear view models.
        If HostedViewModel IsNot Nothing Then HostedViewModel.ClearData()
    End Sub

    ''' <summary>
    ''' HostedViewModel stays set after ClearData, so this simply replaces it.
    ''' </summary>
    Friend Sub UpdateData(ByVal aoViewModel As WPFContent.AnalysisSetupVM)
        HostedViewModel = aoViewModel
        HostedView.DataContext = HostedViewModel
    End Sub

End Class
