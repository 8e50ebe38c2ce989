''' <summary>
''' Places a filter review WPF view, passed in once through Initialize, in the hostContent element
''' and binds it to a filter review view model. Calling Initialize twice throws, and UpdateData
''' needs it to have run first so the view exists to receive the DataContext. ClearData runs the
''' base version, then clears and releases any held view model.
''' </summary>
Friend NotInheritable Class FilterReviewContainer
    Inherits IAnalysisContent

    Private Const csName As String = "FilterReviewContainer"
    Private Property HostedView As WPFContent.FilterReviewV
    Private Property HostedViewModel As WPFContent.FilterReviewVM

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub Initialize(aoWpfView As WPFContent.FilterReviewV)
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
    Friend Sub UpdateData(ByVal aoViewModel As WPFContent.FilterReviewVM)
        HostedViewModel = aoViewModel
        HostedView.DataContext = HostedViewModel
    End Sub

End Class
