' Hosts the spot-tests content inside a ribbon group with add, remove and paste buttons, and
' forwards their clicks to a view model or to the embedded content view ContentV. Initialize must
' run first, because it builds the ribbon group and inserts it into the ribbon; Show and Hide
' later toggle that group. UpdateViewModel stores the passed view model, binds it to ContentV and
' subscribes to its property changes, which keep the remove button's enabled state in sync with
' the selection. ClearData detaches and drops the view model, so UpdateViewModel has to run again
' before Show, UpdateData or the add button touch it.
Imports DevExpress.XtraBars

Imports Norrilia.Common
Imports Norrilia.Common.Utils
Imports Norrilia.Languages
Imports Norrilia.Reports
Imports Norrilia.WPFContent
Imports Norrilia.WPFContent.TelemetryHelpers

Friend NotInheritable Class SpotTestsV : Inherits Norrilia.WinForms.IContentControl

    ''' <summary>
    ''' Used as the prefix of telemetry activity names.
    ''' </summary>
    Private Const csName As String = NameOf(SpotTestsV)

#Region "Components"

    Private WithEvents tbbAddLocation As New BarButtonItem
    ''' <summary>
    ''' Starts disabled. ViewModel_PropertyChanged enables it only while the selected spot test
    ''' belongs to the selected group.
    ''' </summary>
    Private WithEvents tbbRemoveLocation As New BarButtonItem With {.Enabled = False}
    Private WithEvents tbbPasteLocations As BarButtonItem = New DevExpress.XtraBars.BarButtonItem()

#End Region ' Components

#Region "Variables"

    ''' <summary>
    ''' Becomes Nothing after ClearData. Show, UpdateData and the add handler use it without a null
    ''' check.
    ''' </summary>
    Private Property ViewModel As WPFContent.SpotTestsVM

#End Region ' Variables

#Region "Events"

    Private Sub tbbAddLocation_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbAddLocation.ItemClick

        ViewModel.Add(New SpotTest)

    End Sub

    Private Sub tbbPasteLocations_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbPasteLocations.ItemClick

        ' The Using block ends the telemetry activity when the paste returns or throws.
        Using operation = TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(tbbPasteLocations_ItemClick)}")

            ContentV.PasteLocations_Click()

        End Using

    End Sub

    Private Sub tbbRemoveLocation_ItemClick(sender As Object, e As ItemClickEventArgs) Handles tbbRemoveLocation.ItemClick

        ContentV.Remove_Click()

    End Sub

#End Region ' Events

#Region "Constructor"

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

#End Region ' Constructor

#Region "Methods"

#Region "Public"

    Public Overrides Sub Hide()

        ' The group's buttons are hidden together with the control, so they cannot act on content
        ' that is not shown.
        Me.RibbonPageGroup.Visible = False
        Me.Visible = False

        ContentV.HideMapProviders()

    End Sub

    Public Overrides Sub Show(ByVal aoRibbon As DevExpress.XtraBars.Ribbon.RibbonControl)

        Me.RibbonPageGroup.Visible = True
        Me.Visible = True

        ContentV.ShowMapProviders()

        ' Alignments are reloaded on every Show, before the points are drawn.
        ViewModel.LoadAlignments()
        ViewModel.DrawPoints()

    End Sub

    Public Overrides Sub Initialize(ByVal aoRibbon As DevExpress.XtraBars.Ribbon.RibbonControl)

        Me.RibbonPageGroup.AllowMinimize = False
        Me.RibbonPageGroup.Name = Strings.SpotTests
        Me.RibbonPageGroup.ShowCaptionButton = False
        ' The group stays hidden until Show makes it visible.
        Me.RibbonPageGroup.Visible = False

        aoRibbon.Pages(0).Groups.Add(Me.RibbonPageGroup)

        ' tbbAddLocation.
        Me.tbbAddLocation.Glyph = Utils.LoadResourceAsImage("Add_16.png")
        Me.tbbAddLocation.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithText

        ' Each button is registered with the ribbon's items and then linked into this group. The
        ' two buttons below follow the same pattern.
        aoRibbon.Items.Add(Me.tbbAddLocation)
        Me.RibbonPageGroup.ItemLinks.Add(Me.tbbAddLocation)

        ' "tbbRemoveLocation.
        Me.tbbRemoveLocation.Glyph = Utils.LoadResourceAsImage("Remove_16.png")
        Me.tbbRemoveLocation.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithText

        aoRibbon.Items.Add(Me.tbbRemoveLocation)
        Me.RibbonPageGroup.ItemLinks.Add(Me.tbbRemoveLocation)

        ' tbbPasteLocations.
        Me.tbbPasteLocations.Glyph = Utils.LoadResourceAsImage("Paste_16.png")
        Me.tbbPasteLocations.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithText

        aoRibbon.Items.Add(Me.tbbPasteLocations)
        Me.RibbonPageGroup.ItemLinks.Add(Me.tbbPasteLocations)

    End Sub

    Public Overrides Sub SetLanguage()

        Me.RibbonPageGroup.Text = Strings.SpotTests
        Me.tbbAddLocation.Caption = Strings.Add
        Me.tbbRemoveLocation.Caption = Strings.Remove

        Me.tbbPasteLocations.Caption = Strings.Paste

    End Sub

    ''' <summary>
    ''' Unsubscribing before dropping the reference means the old view model no longer calls back
    ''' into this control.
    ''' </summary>
    Public Overrides Sub ClearData()

        If ViewModel IsNot Nothing Then
            RemoveHandler ViewModel.PropertyChanged, AddressOf Me.ViewModel_PropertyChanged
            ViewModel.Groups.Clear()
        End If
        ContentV.DataContext = Nothing
        ViewModel = Nothing

    End Sub

    Public Overrides Sub UpdateData(aoProject As Common.Project)

        ' The view model is refreshed even while hidden. Drawing is skipped then, and Show redraws
        ' the points when the control appears.
        ViewModel.Refresh(True, True)

        If Me.Visible Then

            ' Перерисовка точек.
            ViewModel.DrawPoints()

            ' Земля.
            ViewModel.MapVM.RedrawMaps()

        End If

        ' Нужно для того, чтобы заменить строки с пустым текстом.
        SetLanguage()

    End Sub

#End Region ' Public

#Region "Private"

    Private Sub ViewModel_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)

        ' Only changes to the selection affect the remove button.
        Select Case e.PropertyName

            Case NameOf(ViewModel.SelectedSpotTest), NameOf(ViewModel.SelectedGroup)
                ' Stays False when no group is selected. For example, a group holding tests A and
                ' B with B selected gives True, while no group or a test outside that group gives
                ' False.
                Dim lbEnabled As Boolean
                If ViewModel.SelectedGroup IsNot Nothing Then
                    lbEnabled = ViewModel.SelectedGroup.Items.Contains(ViewModel.SelectedSpotTest)
                End If
                Me.tbbRemoveLocation.Enabled = lbEnabled

        End Select

    End Sub

#End Region ' Private

#Region "Public Overrides"

    Public Overrides Sub UpdateViewModel(aoViewModel As Reports.ContentVM)

        ' Detaching from the previous view model keeps repeated calls from stacking subscriptions
        ' and stops a replaced view model from updating the buttons.
        If ViewModel IsNot Nothing Then
            RemoveHandler ViewModel.PropertyChanged, AddressOf Me.ViewModel_PropertyChanged
        End If
        ViewModel = aoViewModel

        ' The view model is bound to the content view before the handler is attached.
        Me.ContentV.DataContext = ViewModel

        AddHandler ViewModel.PropertyChanged, AddressOf Me.ViewModel_PropertyChanged

    End Sub

#End Region ' Public Overrides

#End Region ' Methods

End Class
