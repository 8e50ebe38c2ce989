' Hosts a WPF file manager view inside this content control and binds it to a view model supplied
' from outside. UpdateViewModel attaches the view model through the view's DataContext, and
' ClearData detaches it. Show and Hide switch the ribbon group, the control, the view model and
' the map providers on or off together.
Imports LORDATIX.UI.Win
Imports LORDATIX.Common

Imports DevExpress.XtraBars.Ribbon

Imports Norrilia.Common
Imports Norrilia.WPFContent

Friend NotInheritable Class Editor
    Inherits IContentControl

#Region " Properties "

    Private ReadOnly Property View As FileManagerV

    Private Overloads Property ViewModel As FileManagerVM

#End Region

#Region " Constructor "

    Public Sub New()

        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _View = New FileManagerV
        ' The view is created once here, and later view models are swapped only through its
        ' DataContext.
        hostContent.Child = View

    End Sub

#End Region

#Region " Methods "

    Public Overrides Sub Hide()

        MyBase.RibbonPageGroup.Visible = False
        MyBase.Visible = False
        ' Hide checks for a missing view model, so it works after ClearData. Show and UpdateData
        ' use the view model directly, so UpdateViewModel must have run first.
        If ViewModel IsNot Nothing Then ViewModel.Visible = False
        View.HideMapProviders()

    End Sub

    Public Overrides Sub Show(ByVal aoRibbon As RibbonControl)

        MyBase.RibbonPageGroup.Visible = True
        MyBase.Visible = True
        ViewModel.Visible = True
        View.ShowMapProviders()

    End Sub

    Public Overrides Sub ClearData()

        View.DataContext = Nothing
        ViewModel = Nothing

    End Sub

    Public Overrides Sub UpdateData(ByVal aoProject As Common.Project)

        ' The map models are refreshed before the view model, so Refresh sees the current map
        ' data.
        ViewModel.MapVM.UpdateModels()
        ViewModel.Refresh()

    End Sub

    Public Overrides Sub UpdateViewModel(ByVal aoViewModel As Norrilia.Reports.ContentVM)

        ViewModel = aoViewModel
        View.DataContext = ViewModel

    End Sub

#End Region

End Class
