' Puts the WPF filters view inside a WinForms content control and adds a ribbon group with a
' group-manager button and a Create drop-down menu for data, operation and override filters. Menu
' clicks call the matching commands on the current view model. The group-manager button opens a
' dialog for the current project. The constructor builds the items and the WPF view. Initialize
' attaches them to the ribbon. UpdateViewModel has to supply a view model before UpdateData or any
' click, because those use ViewModel, and ClearData sets it back to Nothing. Show and Hide switch
' the ribbon group, the control and the map providers together.
Imports System.Windows.Forms.Integration
Imports System.ComponentModel
Imports Norrilia.Reports

Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon

Namespace Norrilia.WinForms
  ''' <summary>
  ''' Wrapper WPF prvku pro implementace IContentControl rozhraní
  ''' </summary>
  ''' <remarks>Musí dědit Windows.Forms.Control</remarks>
  Partial Friend NotInheritable Class FiltersV
    Inherits IContentControl

    ''' <summary>
    ''' Source name given to every trace this class writes to the event log.
    ''' </summary>
    Private Const csName As String = "FiltersV"

    ''' <summary>
    ''' Created once in the constructor through its backing field and kept for the control's whole
    ''' life; only its DataContext changes.
    ''' </summary>
    Private ReadOnly Property ContentView As WPFContent.FiltersV

    ''' <summary>
    ''' Nothing until UpdateViewModel runs and again after ClearData; the click handlers and
    ''' UpdateData use it without a check.
    ''' </summary>
    Private Property ViewModel As WPFContent.FiltersVM

    Private ReadOnly tbbGroupCreate As DevExpress.XtraBars.BarButtonItem
    Private ReadOnly tbbCreate As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' Drop-down for tbbCreate; it gets its bar manager and its three items only in Initialize.
    ''' </summary>
    Private ReadOnly mnuCreate As DevExpress.XtraBars.PopupMenu
    Private ReadOnly tbbDataFilterCreate As DevExpress.XtraBars.BarButtonItem
    Private ReadOnly tbbOperationFilterCreate As DevExpress.XtraBars.BarButtonItem
    Private ReadOnly tbbOverrideFilterCreate As DevExpress.XtraBars.BarButtonItem

    Private Sub tbbOverrideFilterCreate_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs)

      ViewModel.AddOverrideFilter_Execute()

    End Sub

    Private Sub tbbOperationFilterCreate_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs)

      ViewModel.AddOperationFilter_Execute()

    End Sub

    Private Sub tbbDataFilterCreate_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs)
      Common.Workspace.EventLog.AddTrace(csName, "tbbDataFilterCreate_ItemClick")

      ViewModel.AddDataFilter_Execute()

    End Sub

    Private Sub tbbGroupCreate_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs)

      Common.Workspace.EventLog.AddTrace(csName, "tbbGroupCreate_ItemClick")

      ' Each click makes a new view model and window, both built from the project the current view
      ' model holds.
      Dim oVM As WPFContent.FilterGroupManagerVM = New WPFContent.FilterGroupManagerVM(ViewModel.CurrentProject)

      Dim oForm As WPFContent.FilterGroupManager = New WPFContent.FilterGroupManager()
      oForm.DataContext = oVM

      ' Opened with the form that hosts this control as its owner.
      DirectCast(oForm, LORDATIX.UI.Win.WPFDialogWindow).Show(Me.ParentForm)

    End Sub

#Region "Constructors"

    Public Sub New()
      'Designer volání
      InitializeComponent()

      '-----------------------------------------------
      'Vytvoření prvků

      Me.tbbCreate = New DevExpress.XtraBars.BarButtonItem()
      ' tbbCreate has no click handler of its own; its choices come from mnuCreate, which
      ' Initialize attaches as its drop-down.
      Me.tbbCreate.ActAsDropDown = True
      Me.tbbCreate.LargeGlyph = Utils.LoadResourceAsImage("Add_32.png")
      Me.tbbCreate.ButtonStyle = BarButtonStyle.DropDown
      Me.tbbCreate.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large

      Me.tbbGroupCreate = New DevExpress.XtraBars.BarButtonItem()
      Me.tbbGroupCreate.LargeGlyph = Utils.LoadResourceAsImage("FilterGroupManager_32.png")
      Me.tbbGroupCreate.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large
      AddHandler Me.tbbGroupCreate.ItemClick, New ItemClickEventHandler(AddressOf Me.tbbGroupCreate_ItemClick)

      Me.mnuCreate = New DevExpress.XtraBars.PopupMenu()


      ' The three filter items get no glyphs; their captions are set in SetLanguage.
      Me.tbbDataFilterCreate = New DevExpress.XtraBars.BarButtonItem()
      AddHandler Me.tbbDataFilterCreate.ItemClick, New ItemClickEventHandler(AddressOf Me.tbbDataFilterCreate_ItemClick)

      Me.tbbOperationFilterCreate = New DevExpress.XtraBars.BarButtonItem()
      AddHandler Me.tbbOperationFilterCreate.ItemClick, New ItemClickEventHandler(AddressOf Me.tbbOperationFilterCreate_ItemClick)

      Me.tbbOverrideFilterCreate = New DevExpress.XtraBars.BarButtonItem()
      AddHandler Me.tbbOverrideFilterCreate.ItemClick, New ItemClickEventHandler(AddressOf Me.tbbOverrideFilterCreate_ItemClick)

      Me._ContentView = New WPFContent.FiltersV()

      ' The element host makes the WPF view part of this WinForms control.
      Me.hostContent.Child = ContentView

    End Sub


