' Hosts the spot-test content control and its own ribbon group, which holds add, remove and paste
' buttons. Initialize builds the group once on the first ribbon page. Show and Hide then toggle
' the group, the control and the map providers together. UpdateViewModel binds a SpotTestsVM as
' the content's DataContext and subscribes to its PropertyChanged, which drives whether Remove is
' enabled. Show and UpdateData use ViewModel without a null check, so UpdateViewModel has to run
' before them. After ClearData, it has to run again.
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports LORDATIX
Imports Norrilia.Common
Imports Norrilia.Reports
Imports Norrilia.WPFContent

Namespace Norrilia.WinForms
Friend NotInheritable Class SpotTestsV

    ''' <summary>
    ''' Source tag passed with each trace entry written by the button handlers.
    ''' </summary>
    Private Const csName As String = NameOf(SpotTestsV)

#Region "Ribbon"
    Private WithEvents tbbAddLocation As New BarButtonItem
    ''' <summary>
    ''' Starts disabled; ViewModel_PropertyChanged enables it once a selection allows removal.
    ''' </summary>
    Private WithEvents tbbRemoveLocation As New BarButtonItem With {.Enabled = False}
    Private WithEvents tbbPasteLocations As New BarButtonItem

    Private Sub tbbAddLocation_ItemClick(ByVal sender As System.Object, ByVal e As ItemClickEventArgs) Handles tbbAddLocation.ItemClick
        Workspace.EventLog.AddTrace(csName, "tbbAddLocation_ItemClick")
        ' Adding goes straight through the view model with a fresh, empty SpotTest.
        ViewModel.Add(New SpotTest)
    End Sub

    Private Sub tbbPasteLocations_ItemClick(ByVal sender As System.Object, ByVal e As ItemClickEventArgs) Handles tbbPasteLocations.ItemClick
        Workspace.EventLog.AddTrace(csName, "tbbPasteLocations_ItemClick")
        ' Paste and remove are delegated to the content control, which works against its own
        ' selection.
        ContentV.PasteLocations_Click()
    End Sub

    Private Sub tbbRemoveLocation_ItemClick(ByVal sender As System.Object, ByVal e As ItemClickEventArgs) Handles tbbRemoveLocation.ItemClick
        Workspace.EventLog.AddTrace(csName, "tbbRemoveLocation_ItemClick")
        ContentV.Remove_Click()
    End Sub
#End Region

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Overrides Sub Hide()
        RibbonPageGroup.Visible = False
        Me.Visible = False
        ContentV.HideMapProviders()
    End Sub

    ''' <summary>
    ''' The ribbon argument is not used here. Alignments are reloaded before drawing so the points
    ''' reflect current data.
    ''' </summary>
    Public Overrides Sub Show(ByVal aoRibbon As RibbonControl)
        RibbonPageGroup.Visible = True
        Me.Visible = True
        ContentV.ShowMapProviders()
        ViewModel.LoadAlignments()
        ViewModel.DrawPoints()
    End Sub

    Public Overrides Sub Initialize(ByVal aoRibbon As RibbonControl)
        RibbonPageGroup.AllowMinimize = False
        RibbonPageGroup.Name = Languages.Strings.SpotTests
        RibbonPageGroup.ShowCaptionButton = False
        RibbonPageGroup.Visible = False
        ' The group starts hidden and is attached to the first page; Show makes it visible.
        aoRibbon.Pages(0).Groups.Add(RibbonPageGroup)

        tbbAddLocation.Glyph = Utils.LoadResourceAsImage("Add_16.png")
        tbbAddLocation.RibbonStyle = RibbonItemStyles.Large
        ' Each button is registered with the ribbon's Items and linked into the group, the pattern
        ' repeated below.
        aoRibbon.Items.Add(tbbAddLocation)
        RibbonPageGroup.ItemLinks.Add(tbbAddLocation)

        tbbRemoveLocation.Glyph = Utils.LoadResourceAsImage("Remove_16.png")
        tbbRemoveLocation.RibbonStyle = RibbonItemStyles.Large
        aoRibbon.Items.Add(tbbRemoveLocation)
        RibbonPageGroup.ItemLinks.Add(tbbRemoveLocation)

        tbbPasteLocations.Glyph = Utils.LoadResourceAsImage("Paste_16.png")
        tbbPasteLocations.RibbonStyle = RibbonItemStyles.Large
        aoRibbon.Items.Add(tbbPasteLocations)
        RibbonPageGroup.ItemLinks.Add(tbbPasteLocations)

    End Sub

    ''' <summary>
    ''' Also called at the end of UpdateData, so captions follow the current language after each
    ''' data refresh.
    ''' </summary>
    Public Overrides Sub SetLanguage()
        RibbonPageGroup.Text = Languages.Strings.SpotTests
        tbbAddLocation.Caption = Languages.Strings.Add
        tbbRemoveLocation.Caption = Languages.Strings.Remove
        tbbPasteLocations.Caption = Languages.Strings.Paste
    End Sub

    Public Overrides Sub ClearData()
        ' The null-conditional covers a view that never received a view model.
        ViewModel?.Groups.Clear()
        ContentV.DataContext = Nothing
        ' Unsubscribing before dropping the reference keeps the discarded view model from calling
        ' back into this view.
        If ViewModel IsNot Nothing Then RemoveHandler ViewModel.PropertyChanged, AddressOf ViewModel_PropertyChanged
        ViewModel = Nothing
    End Sub

    Public Overrides Sub UpdateData(ByVal aoProject As Norrilia.Common.Project)
        ' Always refreshes. Drawing happens only while visible; a hidden view redraws its points
        ' when Show runs.
        ViewModel.Refresh(True, True)
        If Visible Then
            ViewModel.DrawPoints()
            ViewModel.MapVM.RedrawMaps()
        End If
        SetLanguage()
    End Sub

    Private Property ViewModel As SpotTestsVM

    Private Sub ViewModel_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            ' Remove is enabled only when the selected spot test belongs to the selected group.
            ' With no group selected, bEnabled keeps its default False.
            Case NameOf(ViewModel.SelectedSpotTest), NameOf(ViewModel.SelectedGroup)
                Dim bEnabled As Boolean
                If ViewModel.SelectedGroup IsNot Nothing Then
                    bEnabled = ViewModel.SelectedGroup.Items.Contains(ViewModel.SelectedSpotTest)
                End If
                tbbRemoveLocation.Enabled = bEnabled
        End Select
    End Sub

    Public Overrides Sub UpdateViewModel(aoViewModel As ContentVM)
        ' Detaching from the previous view model first means repeated calls never leave a handler
        ' on an old instance or subscribe twice.
        If ViewModel IsNot Nothing Then RemoveHandler ViewModel.PropertyChanged, AddressOf ViewModel_PropertyChanged
        ' DirectCast throws if the supplied view model is not a SpotTestsVM.
        ViewModel = DirectCast(aoViewModel, SpotTestsVM)
        ContentV.DataContext = ViewModel
        AddHandler ViewModel.PropertyChanged, AddressOf ViewModel_PropertyChanged
    End Sub
End Class
End Namespace
