' Code-behind for the filter editing view. It follows the FiltersVM assigned as DataContext, and
' it swaps the detail editor whenever the selected filter view model changes. It answers the view
' model's Confirm prompts with a Yes/No message box. A fixed set of map context menu items is
' built once in the constructor, and MapView_MapContextMenuRequest chooses among them by the
' selected location filter's source. Their commands convert the clicked map position from the
' map's SRS into the project's primary display SRS and write it into that filter. Tree view
' handlers cover name validation and re-sorting after edits, toggling a checkbox with Space, and
' selecting an item on right-click.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Norrilia.Common
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Map
Imports LORDATIX.GeoFramework
Imports Norrilia.Languages

Public NotInheritable Class FiltersV
    Private Property ViewModel As FiltersVM
    ''' <summary>
    ''' These menu items are created once and reused; each context menu request overwrites their
    ''' Parameter with the clicked object.
    ''' </summary>
    Private ReadOnly Property MapMenuSetStart As MenuItemVM
    Private ReadOnly Property MapMenuSetStop As MenuItemVM
    Private ReadOnly Property MapMenuAddLocation As MenuItemVM
    Private ReadOnly Property MapMenuRemoveLocation As MenuItemVM
    Private ReadOnly Property MapMenuSetCenterlineStart As MenuItemVM
    Private ReadOnly Property MapMenuSetCenterlineStop As MenuItemVM
    ''' <summary>
    ''' The old view model is unsubscribed before the new one is taken, so a discarded view model no
    ''' longer drives this view. A DataContext of Nothing leaves the view unsubscribed, while one of
    ''' any other type makes DirectCast throw.
    ''' </summary>
    Private Sub FiltersV_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If ViewModel IsNot Nothing Then
            RemoveHandler ViewModel.Confirm, AddressOf ViewModel_Confirm
            RemoveHandler ViewModel.PropertyChanged, AddressOf ViewModelPropertyChangedHandler
        End If
        ViewModel = DirectCast(DataContext, FiltersVM)
        If ViewModel IsNot Nothing Then
            AddHandler ViewModel.Confirm, AddressOf ViewModel_Confirm
            AddHandler ViewModel.PropertyChanged, AddressOf ViewModelPropertyChangedHandler
        End If
    End Sub

    ''' <summary>
    ''' A new editor view is created on every selection change. The mapping compares exact runtime
    ''' types, so a subclass of a listed view model falls to Case Else and shows no editor. Both
    ''' list filter view models share ListFilterV.
    ''' </summary>
    Private Sub ViewModelPropertyChangedHandler(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        Dim loContent As UserControl = Nothing
        If e.PropertyName = "SelectedFilterVM" Then
            If ViewModel Is Nothing OrElse ViewModel.SelectedFilterVM Is Nothing Then
                Me.FilterContent.Content = Nothing
            Else
                Select Case ViewModel.SelectedFilterVM.GetType
                    Case GetType(ColdAreaFilterVM)
                        loContent = New ColdAreaFilterV
                    Case GetType(ListFilterByteVM)
                        loContent = New ListFilterV
                    Case GetType(ListFilterInt32VM)
                        loContent = New ListFilterV
                    Case GetType(LocationFilterVM)
                        loContent = New LocationFilterV
                    Case GetType(NumericFilterVM)
                        loContent = New NumericFilterV
                    Case GetType(TimeFilterVM)
                        loContent = New TimeFilterV
                    Case GetType(FunctionFilterVM)
                        loContent = New FunctionFilterV
                    Case GetType(SelectionFilterVM)
                        loContent = New SelectionFilterV
                    Case Else
                        loContent = Nothing
                End Select
                If loContent IsNot Nothing Then
                    loContent.DataContext = ViewModel.SelectedFilterVM
                End If
            End If
            Me.FilterContent.Content = loContent
        End If
    End Sub

    ''' <summary>
    ''' Yes sets Result to True. No, or closing the box, sets it to False. The message box blocks,
    ''' so Result is filled in before the handler returns to the code that raised Confirm.
    ''' </summary>
    Private Sub ViewModel_Confirm(sender As FiltersVM, e As PromptEventArgs)
        If MessageBox.Show(e.Message, Strings.AppName, MessageBoxButton.YesNo,
                            MessageBoxImage.Warning) = MessageBoxResult.Yes Then
            e.Result = True
        Else
            e.Result = False
        End If
    End Sub

    ''' <summary>
    ''' The clicked Location is converted from the map SRS into the project's primary display SRS.
    ''' On success, X becomes the start easting and Y the start northing, written as current-culture
    ''' text.
    ''' </summary>
    Private Sub MapSetStart_Execute(obj As Object)
        Dim ldMapArgs As Location
        Dim ldPointVM As LocationFilterVM = TryCast(ViewModel.SelectedFilterVM, LocationFilterVM)
        Dim ldLatLongResult As ScalarResult = New ScalarResult
        If ldPointVM IsNot Nothing Then
            ldMapArgs = CType(obj, Location)
            ldLatLongResult = Common.Utils.ConvertLocation(ldMapArgs.Longitude, ldMapArgs.Latitude, Me.ViewModel.MapVM.MapSRS,
                                                     Me.ViewModel.CurrentProject.DisplaySRS.PrimarySRS)
        End If

        If ldLatLongResult.Result = eConversionResult.OK Then
            ldPointVM.StartEastingValue = ldLatLongResult.X.ToString(Globalization.CultureInfo.CurrentCulture)
            ldPointVM.StartNorthingValue = ldLatLongResult.Y.ToString(Globalization.CultureInfo.CurrentCulture)
        End If
    End Sub

    ''' <summary>
    ''' Same conversion as MapSetStart_Execute, but the converted X and Y go to the stop easting and
    ''' northing.
    ''' </summary>
    Private Sub MapSetStop_Execute(obj As Object)
        Dim ldMapArgs As Location
        Dim ldPointVM As LocationFilterVM = TryCast(ViewModel.SelectedFilterVM, LocationFilterVM)
        Dim ldLatLongResult As ScalarResult = New ScalarResult()

        If ldPointVM IsNot Nothing Then
            ldMapArgs = CType(obj, Location)
            ldLatLongResult = Common.Utils.ConvertLocation(ldMapArgs.Longitude, ldMapArgs.Latitude, Me.ViewModel.MapVM.MapSRS,
                                                           Me.ViewModel.CurrentProject.DisplaySRS.PrimarySRS)
        End If

        If ldLatLongResult.Result = eConversionResult.OK Then
            ldPointVM.StopEastingValue = ldLatLongResult.X.ToString(Globalization.CultureInfo.CurrentCulture)
            ldPointVM.StopNorthingValue = ldLatLongResult.Y.ToString(Globalization.CultureInfo.CurrentCulture)
        End If
    End Sub

    ''' <summary>
    ''' The custom-endpoint flag is turned on before the point is set. SetCenterlineStart receives Y
    ''' first and X second.
    ''' </summary>
    Private Sub MapSetCenterlineStart_Execute(obj As Object)

        Dim ldMapArgs As Location
        Dim ldPointVM As LocationFilterVM = TryCast(ViewModel.SelectedFilterVM, LocationFilterVM)
        Dim ldLatLongResult As ScalarResult = New ScalarResult()

        If ldPointVM IsNot Nothing Then
            ldMapArgs = CType(obj, Location)
            ldLatLongResult = Common.Utils.ConvertLocation(ldMapArgs.Longitude, ldMapArgs.Latitude, Me.ViewModel.MapVM.MapSRS,
                                                           Me.ViewModel.CurrentProject.DisplaySRS.PrimarySRS)
        End If

        If ldLatLongResult.Result = eConversionResult.OK Then
            ldPointVM.UseCustomCenterlineEndpoints = True
            ldPointVM.SetCenterlineStart(ldLatLongResult.Y, ldLatLongResult.X)
        End If
    End Sub

    ''' <summary>
    ''' Mirrors MapSetCenterlineStart_Execute for the centerline's stop point, with Y passed before
    ''' X.
    ''' </summary>
    Private Sub MapSetCenterlineStop_Execute(obj As Object)

        Dim ldMapArgs As Location
        Dim ldPointVM As LocationFilterVM = TryCast(ViewModel.SelectedFilterVM, LocationFilterVM)
        Dim ldLatLongResult As ScalarResult = New ScalarResult()

        If ldPointVM IsNot Nothing Then
            ldMapArgs = CType(obj, Location)
            ldLatLongResult = Common.Utils.ConvertLocation(ldMapArgs.Longitude, ldMapArgs.Latitude, Me.ViewModel.MapVM.MapSRS,
                                                           Me.ViewModel.CurrentProject.DisplaySRS.PrimarySRS)
        End If

        If ldLatLongResult.Result = eConversionResult.OK Then
            ldPointVM.UseCustomCenterlineEndpoints = True
            ldPointVM.SetCenterlineStop(ldLatLongResult.Y, ldLatLongResult.X)
        End If
    End Sub

    ''' <summary>
    ''' The converted point is stored together with the display SRS it was converted into, so the
    ''' filter keeps the coordinate and its reference system together.
    ''' </summary>
    Private Sub MapAddLocation_Execute(obj As Object)

        Dim ldPointVM As LocationFilterVM = TryCast(ViewModel.SelectedFilterVM, LocationFilterVM)
        If ldPointVM IsNot Nothing Then

            Dim ldMapArgs As Location = CType(obj, Location)
            Dim ldLatLongResult As ScalarResult = Common.Utils.ConvertLocation(ldMapArgs.Longitude,
                                                                               ldMapArgs.Latitude,
                                                                               Me.ViewModel.MapVM.MapSRS,
                                                                               Me.ViewModel.CurrentProject.DisplaySRS.PrimarySRS)

            If ldLatLongResult.Result = eConversionResult.OK Then
                ldPointVM.SelectedFilter.AddLocation(ldLatLongResult.X, ldLatLongResult.Y, Me.ViewModel.CurrentProject.DisplaySRS.PrimarySRS)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only a click on an existing MapPoint removes anything, and its DataIndex selects which
    ''' location the filter drops.
    ''' </summary>
    Private Sub MapRemoveLocation_Execute(obj As Object)

        Dim ldPointVM As LocationFilterVM = TryCast(ViewModel.SelectedFilterVM, LocationFilterVM)
        Dim ldPointName As MapPoint = TryCast(obj, MapPoint)

        If ldPointVM IsNot Nothing AndAlso ldPointName IsNot Nothing Then
            ldPointVM.SelectedFilter.RemoveLocation(ldPointName.DataIndex)
        End If
    End Sub

    ''' <summary>
    ''' Menu items are added only when the selected node is a location filter. For GagePoints, a
    ''' right-click on empty map (a Location, with no items yet) offers Add Location plus both
    ''' centerline items. A right-click on an existing MapPoint offers only Remove Location, because
    ''' the centerline items need a Location. AlignmentDrawingPortion offers Set Start and Set Stop
    ''' for any sender. An exclusion filter never gets the centerline items.
    ''' </summary>
    Private Sub MapView_MapContextMenuRequest(ByVal aoSender As Object, ByVal aoItems As ObjectModel.Collection(Of MenuItemVM))
        Dim ldFilter As LocationFilterVM = Nothing
        Dim lbCanSetCenterline As Boolean
        If ViewModel.SelectedNode IsNot Nothing Then
            If ViewModel.SelectedNode.ItemType = FilterNode.eItemType.LocationFilter Then
                ldFilter = TryCast(ViewModel.SelectedFilterVM, LocationFilterVM)
            End If
        End If
        If ldFilter IsNot Nothing Then
            Select Case ldFilter.SelectedFilter.Source.GetValue()
                Case eLocationFilterSource.CustomPoints, eLocationFilterSource.PavementBoundariesCustomPoints
                    lbCanSetCenterline = True
                Case eLocationFilterSource.Custom, eLocationFilterSource.GagePoints
                    ' Add Location is offered only when no other handler has put items into the
                    ' menu already.
                    If aoItems.Count = 0 AndAlso TypeOf aoSender Is Location Then
                        Me.MapMenuAddLocation.Parameter = aoSender
                        aoItems.Add(Me.MapMenuAddLocation)
                    End If
                    If TypeOf aoSender Is MapPoint Then
                        Me.MapMenuRemoveLocation.Parameter = aoSender
                        aoItems.Add(Me.MapMenuRemoveLocation)
                    End If
                    If ldFilter.SelectedFilter.Source.GetValue = eLocationFilterSource.GagePoints Then
                        lbCanSetCenterline = True
                    End If
                Case eLocationFilterSource.AlignmentDrawingPortion
                    Me.MapMenuSetStart.Parameter = aoSender
                    aoItems.Add(Me.MapMenuSetStart)
                    Me.MapMenuSetStop.Parameter = aoSender
                    aoItems.Add(Me.MapMenuSetStop)
            End Select
            If ldFilter.SelectedFilter.IsExclusion.GetValue() Then
                lbCanSetCenterline = False
            End If
            If lbCanSetCenterline AndAlso TypeOf aoSender Is Location Then
                Me.MapMenuSetCenterlineStart.Parameter = aoSender
                aoItems.Add(Me.MapMenuSetCenterlineStart)
                Me.MapMenuSetCenterlineStop.Parameter = aoSender
                aoItems.Add(Me.MapMenuSetCenterlineStop)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Once a name edit is committed, the node is moved to its sorted place when its parent
    ''' enforces sorting. A parent that is Nothing makes the condition Nothing, which If treats as
    ''' False.
    ''' </summary>
    Private Sub TreeView_Edited(sender As Object, e As RadTreeViewItemEditedEventArgs)
        Dim loFilterNode As FilterNode = TryCast(e.NewValue, FilterNode)
        If loFilterNode IsNot Nothing Then
            Dim loParent As FilterNode = TryCast(loFilterNode.Parent, FilterNode)
            If loParent?.EnforceSort Then
                loParent.Sort(loFilterNode)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A node can ask to be edited before its tree container exists; the edit starts once the
    ''' container is prepared. The flag is cleared first so that preparing the same item again does
    ''' not restart editing.
    ''' </summary>
    Private Sub TreeView_ItemPrepared(ByVal sender As Object, ByVal e As RadTreeViewItemPreparedEventArgs)
        Dim ldItem As TreeNodeVMBase = TryCast(e.PreparedItem.Item, TreeNodeVMBase)
        If ldItem?.EditRequested Then
            ldItem.EditRequested = False
            Me.EditSelected()
        End If
    End Sub

    ''' <summary>
    ''' Space toggles the checkbox only outside edit mode, so a space typed into a name being edited
    ''' is not turned into a check toggle.
    ''' </summary>
    Private Sub TreeView_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If ViewModel.SelectedNode IsNot Nothing AndAlso
           Not ViewModel.SelectedNode.IsInEditMode AndAlso
           ViewModel.SelectedNode.CheckboxIsEnabled AndAlso
           e.Key = Key.Space Then
            ViewModel.SelectedNode.IsChecked = Not ViewModel.SelectedNode.IsChecked
        End If
    End Sub

    ''' <summary>
    ''' The new name is checked against the node's siblings in its parent's Children, with the
    ''' node's key passed along. On failure the edit on the selected container is cancelled.
    ''' </summary>
    Private Sub TreeView_PreviewEdited(sender As Object, e As RadTreeViewItemEditedEventArgs)
        Dim loFilterNode As FilterNode = DirectCast(e.NewValue, FilterNode)

        If Not FiltersVM.ValidateName(loFilterNode.Key, loFilterNode.Parent.Children, loFilterNode.Text) Then
            Me.tvFilters.SelectedContainer.CancelEdit()
        End If
    End Sub

    Private Sub TreeView_OnPreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' select the item that is being clicked by mouse before the context menu of the treeview is opened 
        Dim tvItem As RadTreeViewItem = VisualUpwardSearch(TryCast(e.OriginalSource, DependencyObject))
        If tvItem IsNot Nothing Then
            tvItem.Focus()
            tvItem.IsSelected = True
            ' Marking the event handled stops further processing of this mouse press, but only
            ' when the click landed on a tree item.
            e.Handled = True
        End If
    End Sub
#Region "Public interface"

    ''' <summary>
    ''' The menu items are built after InitializeComponent, because the MapView it creates is needed
    ''' for the AddHandler at the end. Each command passes the menu item's Parameter through to the
    ''' matching Execute method.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _MapMenuSetStart = New MenuItemVM
        MapMenuSetStart.DisplayName = Strings.SublotsSetStart
        MapMenuSetStart.MenuCommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of Object)(AddressOf MapSetStart_Execute)
        _MapMenuSetStop = New MenuItemVM
        MapMenuSetStop.DisplayName = Strings.SublotsSetStop
        MapMenuSetStop.MenuCommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of Object)(AddressOf MapSetStop_Execute)
        _MapMenuAddLocation = New MenuItemVM
        MapMenuAddLocation.DisplayName = Strings.AddLocation
        MapMenuAddLocation.MenuCommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of Object)(AddressOf MapAddLocation_Execute)
        _MapMenuRemoveLocation = New MenuItemVM
        MapMenuRemoveLocation.DisplayName = Strings.RemoveLocation
        MapMenuRemoveLocation.MenuCommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of Object)(AddressOf MapRemoveLocation_Execute)
        _MapMenuSetCenterlineStart = New MenuItemVM
        MapMenuSetCenterlineStart.DisplayName = Strings.SetCenterlineStart
        MapMenuSetCenterlineStart.MenuCommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of Object)(AddressOf MapSetCenterlineStart_Execute)
        _MapMenuSetCenterlineStop = New MenuItemVM
        MapMenuSetCenterlineStop.DisplayName = Strings.SetCenterlineStop
        MapMenuSetCenterlineStop.MenuCommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of Object)(AddressOf MapSetCenterlineStop_Execute)
        AddHandler Me.MapView.MapContextMenuRequest, AddressOf MapView_MapContextMenuRequest
    End Sub

    ''' <summary>
    ''' Bringing the path into view first lets the item's container be found. If no container is
    ''' found, no edit begins.
    ''' </summary>
    Private Sub EditSelected()
        If ViewModel.SelectedNode IsNot Nothing Then
            Dim lsPath As String = ViewModel.SelectedNode.GetPath
            Me.tvFilters.BringPathIntoView(lsPath)
            Dim loContainer As RadTreeViewItem = Me.tvFilters.ContainerFromItemRecursive(ViewModel.SelectedNode)
            If loContainer IsNot Nothing Then
                loContainer.Focus()
                loContainer.BeginEdit()
            End If
        End If
    End Sub

    Public Sub ShowMapProviders()
        Me.MapView.ShowProviders()
    End Sub

    Public Sub HideMapProviders()
        Me.MapView.HideProviders()

    End Sub

#End Region


    ''' <summary>
    ''' Walks up the visual parents until it reaches a RadTreeViewItem. It returns Nothing when the
    ''' click lies outside every tree item.
    ''' </summary>
    Private Overloads Shared Function VisualUpwardSearch(source As DependencyObject) As RadTreeViewItem
        While (source IsNot Nothing) AndAlso Not TypeOf source Is RadTreeViewItem
            source = VisualTreeHelper.GetParent(source)
        End While

        Return TryCast(source, RadTreeViewItem)
    End Function

End Class

''' <summary>
''' Carries a confirmation message to the handler. Result stays False unless a handler sets it.
''' </summary>
Public NotInheritable Class PromptEventArgs
    Inherits EventArgs

    Public Sub New(ByVal asMessage As String)
        _Message = asMessage
    End Sub
    Public Property Result As Boolean
    Public ReadOnly Property Message As String
End Class
