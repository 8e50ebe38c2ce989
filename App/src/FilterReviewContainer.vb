' Hosts a WPF filter review view inside a WinForms content page. Initialize attaches the view
' once, UpdateData binds a view model to it, and ClearData has that view model clear its data and
' then drops it. UpdateData needs Initialize to have run first, because it sets the hosted view's
' data context. The constructor builds two toolbar buttons: the remove button starts disabled, and
' the paste button forwards to the bound view model's paste command.
Namespace Norrilia.WinForms
Friend NotInheritable Class FilterReviewContainer
    Inherits IAnalysisContent

    Private Const csName As String = "FilterReviewContainer"
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        tbbRemoveGroup = New DevExpress.XtraBars.BarButtonItem
        tbbRemoveGroup.Enabled = False
        AddHandler tbbRemoveGroup.ItemClick, AddressOf tbbRemoveGroup_ItemClick
        tbbPasteGroups = New DevExpress.XtraBars.BarButtonItem
        AddHandler tbbPasteGroups.ItemClick, AddressOf tbbPasteGroups_ItemClick
    End Sub

    Public Sub Initialize(ByVal aoWpfView As Norrilia.WPFContent.FilterReviewV)
        ' Any second call throws, so the hosted view is set only once.
        If HostedView Is Nothing = False Then
            Throw New InvalidOperationException("Initialize can only be called once.")
        End If
        HostedView = aoWpfView
        hostContent.Child = HostedView
    End Sub

    Friend Overrides Sub ClearData()
        MyBase.ClearData()
        If HostedViewModel Is Nothing = False Then
            HostedViewModel.ClearData()
            HostedViewModel = Nothing
        End If
    End Sub

    Private Property HostedView As Norrilia.WPFContent.FilterReviewV
    Private Property HostedViewModel As Norrilia.WPFContent.FilterReviewVM

    Friend Sub UpdateData(ByVal aoViewModel As Norrilia.WPFContent.FilterReviewVM)
        HostedViewModel = aoViewModel
        HostedView.DataContext = HostedViewModel
    End Sub

    Private ReadOnly Property tbbRemoveGroup As DevExpress.XtraBars.BarButtonItem
    Private ReadOnly Property tbbPasteGroups As DevExpress.XtraBars.BarButtonItem

    Private Sub tbbPasteGroups_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs)
        Common.Workspace.EventLog.AddTrace(csName, "tbbPasteGroups_ItemClick")
        If HostedViewModel Is Nothing = False Then
            ' Clicks before UpdateData or after ClearData only write the trace entry.
            HostedViewModel.PasteSettingsExecute(False)
        End If
    End Sub

    Private Sub tbbRemoveGroup_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs)
        Common.Workspace.EventLog.AddTrace(csName, "tbbRemoveGroup_ItemClick")
    End Sub
End Class
End Namespace
