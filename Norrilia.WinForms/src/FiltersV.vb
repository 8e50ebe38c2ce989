' Hosts a WPF filters view inside a WinForms content control and adds a ribbon group with a
' "Create" drop-down for data, operation and override filters, plus a button that opens the filter
' group manager. The constructor builds the buttons and the hosted content. Initialize must then
' place them into the ribbon. UpdateViewModel must supply a FiltersVM before any click or
' UpdateData, because those use ViewModel without a check. ClearData drops that view model again,
' and Show and Hide switch the ribbon group, the control and the map providers together.
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Reports
Imports Norrilia.WPFContent
Imports LORDATIX.UI.Win
Imports System.Windows

Friend NotInheritable Partial Class FiltersV

    ''' <summary>
    ''' Prefix for telemetry activity names, giving for example "FiltersV.tbbGroupCreate_ItemClick".
    ''' </summary>
    Private Const csName = "FiltersV"

    Public Sub New()
        InitializeComponent()

        tbbCreate = New BarButtonItem()
        ' ActAsDropDown with the DropDown style makes a click open mnuCreate; no ItemClick handler
        ' is attached to tbbCreate.
        tbbCreate.ActAsDropDown = True
        tbbCreate.LargeGlyph = LoadResourceAsImage("Add_32.png")
        tbbCreate.ButtonStyle = BarButtonStyle.DropDown
        tbbCreate.RibbonStyle = RibbonItemStyles.Large
        tbbGroupCreate = New BarButtonItem()
        tbbGroupCreate.LargeGlyph = LoadResourceAsImage("FilterGroupManager_32.png")
        tbbGroupCreate.RibbonStyle = RibbonItemStyles.Large
        AddHandler tbbGroupCreate.ItemClick, AddressOf tbbGroupCreate_ItemClick

        ' Only the menu and its items are created here; the menu's Manager and item list are set
        ' in Initialize, where the ribbon is passed in.
        mnuCreate = New PopupMenu()
        tbbDataFilterCreate = New BarButtonItem()
        AddHandler tbbDataFilterCreate.ItemClick, AddressOf tbbDataFilterCreate_ItemClick
        tbbOperationFilterCreate = New BarButtonItem()
        AddHandler tbbOperationFilterCreate.ItemClick, AddressOf tbbOperationFilterCreate_ItemClick
        tbbOverrideFilterCreate = New BarButtonItem()
        AddHandler tbbOverrideFilterCreate.ItemClick, AddressOf tbbOverrideFilterCreate_ItemClick

        ' Assigns the backing field because ContentView is a read-only auto-property; its
        ' DataContext stays unset until UpdateViewModel.
        _ContentView = New Norrilia.WPFContent.FiltersV

        hostContent.Child = ContentView
    End Sub

    Private ReadOnly Property ContentView As Norrilia.WPFContent.FiltersV
    ''' <summary>
    ''' Nothing until UpdateViewModel runs and again after ClearData.
    ''' </summary>
    Private Property ViewModel As FiltersVM

    Private ReadOnly tbbGroupCreate As BarButtonItem
    Private ReadOnly tbbCreate As BarButtonItem
    Private ReadOnly mnuCreate As PopupMenu

    Private ReadOnly tbbDataFilterCreate As BarButtonItem
    Private ReadOnly tbbOperationFilterCreate As BarButtonItem
    Private ReadOnly tbbOverrideFilterCreate As BarButtonItem

    Private Sub tbbOverrideFilterCreate_ItemClick(sender As Object, e As ItemClickEventArgs)

        Call ViewModel.AddOverrideFilter_Execute()

    End Sub

    Private Sub tbbOperationFilterCreate_ItemClick(sender As Object, e As ItemClickEventArgs)

        Call ViewModel.AddOperationFilter_Execute()

    End Sub

    Private Sub tbbDataFilterCreate_ItemClick(sender As Object, e As ItemClickEventArgs)

        Call ViewModel.AddDataFilter_Execute()

    End Sub

    Private Sub tbbGroupCreate_ItemClick(sender As Object, e As ItemClickEventArgs)

        ' The activity covers building the manager view model and window and the call that shows
        ' it.
        Using lActivity = TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(tbbGroupCreate_ItemClick)}")

            ' Each click builds a new manager view model from the project currently held by
            ' ViewModel.
            Dim loManagerVM As Norrilia.WPFContent.FilterGroupManagerVM = New Norrilia.WPFContent.FilterGroupManagerVM(ViewModel.CurrentProject)

            Dim loManagerWindow As New FilterGroupManager() With {.DataContext = loManagerVM}

            loManagerWindow.Show(Me.ParentForm)

        End Using
    End Sub

    Public Overrides Sub ClearData()
        ' Detaches the WPF bindings from the old view model before the reference is dropped.
        ContentView.DataContext = Nothing
        ViewModel = Nothing
    End Sub

    Public Overrides Sub Hide()
        MyBase.RibbonPageGroup.Visible = False
        MyBase.Visible = False
        Call Me.ContentView.HideMapProviders()
    End Sub

    Public Overrides Sub Initialize(aoRibbon As RibbonControl)
        ' The group starts hidden and is made visible only by Show.
        MyBase.RibbonPageGroup.AllowMinimize = False
        MyBase.RibbonPageGroup.ShowCaptionButton = False
        MyBase.RibbonPageGroup.Text = strings.Filters
        MyBase.RibbonPageGroup.Visible = False

        ' The group always goes onto the ribbon's first page.
        aoRibbon.Pages(0).Groups.Add(MyBase.RibbonPageGroup)

        MyBase.RibbonPageGroup.ItemLinks.Add(tbbGroupCreate)
        ' Links the popup menu to the ribbon's bar manager before the three filter buttons are
        ' added to it.
        mnuCreate.Manager = aoRibbon.Manager

        mnuCreate.AddItem(tbbDataFilterCreate)
        mnuCreate.AddItem(tbbOperationFilterCreate)
        mnuCreate.AddItem(tbbOverrideFilterCreate)

        tbbCreate.DropDownControl = mnuCreate
        aoRibbon.Items.Add(tbbCreate)
        MyBase.RibbonPageGroup.ItemLinks.Add(tbbCreate)
    End Sub

    Public Overrides Sub SetLanguage()
        tbbCreate.Caption = strings.Create
        tbbGroupCreate.Caption = "Manage groups"
        tbbDataFilterCreate.Caption = [strings].DataFilterCreate
        tbbOperationFilterCreate.Caption = [strings].OperationFilterNew
        tbbOverrideFilterCreate.Caption = [strings].OverrideFilterNew
    End Sub

    Public Overrides Sub Show(aoRibbon As RibbonControl)
        MyBase.RibbonPageGroup.Visible = True
        MyBase.Visible = True
        Call Me.ContentView.ShowMapProviders()
    End Sub

    Public Overrides Sub UpdateData(aoProject As Project)
        ' Models and view-model state are refreshed even while hidden, but maps are redrawn only
        ' when the control is visible. aoProject is not used.
        Call ViewModel.MapVM.UpdateModels()
        Call ViewModel.Refresh()
        If MyBase.Visible Then

            Call ViewModel.MapVM.RedrawMaps()
        End If
        ' Captions are reapplied on every data update.
        Call SetLanguage()
    End Sub

    Public Overrides Sub UpdateViewModel(aoViewModel As ContentVM)
        ' DirectCast throws InvalidCastException if any other ContentVM subtype is passed.
        ViewModel = DirectCast(aoViewModel, FiltersVM)
        ContentView.DataContext = ViewModel
    End Sub
End Class
