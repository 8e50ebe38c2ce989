Namespace Norrilia.WinForms
'WPF Views that derive from IWpfView and implement this interface make it possible 
'to allow a WPF view to be hosted inside a WinForms container as a content page.
Friend NotInheritable Class AnalysisWpfContentV
    Inherits IAnalysisContent

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Must be called exactly once, before UpdateData; a second call throws even when given the
    ''' same view.
    ''' </summary>
    Public Sub Initialize(ByVal aoWpfView As System.Windows.Controls.UserControl)
        If Not Me.HostedView Is Nothing Then Throw New InvalidOperationException("Initialize can only be called once.")
        HostedView = aoWpfView
        hostContent.Child = HostedView
    End Sub
    ''' <summary>
    ''' Clears the bound view model and drops the reference, so the next UpdateData starts from a
    ''' new one.
    ''' </summary>
    Friend Overrides Sub ClearData()
        MyBase.ClearData()
        If HostedViewModel IsNot Nothing Then
            HostedViewModel.ClearData()
            HostedViewModel = Nothing
        End If
    End Sub
    Private Property HostedView As System.Windows.Controls.UserControl
    Private Property HostedViewModel As Norrilia.Reports.ContentVM
    ''' <summary>
    ''' Requires Initialize first, because HostedView is Nothing until then.
    ''' </summary>
    Friend Sub UpdateData(ByVal aoViewModel As Norrilia.Reports.ContentVM)
        HostedViewModel = aoViewModel
        HostedView.DataContext = HostedViewModel
    End Sub
End Class
End Namespace
