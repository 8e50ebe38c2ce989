' Code-behind for a map view that turns mouse and context-menu input into calls on its MapChildVM
' view model and manages the map control's provider list. The mouse handlers convert screen
' positions to geographic coordinates, store them in ViewModel.MouseLocation, and then call
' view-model methods according to the interaction mode. In Normal mode, a MapPoint under the
' cursor is captured on button down, dragged on mouse move and released on button up.
' DataContextChanged swaps the data provider and rewires the SearchLocation event. ShowProviders
' defers UpdateBaseProvider, which removes stale basemap providers and inserts the view model's
' basemaps at the front.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Map
Imports Telerik.Windows.Media.Imaging
Imports Norrilia.Common
Imports Norrilia.Reports
Imports Norrilia.WPFContent.Map
Imports LORDATIX
Imports Norrilia.Languages
Imports LORDATIX.UI
Imports LORDATIX.UI.Win

Public NotInheritable Partial Class MapChildV

    ''' <summary>
    ''' Prefix for telemetry activity names, giving names such as "MapChildV.MapToFile_Click".
    ''' </summary>
    Private Const csName As String = "MapChildV"
    ''' <summary>
    ''' Lets the host fill aoItems when the context menu opens; the sender argument is the first map
    ''' item under the mouse, or the mouse Location when nothing is there.
    ''' </summary>
    Public Event MapContextMenuRequest(ByVal aoSender As Object, ByVal aoItems As Collection(Of MenuItemVM))
    Private Property ViewModel As MapChildVM
    ''' <summary>
    ''' One Search entry is reused on every context menu; its parameter and command are refreshed
    ''' each time the menu opens.
    ''' </summary>
    Private ReadOnly Property MapMenuSearch As MenuItemVM
    ''' <summary>
    ''' The MapPoint being dragged in Normal mode: set on button down, moved on mouse move and
    ''' cleared on button up.
    ''' </summary>
    Private Property SelectedItem As MapPoint

    Public Sub New()
        InitializeComponent()
        ' Assigns the backing field directly because the read-only auto property has no setter.
        _MapMenuSearch = New MenuItemVM()
        MapMenuSearch.DisplayName = Strings.Search
        AddHandler DataContextChanged, AddressOf MapChildV_DataContextChanged
    End Sub

    ''' <summary>
    ''' Mirrors the control's rendered size into the view model, and does nothing while no view
    ''' model is bound.
    ''' </summary>
    Private Sub ucMap_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs) Handles ucMap.SizeChanged
        If (ViewModel IsNot Nothing) Then
            ViewModel.ActualHeight = ucMap.ActualHeight
            ViewModel.ActualWidth = ucMap.ActualWidth
        End If
    End Sub

    Private Sub mnuMap_ContextMenuOpening(ByVal sender As Object, ByVal e As ContextMenuEventArgs)
        ' Hit-tests at the last location recorded by MouseMove, and copies the results into a list
        ' so the first hit can be indexed.
        Dim loList As New List(Of Object)(ucDynamicItems.GetItemsInLocation(ViewModel.MouseLocation))
        ' Clearing first means host handlers always start from an empty collection.
        ViewModel.ContextMenuItems.Clear()
        If (loList.Count = 0) Then
            RaiseEvent MapContextMenuRequest(ViewModel.MouseLocation, ViewModel.ContextMenuItems)
        Else
            RaiseEvent MapContextMenuRequest(loList(0), ViewModel.ContextMenuItems)
        End If

        ' A Nothing entry goes between the host items and Search only when host items exist, so an
        ' empty host result gives a menu with Search alone.
        If (ViewModel.ContextMenuItems.Count > 0) Then
            ViewModel.ContextMenuItems.Add(CType(Nothing, MenuItemVM))
        End If
        ' Search targets the clicked location through the view model's ContextSearch command.
        MapMenuSearch.Parameter = ViewModel.MouseLocation
        MapMenuSearch.MenuCommand = ViewModel.ContextSearch
        ViewModel.ContextMenuItems.Add(MapMenuSearch)
    End Sub

    Private Sub MapControl_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' In Ruler and ZoomSelection modes, marking the event handled stops it from routing
        ' further, so the view model alone reacts to the press.
        Select Case ViewModel.InteractionMode
            Case eInteractionMode.Ruler
                e.Handled = True
                ViewModel.MouseLocation = Location.GetCoordinates(ucMap, e.GetPosition(ucMap))
                ViewModel.MapMouseLeftButtonDown_Execute()
            Case eInteractionMode.ZoomSelection
                e.Handled = True
                ViewModel.MouseLocation = Location.GetCoordinates(ucMap, e.GetPosition(ucMap))
                ViewModel.MapMouseLeftButtonDown_Execute()
            Case eInteractionMode.Normal
                ' In Normal mode, the first MapPoint at the current mouse location is captured for
                ' dragging; other item types are skipped, and with no point the event stays
                ' unhandled.
                Dim loObjects As New List(Of Object)(ucDynamicItems.GetItemsInLocation(ViewModel.MouseLocation))
                For Each loObj As Object In loObjects
                    If (TypeOf (loObj) Is MapPoint) Then
                        SelectedItem = CType(loObj, MapPoint)
                        e.Handled = True
                        Exit For
                    End If
                Next
        End Select
    End Sub

    Private Sub MapControl_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Select Case ViewModel.InteractionMode
            Case eInteractionMode.Ruler
                e.Handled = True
                ViewModel.MouseLocation = Location.GetCoordinates(ucMap, e.GetPosition(ucMap))
                ViewModel.MapMouseLeftButtonUp_Execute()
            Case eInteractionMode.ZoomSelection
                e.Handled = True
                ' Zoom selection is one-shot: the mode goes back to Normal before zooming.
                ViewModel.InteractionMode = eInteractionMode.Normal
                ViewModel.MouseLocation = Location.GetCoordinates(ucMap, e.GetPosition(ucMap))
                ' The selection box's pixel size comes from projecting its northwest and southeast
                ' corners to screen points and taking absolute differences, so corners at (100,50)
                ' and (300,200) give Width 200 and Height 150; this size and the box center go to
                ' ZoomToExtent.
                Dim loSizeD As New SizeD
                loSizeD.Height = Math.Abs(ViewModel.MapZoomSelection.GeoBounds.Northwest.GetPoint(ucMap).Y - ViewModel.MapZoomSelection.GeoBounds.Southeast.GetPoint(ucMap).Y)
                loSizeD.Width = Math.Abs(ViewModel.MapZoomSelection.GeoBounds.Northwest.GetPoint(ucMap).X - ViewModel.MapZoomSelection.GeoBounds.Southeast.GetPoint(ucMap).X)
                ViewModel.ZoomToExtent(loSizeD, ViewModel.MapZoomSelection.GeoBounds.Center)
            Case eInteractionMode.Normal
                'End Move Map Point in Alignment editor
                If (SelectedItem IsNot Nothing) Then
                    ' Ends the drag started on button down, so later mouse moves no longer
                    ' relocate the point.
                    SelectedItem.IsMoving = False
                    SelectedItem = Nothing
                End If
        End Select
    End Sub

    Private Sub MapControl_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Mouse moves can arrive before a DataContext is set.
        If (ViewModel Is Nothing) Then Exit Sub
        ViewModel.MouseLocation = Location.GetCoordinates(ucMap, e.GetPosition(ucMap))
        ' While a MapPoint is captured, it follows the cursor and is flagged IsMoving.
        If (SelectedItem IsNot Nothing) Then
            SelectedItem.IsMoving = True
            SelectedItem.Location = ViewModel.MouseLocation
        End If
        ViewModel.MapMouseMove_Execute()
    End Sub

    Private Sub MapToClipboard_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Renders to an in-memory PNG and decodes it again to get a bitmap frame for the
        ' clipboard; the stream must be rewound first because writing leaves its position at the
        ' end.
        Using loStream As New MemoryStream()
            ucMap.ExportToImage(loStream, New PngBitmapEncoder())
            loStream.Seek(0, SeekOrigin.Begin)
            Dim loDecoder As New PngBitmapDecoder(loStream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.Default)
            Clipboard.SetImage(loDecoder.Frames(0))
        End Using
    End Sub

    Private Sub MapToFile_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim lsFileName As String = WpfUtils.AskFileSaveName(Application.Current.MainWindow, ".png", "PNG (*.png)|*.png", String.Empty)
        ' An empty or Nothing name skips the export.
        If Not String.IsNullOrEmpty(lsFileName) Then
            Using loInstrumentation As Activity = TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(MapToFile_Click)}")
                ucMap.ExportToImage(lsFileName, New PngBitmapEncoder())
            End Using
        End If
    End Sub

    Private Sub mnuLegendCustomize_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Using loInstrumentation As Activity = TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(mnuLegendCustomize_Click)}")
            ' The editor works on its own CustomizeLegendVM built from the selected legend;
            ' changes reach the map only through CustomizeLegendV_Closed.
            Dim loVM As New CustomizeLegendVM(ViewModel.SelectedLegendVM)
            Dim loV As New CustomizeLegend()
            AddHandler loV.Closed, AddressOf CustomizeLegendV_Closed
            loV.DataContext = loVM
            loV.Show(WindowsUtils.FindParentForm(Me))
        End Using
    End Sub

    Private Sub CustomizeLegendV_Closed(ByVal sender As Object, ByVal e As EventArgs)
        ' The sender is the closed window, whose DataContext is the CustomizeLegendVM assigned
        ' before Show.
        Dim loVM As CustomizeLegendVM = CType(CType(sender, Window).DataContext, CustomizeLegendVM)
        If (loVM.Accepted) Then
            ViewModel.ApplyLegendChanges(loVM)
        End If
    End Sub

    Private Sub SearchCenter_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Using loInstrumentation As Activity = TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(SearchCenter_Click)}")
            ' Searches around the current map center rather than a clicked point.
            Dim loSearchVM As DataSearchVM = ViewModel.CreateSearchVM(ViewModel.Center)
            Dim loSearchV As New DataSearchV With {
                .DataContext = loSearchVM
            }
            loSearchV.Show(WindowsUtils.FindParentForm(Me))
        End Using
    End Sub

    Private Sub MapChildV_DataContextChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
        If (ViewModel IsNot Nothing) Then
            ' Detaches from the outgoing view model first so its SearchLocation event no longer
            ' reaches this view.
            RemoveHandler ViewModel.SearchLocation, AddressOf SearchLocationHandler
        End If
        ' When the DataContext is cleared, the data provider at index 1 (if two exist) and the
        ' base provider at index 0 are removed and disposed, and the view model is dropped.
        If (e.NewValue Is Nothing) Then
            If (ucMap.Providers.Count = 2) Then
                Dim loProvider As MapProviderBase = ucMap.Providers(1)
                ucMap.Providers.Remove(loProvider)
                loProvider.Dispose()
            End If
            Dim loBaseProvider As MapProviderBase = ucMap.Providers(0)
            ucMap.Providers.Remove(loBaseProvider)
            loBaseProvider.Dispose()
            ViewModel = Nothing
            Exit Sub
        End If

        ' When switching view models, the previous data provider at index 1 is removed without
        ' being disposed before the new one is added.
        If (ucMap.Providers.Count = 2) Then
            Dim loProvider As MapProviderBase = ucMap.Providers(1)
            ucMap.Providers.Remove(loProvider)
        End If
        ViewModel = TryCast(e.NewValue, MapChildVM)
        If (ViewModel IsNot Nothing AndAlso ViewModel.DataProvider IsNot Nothing) Then
            ucMap.Providers.Add(ViewModel.DataProvider)
        End If
        ' Wheel zoom is enabled only when the map has at least one provider.
        If (ucMap.Providers.Count > 0) Then
            ViewModel.MouseWheelMode = MouseWheelBehavior.Zoom
        Else
            ViewModel.MouseWheelMode = MouseWheelBehavior.None
        End If
        ViewModel.ActualHeight = ucMap.ActualHeight
        ViewModel.ActualWidth = ucMap.ActualWidth

        AddHandler ViewModel.SearchLocation, AddressOf SearchLocationHandler
    End Sub

    ''' <summary>
    ''' Clicking a cluster toggles it between expanded and collapsed; expanding also clears
    ''' HideExpanded, and the click is always marked handled.
    ''' </summary>
    Private Sub ExpandCluster(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim loControl As FrameworkElement = TryCast(sender, FrameworkElement)
        If (loControl IsNot Nothing) Then
            Dim loCluster = TryCast(loControl.DataContext, ClusterData)
            If (loCluster IsNot Nothing) Then
                If (loCluster.ClusterState = ClusterState.Expanded) Then
                    loCluster.ClusterState = ClusterState.Collapsed
                Else
                    loCluster.HideExpanded = False
                    loCluster.ClusterState = ClusterState.Expanded
                End If
            End If
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Opens a search window for the location raised by the view model; any exception is recorded
    ''' instead of propagating back to the raiser.
    ''' </summary>
    Private Sub SearchLocationHandler(ByVal sender As MapChildVM, ByVal aLocation As Location)
        Try
            Dim loVM As DataSearchVM = ViewModel.CreateSearchVM(aLocation)
            Dim loV As New DataSearchV With {
                .DataContext = loVM
            }
            loV.Show(WindowsUtils.FindParentForm(Me))
        Catch ex As Exception
            Instrumentation.AddException(Of MapChildV)(ex)
        End Try

    End Sub

    Friend Sub ShowProviders()
        If (ViewModel Is Nothing) OrElse (Not ViewModel.IsEnabled) Then Exit Sub

        ' Visibility and redrawing happen immediately, while the base provider refresh is queued
        ' at ContextIdle priority.
        ViewModel.IsVisible = True
        ViewModel.DrawMapWrapper()

        'When MapChildV is added into ComboBox, the Map control seems to be weird
        Application.Current.Dispatcher.BeginInvoke(New Action(AddressOf UpdateBaseProvider), Windows.Threading.DispatcherPriority.ContextIdle)

    End Sub

    Friend Sub UpdateBaseProvider()

        ' The null-conditional yields Nothing when no view model is bound, which ends the update.
        Dim loBasemapProviders As ReadOnlyCollection(Of MapProviderBase) = ViewModel?.BasemapProviders

        If (loBasemapProviders Is Nothing) Then
            Exit Sub
        End If

        'Remove all Basemap providers
        For lnIndex = ucMap.Providers.Count - 1 To 0 Step -1
            ' Walking backward keeps the indexes valid while removing; only basemap or empty
            ' providers missing from the view model's list are removed and disposed, and data
            ' providers stay.
            Dim mp As MapProviderBase = ucMap.Providers(lnIndex)
            If (TypeOf (mp) Is BaseMapProvider Or TypeOf (mp) Is Telerik.Windows.Controls.Map.EmptyProvider) AndAlso
                Not loBasemapProviders.Contains(mp) Then
                ucMap.Providers.Remove(mp)
                mp?.Dispose()
            End If
        Next

        ' Runs synchronously on the dispatcher at ContextIdle priority, after the removals above.
        Application.Current.Dispatcher.Invoke(New Action(AddressOf InsertBaseProviders), Windows.Threading.DispatcherPriority.ContextIdle)

    End Sub

    Private Sub InsertBaseProviders()

        ' Walking the reversed list and inserting each provider at 0 keeps the original order at
        ' the front: for [A, B], B goes in first and then A, giving A, B, then the existing
        ' providers.
        For Each moProvider As MapProviderBase In ViewModel.BasemapProviders.Reverse
            If Not ucMap.Providers.Contains(moProvider) Then
                ucMap.Providers.Insert(0, moProvider)
            End If
        Next

        ' Recomputes the wheel mode because insertion may have turned an empty provider list into
        ' a non-empty one.
        If (ucMap.Providers.Count > 0) Then
            ViewModel.MouseWheelMode = MouseWheelBehavior.Zoom
        Else
            ViewModel.MouseWheelMode = MouseWheelBehavior.None
        End If
    End Sub

    Friend Sub HideProviders()
        If (ViewModel Is Nothing) Then Exit Sub
        ViewModel.IsVisible = False
        ' Besides hiding the map, asks the view model to clear its data provider.
        ViewModel.ClearDataProvider()
    End Sub

    Friend Function GetMapViewport() As LocationRect
        ' The geographic rectangle currently visible in the map control.
        Return ucMap.LocationRect
    End Function

End Class