#End Region

#Region "IContentControl"

    Public Overrides Sub ClearData()
      ' The view is unbound before the view model reference goes, so UpdateViewModel must run
      ' again before the next UpdateData.
      ContentView.DataContext = Nothing
      ViewModel = Nothing
    End Sub

    Public Overrides Sub Hide()
      'Ribbon
      RibbonPageGroup.Visible = False

      Me.Visible = False

      ' Map providers stop while hidden; Show starts them again.
      ContentView.HideMapProviders()
    End Sub

    Public Overrides Sub Initialize(aoRibbon As RibbonControl)
      'Ribbon pro Layout
      Me.RibbonPageGroup.AllowMinimize = False
      Me.RibbonPageGroup.ShowCaptionButton = False
      Me.RibbonPageGroup.Text = Languages.Strings.Filters
      ' The group starts hidden and appears only when Show runs.
      Me.RibbonPageGroup.Visible = False

      'Ribbon
      aoRibbon.Pages(0).Groups.Add(Me.RibbonPageGroup)

      'Add items
      'ribbon
      Me.RibbonPageGroup.ItemLinks.Add(Me.tbbGroupCreate)

      ' The popup uses the ribbon's own bar manager, so its items belong to the same ribbon as the
      ' button that opens it.
      Me.mnuCreate.Manager = aoRibbon.Manager
      Me.mnuCreate.AddItem(Me.tbbDataFilterCreate)
      Me.mnuCreate.AddItem(Me.tbbOperationFilterCreate)
      Me.mnuCreate.AddItem(Me.tbbOverrideFilterCreate)
      Me.tbbCreate.DropDownControl = mnuCreate

      ' tbbCreate is added to the ribbon's item collection and linked into the group;
      ' tbbGroupCreate is only linked.
      aoRibbon.Items.Add(tbbCreate)
      Me.RibbonPageGroup.ItemLinks.Add(tbbCreate)

    End Sub

    Public Overrides Sub SetLanguage()
      'Languages
      Me.tbbCreate.Caption = Languages.Strings.Create
      ' Fixed text, while every other caption here comes from Languages.Strings.
      Me.tbbGroupCreate.Caption = "Manage groups"
      Me.tbbDataFilterCreate.Caption = Languages.Strings.DataFilterCreate
      Me.tbbOperationFilterCreate.Caption = Languages.Strings.OperationFilterNew
      Me.tbbOverrideFilterCreate.Caption = Languages.Strings.OverrideFilterNew
    End Sub

    Public Overrides Sub Show(aoRibbon As RibbonControl)
      'Ribbon
      RibbonPageGroup.Visible = True

      Me.Visible = True

      ContentView.ShowMapProviders()
    End Sub

    Public Overrides Sub UpdateData(aoProject As Common.Project)
      ' Models update first and the view model refreshes next. Maps redraw only while visible, and
      ' a hidden control just waits for Show to start its providers again.
      ViewModel.MapVM.UpdateModels()
      ViewModel.Refresh()
      If Me.Visible Then
        ViewModel.MapVM.RedrawMaps()
      End If
      ' Captions are set again on each data update.
      SetLanguage()
    End Sub

    Public Overrides Sub UpdateViewModel(aoViewModel As ContentVM)
      ViewModel = aoViewModel
      ' The whole view model binds to the view, while ucViewer binds only its MapVM.
      ContentView.DataContext = Me.ViewModel
    End Sub

#End Region

  End Class
End Namespace
