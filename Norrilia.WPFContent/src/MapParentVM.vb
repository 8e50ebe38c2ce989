' Coordinates four child map view models so they act as one map. They share one zoom level,
' center, interaction mode, base map, alignment and legend view. When a child changes zoom, center
' or mode, MapViewModels_ItemPropertyChanged copies the value to the parent, and the parent setter
' pushes it back to every child; the echo stops because the value is then unchanged. Zoom, center
' and base map changes restart a one-shot timer whose callback raises PreviewAttribution, asks the
' attribution service for text and hands it to every child. UpdateModels rebuilds the SRS flag,
' legends and base maps, Write and Read persist the state as XML, and Dispose stops the timer and
' detaches the project handlers.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data
Imports System.Xml
Imports GalaSoft.MvvmLight.CommandWpf
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.Debug
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.WPFContent.Map
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Map
Imports Norrilia.Languages


Public NotInheritable Class MapParentVM
	Inherits ObservableObject
	Implements IDisposable

#Region "Fields"
	''' <summary>
	''' Prefix for telemetry activity names, giving for example "MapParentVM.Ruler_Execute".
	''' </summary>
	Private Const csName As String = NameOf(MapParentVM)
	''' <summary>
	''' Delay in milliseconds between the last zoom, center or base map change and the attribution
	''' request. Each restart pushes the request back by the full 3000 ms, so continuous panning
	''' leads to one request after it stops.
	''' </summary>
	Private Const AttributionTimerInterval As Integer = 3000
	''' <summary>
	''' Backing field for MapLayout; the four checked flags below mirror it so radio buttons can
	''' bind to each layout.
	''' </summary>
	Private mMapLayout As eMapLayout
	Private mMapLayoutOneChecked As Boolean
	Private mMapLayoutHorizontalChecked As Boolean
	Private mMapLayoutVerticalChecked As Boolean
	Private mMapLayoutFourChecked As Boolean
	''' <summary>
	''' Grid sizes written only by UpdateLayout: a zero length collapses the second column or row, a
	''' star length shares the space with the first.
	''' </summary>
	Private mColumn1Width As GridLength
	Private mRow2Height As GridLength

	''' <summary>
	''' Set after the first Dispose call so that later calls do nothing.
	''' </summary>
	Private disposedValue As Boolean

#End Region 'Fields

#Region "Contructors"

	''' <summary>
	''' Builds a parent with no project: the children get Nothing as project, and there are no
	''' search settings, alignments, zoom-back hooks or project handlers. With no project IsKnownSRS
	''' stays False, so the base map list holds only the hide entry.
	''' </summary>
	Public Sub New(providerBuilder As ProviderBuilder, aAttributionService As PrisaviaGroup.Maps.Azure.Render.AzureAttributionService)
		_ProviderBuilder = providerBuilder
		_AttributionService = aAttributionService
		' No due time is given, so the callback does not run until StartAttributionTimer; when it
		' runs, it runs on a thread-pool thread, not on the UI thread.
		_AttributionTimer = New Timer(New TimerCallback(AddressOf ProcessAttributionsTimer))

		_ExternalMaps = New Collection(Of ExternalMap)()
		ExternalMaps.Add(New ExternalMap("Bing", Strings.BingMaps, Strings.ExternalMapBing, "bing_16.png", AddressOf ExternalMapClicked_Execute))
		ExternalMaps.Add(New ExternalMap(NameOf(Strings.GoogleEarth), Strings.GoogleEarth, Strings.ExternalMapGoogleEarth, "GoogleEarth_16.png", AddressOf ExternalMapClicked_Execute))
		ExternalMaps.Add(New ExternalMap(NameOf(Strings.GoogleMaps), Strings.GoogleMaps, Strings.ExternalMapGoogleMaps, "google_16.png", AddressOf ExternalMapClicked_Execute))
		ExternalMaps.Add(New ExternalMap("OSM", Strings.OpenStreetMap, Strings.ExternalMapOSM, "osm_16.png", AddressOf ExternalMapClicked_Execute))
		' SingleOrDefault leaves SelectedExternalMap as Nothing when the saved option matches none
		' of the four keys.
		SelectedExternalMap = ExternalMaps.SingleOrDefault(Function(item As ExternalMap) item.Key = Workspace.Options.ExternalMap)

		' Holds snapshots of zoom and center taken before a child zooms to an extent; ZoomBack
		' pops them in reverse order.
		_PreviousGeoBounds = New Stack(Of ZoomWindow)()
		_StaticItems = New ObservableCollection(Of Object)
		_DynamicItems = New ObservableCollection(Of Object)
		_InternalLegendsVM = New ObservableCollection(Of LegendVM)()
		' All children receive this one view, so the grouping by machine category and the sort by
		' name apply to every map alike.
		_LegendsView = New ListCollectionView(InternalLegendsVM)
		LegendsView.GroupDescriptions.Add(New PropertyGroupDescription(NameOf(LegendVM.MachineCategoryName))) ' Group by category
		LegendsView.SortDescriptions.Add(New SortDescription(NameOf(LegendVM.Name), ListSortDirection.Ascending)) ' Sort alphabetically

		' Four children are always created, whatever the layout; UpdateLayout addresses indexes 0
		' to 3, so the count must stay at four.
		_MapViewModels = New ObservableItemCollection(Of MapChildVM)()
		MapViewModels.Add(New MapChildVM(Nothing, LegendsView, StaticItems, DynamicItems))
		MapViewModels.Add(New MapChildVM(Nothing, LegendsView, StaticItems, DynamicItems))
		MapViewModels.Add(New MapChildVM(Nothing, LegendsView, StaticItems, DynamicItems))
		MapViewModels.Add(New MapChildVM(Nothing, LegendsView, StaticItems, DynamicItems))

		' These setters push their values into the children, so they must run after the children
		' are added. The ZoomLevel setter also refreshes ZoomIn and ZoomOut and starts the
		' attribution timer.
		ZoomLevel = 16
		MinZoomLevel = 10
		MaxZoomLevel = 21
		' The layout setter runs UpdateLayout, which indexes MapViewModels(0) to (3), so it must
		' follow the four Add calls.
		MapLayout = eMapLayout.OneMap

		_BaseMapProviders = New ObservableItemCollection(Of CheckedListItem(Of AzureMapProviderType))()
		UpdateBasemapList()
		' Attached after UpdateBasemapList, so the initial check of the hide entry does not yet
		' rebuild the providers of the children.
		AddHandler _BaseMapProviders.ItemPropertyChanged, New GenericEventHandler(Of CheckedListItem(Of AzureMapProviderType), PropertyChangedEventArgs)(AddressOf MapProviders_ItemPropertyChanged)
	End Sub

	''' <summary>
	''' Builds a parent bound to a project. Alignments are listed before the children exist, the
	''' children share one MapSearchSettings, and UpdateModels then fills legends, SRS flag and base
	''' maps. The project and child item handlers come last, so the initial zoom, center and layout
	''' values are not echoed back through MapViewModels_ItemPropertyChanged.
	''' </summary>
	Public Sub New(providerBuilder As ProviderBuilder, aAttributionService As PrisaviaGroup.Maps.Azure.Render.AzureAttributionService, aoProject As Project)
		_ProviderBuilder = providerBuilder
		_AttributionService = aAttributionService
		_AttributionTimer = New Timer(New TimerCallback(AddressOf ProcessAttributionsTimer))
		_CurrentProject = aoProject

		_ExternalMaps = New Collection(Of ExternalMap)()
		ExternalMaps.Add(New ExternalMap("Bing", Strings.BingMaps, Strings.ExternalMapBing, "bing_16.png", AddressOf ExternalMapClicked_Execute))
		ExternalMaps.Add(New ExternalMap(NameOf(Strings.GoogleEarth), Strings.GoogleEarth, Strings.ExternalMapGoogleEarth, "GoogleEarth_16.png", AddressOf ExternalMapClicked_Execute))
		ExternalMaps.Add(New ExternalMap(NameOf(Strings.GoogleMaps), Strings.GoogleMaps, Strings.ExternalMapGoogleMaps, "google_16.png", AddressOf ExternalMapClicked_Execute))
		ExternalMaps.Add(New ExternalMap("OSM", Strings.OpenStreetMap, Strings.ExternalMapOSM, "osm_16.png", AddressOf ExternalMapClicked_Execute))
		SelectedExternalMap = ExternalMaps.SingleOrDefault(Function(item As ExternalMap) item.Key = Workspace.Options.ExternalMap)

		_SearchSettings = New MapSearchSettings()

		_PreviousGeoBounds = New Stack(Of ZoomWindow)()
		_StaticItems = New ObservableCollection(Of Object)
		_DynamicItems = New ObservableCollection(Of Object)
		_InternalLegendsVM = New ObservableCollection(Of LegendVM)()
		_LegendsView = New ListCollectionView(InternalLegendsVM)
		LegendsView.GroupDescriptions.Add(New PropertyGroupDescription(NameOf(LegendVM.MachineCategoryName))) ' Group by category
		LegendsView.SortDescriptions.Add(New SortDescription(NameOf(LegendVM.Name), ListSortDirection.Ascending)) ' Sort alphabetically

		_BaseMapProviders = New ObservableItemCollection(Of CheckedListItem(Of AzureMapProviderType))()
		' Attached before UpdateModels runs, so the base map list that UpdateModels fills is
		' already watched by this handler.
		AddHandler _BaseMapProviders.ItemPropertyChanged, New GenericEventHandler(Of CheckedListItem(Of AzureMapProviderType), PropertyChangedEventArgs)(AddressOf MapProviders_ItemPropertyChanged)

		_Alignments = New ObservableItemCollection(Of CheckedListItem(Of String))()
		' Invoking an empty action at Background priority returns only after the dispatcher has
		' handled its pending work of higher priority.
		Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Sub()
																												 End Sub))
		' UpdateAlignments runs before its item handler is attached, so adding the first entries
		' does not build an alignment source.
		UpdateAlignments()
		AddHandler _Alignments.ItemPropertyChanged, New GenericEventHandler(Of CheckedListItem(Of String), PropertyChangedEventArgs)(AddressOf Alignments_ItemPropertyChanged)
		' Changes to the set of alignment files rebuild the list; property changes on a file only
		' rename its entry.
		AddHandler _CurrentProject.AlignmentFiles.CollectionChanged, AddressOf AlignmentFiles_CollectionChanged
		AddHandler _CurrentProject.AlignmentFiles.PropertyChanged, AddressOf AlignmentFiles_PropertyChanged

		_MapViewModels = New ObservableItemCollection(Of MapChildVM)()
		MapViewModels.Add(New MapChildVM(CurrentProject, LegendsView, StaticItems, DynamicItems))
		MapViewModels.Add(New MapChildVM(CurrentProject, LegendsView, StaticItems, DynamicItems))
		MapViewModels.Add(New MapChildVM(CurrentProject, LegendsView, StaticItems, DynamicItems))
		MapViewModels.Add(New MapChildVM(CurrentProject, LegendsView, StaticItems, DynamicItems))
		' Every child shares the same search settings object, and before a child zooms to an
		' extent the current window is pushed for ZoomBack.
		For Each loMap In MapViewModels
			loMap.SearchSettings = SearchSettings
			AddHandler loMap.ZoomingToExtent, AddressOf MapChildVM_BeforeBoundsChange
		Next
		ZoomLevel = 16
		MinZoomLevel = 10
		MaxZoomLevel = 21
		MapLayout = eMapLayout.OneMap

		' Must follow the children, because UpdateModels writes the mini map of MapViewModels(0)
		' and calls Update on each child.
		UpdateModels()

		AddHandler _CurrentProject.PropertyChanged, AddressOf CurrentProject_PropertyChanged
		AddHandler MapViewModels.ItemPropertyChanged, AddressOf MapViewModels_ItemPropertyChanged
	End Sub

#End Region 'Contructors

#Region "IDisposable Support"

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
	End Sub

	''' <summary>
	''' Stops the timer, disposes each child and, for a project-bound parent, detaches the project,
	''' alignment and data legend handlers. Removing a handler that was never added to a DataLegends
	''' instance does nothing in Visual Basic, so every machine project can be visited.
	''' </summary>
	Private Sub Dispose(disposing As Boolean)
		If Not disposedValue Then
			If disposing Then
				_AttributionTimer.Dispose()
				For Each loMapVM As MapChildVM In MapViewModels
					loMapVM.Dispose()
				Next
				If _CurrentProject IsNot Nothing Then
					RemoveHandler _CurrentProject.PropertyChanged, AddressOf CurrentProject_PropertyChanged
					RemoveHandler _CurrentProject.AlignmentFiles.CollectionChanged, AddressOf AlignmentFiles_CollectionChanged
					RemoveHandler _CurrentProject.AlignmentFiles.PropertyChanged, AddressOf AlignmentFiles_PropertyChanged
					For Each loProject In _CurrentProject.MachineProjects
						If loProject.DataLegends IsNot Nothing Then RemoveHandler loProject.DataLegends.ItemChanged, AddressOf Me.DataLegendChangedHandler
					Next
				End If
			End If
		End If
		disposedValue = True
	End Sub

#End Region

#Region "Events"

	''' <summary>
	''' Raised from the timer callback on a thread-pool thread; a handler supplies the viewport in
	''' the arguments or sets Cancel to skip the attribution update.
	''' </summary>
	Friend Event PreviewAttribution As EventHandler(Of MapAttributionEventArgs)

#End Region 'Events

#Region "Properties"

	Public Property MapLayout As eMapLayout
		Get
			Return Me.mMapLayout
		End Get
		Set(value As eMapLayout)
			' UpdateLayout runs before the backing field changes, so the children are already
			' enabled or disabled when MapLayout is announced. Example: from OneMap to
			' TwoVertical, maps 0 and 1 are enabled, OneChecked becomes False, and VerticalChecked
			' becomes True. That sets MapLayout again, but the value is equal, so the recursion
			' stops here.
			If (Me.mMapLayout <> value) Then

				Me.UpdateLayout(value)
				MyBase.Set(Of eMapLayout)(mMapLayout, value, NameOf(MapLayout))

				Me.MapLayoutOneChecked = (Me.MapLayout = eMapLayout.OneMap)
				Me.MapLayoutHorizontalChecked = (Me.MapLayout = eMapLayout.TwoHorizontal)
				Me.MapLayoutVerticalChecked = (Me.MapLayout = eMapLayout.TwoVertical)
				Me.MapLayoutFourChecked = (Me.MapLayout = eMapLayout.FourMaps)
			End If
		End Set
	End Property

	Public Property MapLayoutOneChecked As Boolean
		Get
			Return Me.mMapLayoutOneChecked
		End Get
		Set(value As Boolean)
			' Only a change to True selects the layout; a change to False does nothing here,
			' because the MapLayout setter has already cleared the flags of the other layouts.
			Dim flag As Boolean = MyBase.[Set](Of Boolean)(Me.mMapLayoutOneChecked, value, NameOf(MapLayoutOneChecked))
			If flag Then
				If value Then
					Me.MapLayout = eMapLayout.OneMap
				End If
				Return
			End If
		End Set
	End Property

	Public Property MapLayoutHorizontalChecked As Boolean
		Get
			Return Me.mMapLayoutHorizontalChecked
		End Get
		Set(value As Boolean)
			' Same radio-button rule as MapLayoutOneChecked, selecting TwoHorizontal.
			Dim flag As Boolean = MyBase.[Set](Of Boolean)(Me.mMapLayoutHorizontalChecked, value, NameOf(MapLayoutHorizontalChecked))
			If flag Then
				If value Then
					Me.MapLayout = eMapLayout.TwoHorizontal
				End If
				Return
			End If
		End Set
	End Property

	Public Property MapLayoutVerticalChecked As Boolean
		Get
			Return Me.mMapLayoutVerticalChecked
		End Get
		Set(value As Boolean)
			' Same radio-button rule as MapLayoutOneChecked, selecting TwoVertical.
			Dim flag As Boolean = MyBase.[Set](Of Boolean)(Me.mMapLayoutVerticalChecked, value, NameOf(MapLayoutVerticalChecked))
			If flag Then
				If value Then
					Me.MapLayout = eMapLayout.TwoVertical
				End If
				Return
			End If
		End Set
	End Property

	Public Property MapLayoutFourChecked As Boolean
		Get
			Return Me.mMapLayoutFourChecked
		End Get
		Set(value As Boolean)
			' Same radio-button rule as MapLayoutOneChecked, selecting FourMaps.
			Dim flag As Boolean = MyBase.[Set](Of Boolean)(Me.mMapLayoutFourChecked, value, NameOf(MapLayoutFourChecked))
			If flag Then
				If value Then
					Me.MapLayout = eMapLayout.FourMaps
				End If
				Return
			End If
		End Set
	End Property

	Public Property Column1Width As GridLength
		Get
			Return Me.mColumn1Width
		End Get
		Set(value As GridLength)
			MyBase.[Set](Of GridLength)(Me.mColumn1Width, value, NameOf(Column1Width))
		End Set
	End Property

	Public Property Row2Height As GridLength
		Get
			Return Me.mRow2Height
		End Get
		Set(value As GridLength)
			MyBase.[Set](Of GridLength)(Me.mRow2Height, value, NameOf(Row2Height))
		End Set
	End Property

	Friend ReadOnly Property CurrentProject As Project

	Friend ReadOnly Property SearchSettings As MapSearchSettings

	Public ReadOnly Property BaseMapProviders As ObservableItemCollection(Of CheckedListItem(Of AzureMapProviderType))

	Public ReadOnly Property MapViewModels As ObservableItemCollection(Of MapChildVM)

	Private ReadOnly Property InternalLegendsVM As ObservableCollection(Of LegendVM)

	Friend ReadOnly Property LegendsView As ListCollectionView

	Public Property SelectedExternalMap As ExternalMap
		Get
			Return Me.mSelectedExternalMap
		End Get
		Set(value As ExternalMap)
			MyBase.[Set](Of ExternalMap)(Me.mSelectedExternalMap, value, NameOf(SelectedExternalMap))
		End Set
	End Property

	Public ReadOnly Property ExternalMaps As Collection(Of ExternalMap)

	Public Property ZoomSelectChecked As Boolean
		Get
			Return Me.mZoomSelectChecked
		End Get
		Set(value As Boolean)
			MyBase.[Set](Of Boolean)(Me.mZoomSelectChecked, value, NameOf(ZoomSelectChecked))
		End Set
	End Property

	Public Property ViewFilteredDataOnly As Boolean
		Get
			Return Me.mViewFilteredDataOnly
		End Get
		Set(value As Boolean)
			' The value reaches the children only when it actually changes. Because the field
			' starts True, the children are not told about the initial value.
			Dim flag As Boolean = MyBase.[Set](Of Boolean)(Me.mViewFilteredDataOnly, value, NameOf(ViewFilteredDataOnly))
			If flag Then
				For Each loMapVM As MapChildVM In MapViewModels
					If loMapVM IsNot Nothing Then
						loMapVM.ViewFilteredDataOnly = value
					End If
				Next
			End If
		End Set
	End Property

	Public Property ViewLocationInclusions As Boolean
		Get
			Return Me.mViewLocationInclusions
		End Get
		Set(value As Boolean)
			' Forwarded to each non-null child only when the value changes.
			Dim flag As Boolean = MyBase.[Set](Of Boolean)(Me.mViewLocationInclusions, value, NameOf(ViewLocationInclusions))
			If flag Then
				For Each loMapVM As MapChildVM In MapViewModels
					If loMapVM IsNot Nothing Then
						loMapVM.ViewLocationInclusions = value
					End If
				Next
			End If
		End Set
	End Property

	Public Property ViewLocationExclusions As Boolean
		Get
			Return Me.mViewLocationExclusions
		End Get
		Set(value As Boolean)
			' Forwarded to each non-null child only when the value changes.
			Dim flag As Boolean = MyBase.[Set](Of Boolean)(Me.mViewLocationExclusions, value, NameOf(ViewLocationExclusions))
			If flag Then
				For Each loMapVM As MapChildVM In MapViewModels
					If loMapVM IsNot Nothing Then
						loMapVM.ViewLocationExclusions = value
					End If
				Next
			End If
		End Set
	End Property

	Public Property CurrentPosition As String
		Get
			Return Me.mCurrentPosition
		End Get
		Private Set(value As String)
			MyBase.[Set](Of String)(Me.mCurrentPosition, value, NameOf(CurrentPosition))
		End Set
	End Property

	Public Property AlignmentSource As AlignmentMapSource
		Get
			Return Me.mAlignmentSource
		End Get
		Set(value As AlignmentMapSource)
			' Raises no change notification and pushes the value to every child even when it is
			' unchanged. CanZoomToStation becomes True only for a source with at least one
			' station.
			Me.mAlignmentSource = value
			For Each loMap As MapChildVM In MapViewModels
				loMap.AlignmentSource = value
			Next

			If value Is Nothing Then
				Me.CanZoomToStation = False
			Else
				Me.CanZoomToStation = value.Stations.Count > 0
			End If
		End Set
	End Property

	Friend Property InteractionMode As eInteractionMode
		Get
			Return Me.mInteractionMode
		End Get
		Private Set(value As eInteractionMode)
			' Each child echoes the mode back through MapViewModels_ItemPropertyChanged, where Set
			' then returns False and the loop ends.
			Dim flag As Boolean = MyBase.[Set](Of eInteractionMode)(Me.mInteractionMode, value, NameOf(InteractionMode))
			If flag Then
				For Each loMapVM As MapChildVM In MapViewModels
					loMapVM.InteractionMode = value
				Next

				' Ruler and ZoomSelect can only run in some modes, so their enabled state is
				' refreshed after every mode change.
				Me.Ruler.RaiseCanExecuteChanged()
				Me.ZoomSelect.RaiseCanExecuteChanged()

				' Returning to Normal mode clears the zoom-select toggle, whichever command left
				' the previous mode.
				If value = eInteractionMode.Normal Then
					Me.ZoomSelectChecked = False
				End If
			End If
		End Set
	End Property

	Public Property ZoomLevel As Integer
		Get
			Return Me.mZoomLevel
		End Get
		Private Set(value As Integer)
			' The setter does not clamp the value to the minimum or maximum zoom level. Values
			' from a child or from Read are taken as given, and only the ZoomIn and ZoomOut checks
			' keep command steps within 10 to 21.
			Dim flag As Boolean = MyBase.SetProperty(Of Integer)(Me.mZoomLevel, value, NameOf(ZoomLevel))
			If flag Then
				mZoomLevel = value
				For Each loMap As MapChildVM In MapViewModels
					If loMap IsNot Nothing Then
						loMap.ZoomLevel = value
					End If
				Next

				ZoomIn.RaiseCanExecuteChanged()
				ZoomOut.RaiseCanExecuteChanged()
				' Restarting the one-shot timer delays the attribution lookup until zooming has
				' paused for the full interval.
				StartAttributionTimer()
			End If
		End Set
	End Property

	Public Property Center As Location
		Get
			Return Me.mCenter
		End Get
		Set(value As Location)
			' Pushed to every child, whose echo of the same value ends in SetProperty returning
			' False; the attribution timer restarts as for zoom.
			Dim flag As Boolean = MyBase.SetProperty(Of Location)(Me.mCenter, value, NameOf(Center))
			If flag Then
				For Each loMap As MapChildVM In MapViewModels
					If loMap IsNot Nothing Then
						loMap.Center = value
					End If
				Next

				StartAttributionTimer()
			End If
		End Set
	End Property

	Private Property MinZoomLevel As Integer
		Get
			Return Me.mMinZoomLevel
		End Get
		Set(value As Integer)
			' Raises no change notification; the value only feeds the children and the ZoomOut
			' check.
			If (Me.mMinZoomLevel <> value) Then
				mMinZoomLevel = value
				For Each loMap As MapChildVM In MapViewModels
					If loMap IsNot Nothing Then
						loMap.MinZoomLevel = value
					End If
				Next
			End If
		End Set
	End Property

	Friend Property MaxZoomLevel As Integer
		Get
			Return Me.mMaxZoomLevel
		End Get
		Private Set(value As Integer)
			' Raises no change notification; the value feeds the children and the ZoomIn and
			' ZoomSelect checks.
			If (Me.mMaxZoomLevel <> value) Then
				mMaxZoomLevel = value
				For Each loMap As MapChildVM In MapViewModels
					If loMap IsNot Nothing Then
						loMap.MaxZoomLevel = value
					End If
				Next
			End If
		End Set
	End Property

	''' <summary>
	''' Written only by UpdateModels. It is True when the primary SRS of the project does not match
	''' Web Mercator, and it decides MapSRS, the base map entries and whether ShowInExternalMap can
	''' run.
	''' </summary>
	Private Property IsKnownSRS As Boolean
		Get
			Return _IsKnownSRS
		End Get
		Set(value As Boolean)
			_IsKnownSRS = value
		End Set
	End Property

	Private Property PreviousGeoBounds As Stack(Of ZoomWindow)
		Get
			Return _PreviousGeoBounds
		End Get
		Set(value As Stack(Of ZoomWindow))
			_PreviousGeoBounds = value
		End Set
	End Property

	Public ReadOnly Property MapSRS As LORDATIX.GeoFramework.SpatialReferenceSystem
		Get
			' A True IsKnownSRS reports GRS80; otherwise, including when there is no project, the
			' map is in Web Mercator.
			If IsKnownSRS Then
				Return LORDATIX.GeoFramework.KnownSpatialReferences.GRS80
			Else
				Return LORDATIX.GeoFramework.KnownSpatialReferences.WebMercator
			End If
		End Get
	End Property

	Public Property AlignmentSelectionVisibility As Visibility
		Get
			Return Me.mAlignmentSelectionVisibility
		End Get
		Set(value As Visibility)
			MyBase.[Set](Of Visibility)(Me.mAlignmentSelectionVisibility, value, NameOf(AlignmentSelectionVisibility))
		End Set
	End Property

	Public Property LayoutVisibility As Visibility
		Get
			Return Me.mLayoutVisibility
		End Get
		Set(value As Visibility)
			MyBase.[Set](Of Visibility)(Me.mLayoutVisibility, value, NameOf(LayoutVisibility))
		End Set
	End Property

	Public Property RulerVisibility As Visibility
		Get
			Return Me.mRulerVisibility
		End Get
		Set(value As Visibility)
			MyBase.[Set](Of Visibility)(Me.mRulerVisibility, value, NameOf(RulerVisibility))
		End Set
	End Property

	Public Property AdvancedZoomVisibility As Visibility
		Get
			Return Me.mAdvancedZoomVisibility
		End Get
		Set(value As Visibility)
			MyBase.[Set](Of Visibility)(Me.mAdvancedZoomVisibility, value, NameOf(AdvancedZoomVisibility))
		End Set
	End Property

	Public Property BaseMapProvidersVisibility As Visibility
		Get
			Return Me.mBaseMapProvidersVisibility
		End Get
		Set(value As Visibility)
			MyBase.[Set](Of Visibility)(Me.mBaseMapProvidersVisibility, value, NameOf(BaseMapProvidersVisibility))
		End Set
	End Property

	Public Property ViewFilterOptionsVisibility As Visibility
		Get
			Return Me.mViewFilterOptionsVisibility
		End Get
		Set(value As Visibility)
			MyBase.[Set](Of Visibility)(Me.mViewFilterOptionsVisibility, value, NameOf(ViewFilterOptionsVisibility))
		End Set
	End Property

	Public Property ViewLocationsFiltersVisibility As Visibility
		Get
			Return Me.mViewLocationsFiltersVisibility
		End Get
		Set(value As Visibility)
			Me.SetProperty(Of Visibility)(Me.mViewLocationsFiltersVisibility, value, NameOf(ViewLocationsFiltersVisibility))
		End Set
	End Property

	Public Property IsAlignmentsEnabled As Boolean
		Get
			Return Me.mIsAlignmentsEnabled
		End Get
		Private Set(value As Boolean)
			MyBase.[Set](Of Boolean)(Me.mIsAlignmentsEnabled, value, NameOf(IsAlignmentsEnabled))
		End Set
	End Property

	Public Property CanZoomToStation As Boolean
		Get
			Return Me.mCanZoomToStation
		End Get
		Private Set(value As Boolean)
			MyBase.[Set](Of Boolean)(Me.mCanZoomToStation, value, NameOf(CanZoomToStation))
		End Set
	End Property

	Public ReadOnly Property Alignments As ObservableItemCollection(Of CheckedListItem(Of String))

	Public ReadOnly Property StaticItems As ObservableCollection(Of Object)

	Public ReadOnly Property DynamicItems As ObservableCollection(Of Object)

	''' <summary>
	''' Set by Read while a saved state is restored, so that the restored legend selections do not
	''' mark the project dirty.
	''' </summary>
	Friend Property SuspendEvents As Boolean

#End Region 'Properties

#Region "Commands"

#Region "Ruler"

	''' <summary>
	''' Toggles between Normal and Ruler mode; it cannot run during zoom selection because
	''' CanExecute accepts only those two modes.
	''' </summary>
	Public ReadOnly Property Ruler As RelayCommand = New RelayCommand(AddressOf Ruler_Execute, AddressOf Ruler_CanExecute, False)

	Public Function Ruler_CanExecute() As Boolean
		Return Me.InteractionMode = eInteractionMode.Normal OrElse Me.InteractionMode = eInteractionMode.Ruler
	End Function

	Public Sub Ruler_Execute()
		Select Case Me.InteractionMode
			Case eInteractionMode.Normal
				' A telemetry activity spans only the switch into ruler mode and ends when the
				' Using block disposes it.
				Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(Ruler_Execute)}")
					Me.InteractionMode = eInteractionMode.Ruler
				End Using
			Case eInteractionMode.Ruler
				Me.InteractionMode = eInteractionMode.Normal
		End Select
	End Sub

#End Region 'Ruler

#Region "ZoomOut"

	''' <summary>
	''' Example: at zoom 11 with minimum 10 the command can run. It sets 10, and the ZoomLevel
	''' setter raises CanExecuteChanged, so the command is now disabled.
	''' </summary>
	Public ReadOnly Property ZoomOut As RelayCommand = New RelayCommand(AddressOf ZoomOut_Execute, AddressOf ZoomOut_CanExecute, False)

	Public Function ZoomOut_CanExecute() As Boolean
		Return Me.ZoomLevel > Me.MinZoomLevel
	End Function

	Public Sub ZoomOut_Execute()
		Me.ZoomLevel = Me.ZoomLevel - 1
	End Sub

#End Region 'ZoomOut

#Region "ZoomIn"

	''' <summary>
	''' Mirrors ZoomOut: at zoom 20 with maximum 21 one step reaches 21, and then the command is
	''' disabled.
	''' </summary>
	Public ReadOnly Property ZoomIn As RelayCommand = New RelayCommand(AddressOf ZoomIn_Execute, AddressOf ZoomIn_CanExecute, False)

	Private Function ZoomIn_CanExecute() As Boolean
		Return Me.ZoomLevel < Me.MaxZoomLevel
	End Function

	Private Sub ZoomIn_Execute()
		Me.ZoomLevel = Me.ZoomLevel + 1
	End Sub

#End Region 'ZoomIn

#Region "ZoomBack"

	Public ReadOnly Property ZoomBack As RelayCommand = New RelayCommand(AddressOf ZoomBack_Execute, AddressOf ZoomBack_CanExecute, False)

	Private Function ZoomBack_CanExecute() As Boolean
		Return PreviousGeoBounds.Count > 0
	End Function

	''' <summary>
	''' Center is restored before ZoomLevel. Neither setter pushes onto the stack, so repeated use
	''' walks further back instead of recording the return.
	''' </summary>
	Private Sub ZoomBack_Execute()
		Dim loWindow As ZoomWindow = PreviousGeoBounds.Pop()

		Center = loWindow.Center
		ZoomLevel = loWindow.ZoomLevel
	End Sub

#End Region 'ZoomBack

#Region "ZoomSelect"

	Public ReadOnly Property ZoomSelect As RelayCommand = New RelayCommand(AddressOf ZoomSelect_Execute, AddressOf ZoomSelect_CanExecute, False)

	Private Function ZoomSelect_CanExecute() As Boolean
		' Selection zoom only zooms further in, so it is offered below the maximum zoom and only
		' when no other mode, such as the ruler, is active.
		Return ZoomLevel < MaxZoomLevel AndAlso (InteractionMode = eInteractionMode.Normal OrElse InteractionMode = eInteractionMode.ZoomSelection)
	End Function

	Private Sub ZoomSelect_Execute()
		Select Case InteractionMode
			Case eInteractionMode.Normal
				' Start zoom selection mode
				InteractionMode = eInteractionMode.ZoomSelection
			Case eInteractionMode.ZoomSelection
				' Leave zoom selection mode
				InteractionMode = eInteractionMode.Normal
		End Select
	End Sub

#End Region 'ZoomSelect

#Region "ZoomStation"

	Public ReadOnly Property ZoomStation As RelayCommand = New RelayCommand(AddressOf ZoomStation_Execute, AddressOf ZoomStation_CanExecute, False)

	Private Function ZoomStation_CanExecute() As Boolean
		Return False
	End Function

	Private Sub ZoomStation_Execute()
		Me.AddZoomLevel()
	End Sub

#End Region 'ZoomStation

#Region "ShowInExternalMap"

	Public ReadOnly Property ShowInExternalMap As RelayCommand = New RelayCommand(AddressOf ShowInExternalMap_Execute, AddressOf ShowInExternalMap_CanExecute, False)

	Private Function ShowInExternalMap_CanExecute() As Boolean
		' Offered only when IsKnownSRS is True, that is when a project is loaded whose primary SRS
		' is not Web Mercator.
		Return IsKnownSRS
	End Function

	Private Sub ShowInExternalMap_Execute()
		Me.OpenExternalMap()

	End Sub

#End Region 'ShowInExternalMap

#Region "ExternalMapClicked"

	''' <summary>
	''' Each ExternalMap entry also gets ExternalMapClicked_Execute as its callback.
	''' </summary>
	Public ReadOnly Property ExternalMapClicked As RelayCommand(Of String) = New RelayCommand(Of String)(AddressOf ExternalMapClicked_Execute, False)


	Private Sub ExternalMapClicked_Execute(asKey As String)
		' The key must match exactly one entry, otherwise Single throws. The chosen service is
		' also kept, so Write saves it.
		Me.SelectedExternalMap = Me.ExternalMaps.Single(Function(item As ExternalMap) item.Key = asKey)
		Me.OpenExternalMap()
	End Sub

#End Region 'ExternalMapClicked

#Region "ViewLegend"

	Public ReadOnly Property ViewLegend As RelayCommand = New RelayCommand(AddressOf ViewLegend_Execute, AddressOf ViewLegend_CanExecute, False)

	Private Function ViewLegend_CanExecute() As Boolean
		Return False
	End Function

	Private Sub ViewLegend_Execute()
	End Sub

#End Region 'ViewLegend

#End Region 'Commands

#Region "Event Handlers"

	Private Sub MapProviders_ItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
		Dim checkedItem As CheckedListItem(Of AzureMapProviderType) = CType(sender, CheckedListItem(Of AzureMapProviderType))

		' Gives radio-button behaviour: checking one provider unchecks every other checked one.
		' Each uncheck re-enters this handler with Checked False and returns at once. The outer
		' call then rebuilds the providers of every child once, announces the list and restarts
		' the attribution timer.
		If e.PropertyName = NameOf(checkedItem.Checked) AndAlso checkedItem.Checked Then
			For Each loProviderType As CheckedListItem(Of AzureMapProviderType) In BaseMapProviders
				If loProviderType IsNot checkedItem Then
					If loProviderType.Checked Then
						loProviderType.Checked = False
					End If
				End If
			Next

			UpdateBasemapProviders()
			RaisePropertyChanged("BaseMapProviders")
			StartAttributionTimer()
		End If
	End Sub

	Private Sub AlignmentFiles_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
		Dim changedAlignmentFile As AlignmentFile = CType(sender, AlignmentFile)
		' Reacts only when the changed property is the one named by the file's Name property.
		' Every entry whose value equals the file key takes the new display name.
		If e.PropertyName = changedAlignmentFile.Name.Name Then
			Dim listItem As CheckedListItem(Of String)

			For Each listItem In Alignments
				If listItem.Value = changedAlignmentFile.Key Then
					listItem.Text = changedAlignmentFile.Name.GetValue()
				End If
			Next
		End If
	End Sub
	Private Sub AlignmentFiles_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
		' The Alignments list is bound in the UI, so a change from another thread is handed to the
		' dispatcher. Invoke blocks that thread until the rebuild is done.
		If Application.Current.CheckAccess Then
			UpdateAlignments()
		Else
			Application.Current.Dispatcher.Invoke(AddressOf UpdateAlignments)
		End If
	End Sub

	Private Sub Alignments_ItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
		Dim CheckedItem As CheckedListItem(Of String) = CType(sender, CheckedListItem(Of String))
		Dim loSource As AlignmentMapSource

		' This reacts only to changes of Checked. A checked item
		' always rebuilds the alignment source.
		If e.PropertyName <> NameOf(CheckedItem.Checked) Then Return
		' Unchecking the other entries re-enters this handler with Checked False, which briefly
		' sets AlignmentSource to Nothing. The assignment at the end of the outer call runs last,
		' so the source of the newly checked file wins.
		If CheckedItem.Checked Then
			For Each loAlignmentVM As CheckedListItem(Of String) In Alignments
				If loAlignmentVM IsNot sender Then
					loAlignmentVM.Checked = False
				End If
			Next
			' The file is looked up in the project by the key stored as the value of the entry,
			' and stations use the project's station interval.
			loSource = New AlignmentMapSource(CurrentProject.AlignmentFiles(CheckedItem.Value), CurrentProject.StationInterval)
		Else
			loSource = Nothing
		End If

		AlignmentSource = loSource
	End Sub

	Private Sub MapViewModels_ItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
		Dim changedModel As MapChildVM = CType(sender, MapChildVM)

		' Copies a change of zoom, center or mode from one child into the parent, whose setter
		' spreads it to all four maps. For example, zooming map 2 to 18 sets ZoomLevel to 18 on
		' every map.
		Select Case e.PropertyName
			Case NameOf(MapChildVM.ZoomLevel)
				Me.ZoomLevel = changedModel.ZoomLevel
			Case NameOf(MapChildVM.Center)
				Me.Center = changedModel.Center
			Case NameOf(MapChildVM.InteractionMode)
				Me.InteractionMode = changedModel.InteractionMode
			Case NameOf(MapChildVM.SelectedLegendVM)
				If Not Me.SuspendEvents Then
					' A user choice of legend in any map marks the project as changed, except
					' while Read restores saved selections.
					Me.CurrentProject.IsDirty = True
				End If
			Case Else
				Return
		End Select
	End Sub

	''' <summary>
	''' Raised with the key of the changed data legend: legends are rebuilt first, then only the
	''' maps showing that legend key redraw.
	''' </summary>
	Private Sub DataLegendChangedHandler(asKey As String)
		UpdateModels()

		For Each loMap As MapChildVM In Me.MapViewModels
			If loMap.SelectedLegendVM IsNot Nothing AndAlso loMap.SelectedLegendVM.Key = asKey Then
				loMap.DrawMapWrapper()
			End If
		Next
	End Sub

	Private Sub CurrentProject_PropertyChanged(aiID As Project.eProperty)
		' Only the applied state of the selected filter group is handled: applied sets every map
		' to Success, not applied sets every map to FilterOutdated.
		Select Case aiID
			Case Project.eProperty.SelectedFilterGroupApplied
				If CurrentProject.SelectedFilterGroupApplied.GetValue() Then
					For Each loMapChildVM In MapViewModels
						loMapChildVM.MapState = eMapState.Success
					Next
				Else
					For Each loMapChildVM In MapViewModels
						loMapChildVM.MapState = eMapState.FilterOutdated
					Next
				End If
		End Select
	End Sub

	Private Sub MapChildVM_BeforeBoundsChange()
		' Runs before a child zooms to an extent, so the window it leaves can be restored by
		' ZoomBack.
		AddZoomLevel()
	End Sub

#End Region 'Event Handlers

#Region "Methods"

	Friend Function FindLegend(aiMachineType As eMachineCategory, aiData As eDataSource) As LegendVM
		' Linear search returning the first legend whose category and measurement both match, or
		' Nothing.
		For Each loLegendVM In InternalLegendsVM
			If loLegendVM.MachineCategory = aiMachineType AndAlso loLegendVM.Measurement = aiData Then Return loLegendVM
		Next

		Return Nothing
	End Function

	Private Sub OnPreviewAttribution(e As MapAttributionEventArgs)
		RaiseEvent PreviewAttribution(Me, e)
	End Sub

	Public Sub UpdateModels()
		' A Static local in an instance method is kept per instance. It records the machine
		' categories whose DataLegends already have DataLegendChangedHandler attached. The record
		' is kept by category, so a later machine project of a category already seen gets no
		' handler of its own.
		Static CategoriesAdded As New Collection(Of eMachineCategory)()

		If Me.CurrentProject Is Nothing Then
			Me.IsKnownSRS = False
		Else
			' With a project but no primary SRS, IsKnownSRS keeps its previous value.
			If Me.CurrentProject.DisplaySRS.PrimarySRS IsNot Nothing Then
				Me.IsKnownSRS = Not Me.CurrentProject.DisplaySRS.PrimarySRS.Matches(LORDATIX.GeoFramework.KnownSpatialReferences.WebMercator, False)
			End If
		End If

		' Only map 0 gets a mini map, and only once. The road provider type set here is temporary,
		' because UpdateBasemapProviders overwrites the type of the builder at the end.
		If Me.IsKnownSRS AndAlso Me.MapViewModels(0).MiniMapExpanderVisibility <> Visibility.Visible Then
			_ProviderBuilder.ProviderType = AzureMapProviderType.AzureBaseRoad
			Dim loProviders As ReadOnlyCollection(Of MapProviderBase) = _ProviderBuilder.Build()

			Me.MapViewModels(0).MiniMapProvider = loProviders(0)
			Me.MapViewModels(0).MiniMapExpanderVisibility = Visibility.Visible
		End If

		If Me.CurrentProject IsNot Nothing Then
			For Each loProject In Me.CurrentProject.MachineProjects
				If loProject.DataLegends IsNot Nothing Then
					For Each loLegend In loProject.DataLegends.Items.Values
						Dim loVM As LegendVM = Me.InternalLegendsVM.SingleOrDefault(Function(item As LegendVM) item.Key = loLegend.Key)

						' Legends the project can hold are added or refreshed; those it cannot
						' hold are removed from the shared list. AddLegend may still skip a legend
						' whose measurement and category are already listed.
						If loProject.CanContain(loLegend.Measurement) Then
							If loVM Is Nothing Then
								Me.AddLegend(loLegend, loProject)
							Else
								loVM.Update(loLegend)
							End If
						Else
							If loVM IsNot Nothing Then
								Me.InternalLegendsVM.Remove(loVM)
							End If
						End If
					Next

					If CategoriesAdded.Contains(loProject.Category) = False Then
						CategoriesAdded.Add(loProject.Category)
						AddHandler loProject.DataLegends.ItemChanged, AddressOf Me.DataLegendChangedHandler
					End If
				End If
			Next


			' Picks a default legend from the first machine project that yields one, then stops. A
			' collector uses its coverage legend, or else the first legend in the view unless that
			' is raw data. A compactor uses CMVOTMR, or else CMVETR. A paver uses its coverage
			' legend. Other categories yield nothing.
			Dim loLegendVM As LegendVM = Nothing
			For Each loProject As MachineProject In CurrentProject.MachineProjects
				Select Case loProject.Category
					Case eMachineCategory.Collector
						loLegendVM = InternalLegendsVM.SingleOrDefault(Function(x As LegendVM) x.Measurement = eDataSource.CollectorCoverage AndAlso x.MachineProjectKey = loProject.Key)
						' Applies when the collector coverage legend is absent or hidden by the
						' view filter and the view is not empty.
						If LegendsView.PassesFilter(loLegendVM) = False AndAlso LegendsView.Count > 0 Then
							loLegendVM = CType(LegendsView.GetItemAt(0), LegendVM)
							If loLegendVM.Measurement = eDataSource.RawData Then loLegendVM = Nothing
						End If

					Case eMachineCategory.Compactor
						loLegendVM = InternalLegendsVM.SingleOrDefault(Function(x As LegendVM) x.Measurement = eDataSource.CMVOTMR AndAlso x.MachineProjectKey = loProject.Key)
						If loLegendVM Is Nothing Then
							loLegendVM = InternalLegendsVM.SingleOrDefault(Function(x As LegendVM) x.Measurement = eDataSource.CMVETR AndAlso x.MachineProjectKey = loProject.Key)
						End If

					Case eMachineCategory.Paver
						loLegendVM = InternalLegendsVM.SingleOrDefault(Function(x As LegendVM) x.Measurement = eDataSource.PaverCoverage AndAlso x.MachineProjectKey = loProject.Key)

				End Select

				If loLegendVM IsNot Nothing Then
					For Each loMap In MapViewModels
						' A map keeps its current legend while it still passes the view filter;
						' only maps with no legend or a filtered-out legend take the default.
						If loMap.SelectedLegendVM Is Nothing OrElse LegendsView.PassesFilter(loMap.SelectedLegendVM) = False Then
							loMap.SelectedLegendVM = loLegendVM
						End If
					Next

					Exit For
				End If
			Next
		End If

		For Each loMapVM In MapViewModels
			loMapVM.Update()
		Next

		' The list must be rebuilt before the providers, because UpdateBasemapProviders needs
		' exactly one checked entry and UpdateBasemapList guarantees one.
		_ProviderBuilder.IsKnownSpatialReference = IsKnownSRS
		UpdateBasemapList()
		UpdateBasemapProviders()
	End Sub

	''' <summary>
	''' Syncs the checkbox list with the project's alignment files by key. It throws when there is
	''' no project or file list, so only the project-bound constructor and the collection handler
	''' call it.
	''' </summary>
	Private Sub UpdateAlignments()
		If Me.Alignments Is Nothing Then Throw New InvalidOperationException(NameOf(Alignments))
		If Me.CurrentProject Is Nothing Then Throw New InvalidOperationException(NameOf(CurrentProject))
		If Me.CurrentProject.AlignmentFiles Is Nothing Then Throw New InvalidOperationException(NameOf(CurrentProject.AlignmentFiles))

		' Removing old files
		Dim CheckedItem As CheckedListItem(Of String)
		Dim liInd As Integer
		' Walks backwards so that removing an entry does not shift the entries still to be
		' visited.
		For liInd = Me.Alignments.Count - 1 To 0 Step -1
			CheckedItem = Me.Alignments.Item(liInd)
			If Me.CurrentProject.AlignmentFiles.Contains(CheckedItem.Value) = False Then
				' Unchecking before removal lets the item handler clear AlignmentSource when the
				' removed file was the selected one.
				CheckedItem.Checked = False
				Me.Alignments.Remove(CheckedItem)
			End If
		Next

		' Adding new files
		Dim isIn As Boolean
		For Each onKey As AlignmentFile In CurrentProject.AlignmentFiles
			isIn = False
			For Each OnItem As CheckedListItem(Of String) In Alignments
				If OnItem.Value = onKey.Key Then

					isIn = True
					Exit For
				End If
			Next
			If isIn = False Then
				' New files are added unchecked, with the file name as text and the file key as
				' value.
				Me.Alignments.Add(New CheckedListItem(Of String)(onKey.Name.GetValue(), onKey.Key))
			End If
		Next

		Me.IsAlignmentsEnabled = (Me.Alignments.Count > 0)
	End Sub

	''' <summary>
	''' Pushes the current zoom and center without a size limit and without comparing to the top, so
	''' equal windows can be stacked twice.
	''' </summary>
	Private Sub AddZoomLevel()
		Dim loWindow As New ZoomWindow(ZoomLevel, Center.Latitude, Center.Longitude)
		PreviousGeoBounds.Push(loWindow)
	End Sub

	''' <summary>
	''' Maps a layout to enabled children and grid sizes. OneMap uses map 0 and collapses column and
	''' row; TwoHorizontal uses maps 0 and 2 with the row shared; TwoVertical uses maps 0 and 1 with
	''' the column shared; FourMaps uses all four with both shared. The Static lengths are built
	''' once per instance.
	''' </summary>
	Private Sub UpdateLayout(aiLayout As eMapLayout)
		Static GridLengthAuto As New GridLength(0)
		Static GridLengthStar As New GridLength(1, GridUnitType.Star)

		Select Case aiLayout
			Case eMapLayout.FourMaps
				Me.MapViewModels(0).IsEnabled = True
				Me.MapViewModels(1).IsEnabled = True
				Me.MapViewModels(2).IsEnabled = True
				Me.MapViewModels(3).IsEnabled = True

				Me.Column1Width = GridLengthStar
				Me.Row2Height = GridLengthStar

			Case eMapLayout.OneMap
				Me.MapViewModels(0).IsEnabled = True
				Me.MapViewModels(1).IsEnabled = False
				Me.MapViewModels(2).IsEnabled = False
				Me.MapViewModels(3).IsEnabled = False

				Me.Column1Width = GridLengthAuto
				Me.Row2Height = GridLengthAuto

			Case eMapLayout.TwoHorizontal
				Me.MapViewModels(0).IsEnabled = True
				Me.MapViewModels(1).IsEnabled = False
				Me.MapViewModels(2).IsEnabled = True
				Me.MapViewModels(3).IsEnabled = False

				Me.Column1Width = GridLengthAuto
				Me.Row2Height = GridLengthStar

			Case eMapLayout.TwoVertical
				Me.MapViewModels(0).IsEnabled = True
				Me.MapViewModels(1).IsEnabled = True
				Me.MapViewModels(2).IsEnabled = False
				Me.MapViewModels(3).IsEnabled = False

				Me.Column1Width = GridLengthStar
				Me.Row2Height = GridLengthAuto

		End Select
	End Sub
	''' <summary>
	''' Disabled maps are skipped, so hidden panes of the current layout do not redraw.
	''' </summary>
	Public Sub RedrawMaps()
		For Each loMap In MapViewModels
			If loMap.IsEnabled Then
				loMap.DrawMapWrapper()
			End If
		Next
	End Sub
	Private Sub AddLegend(aoLegend As DataLegend, aoProject As MachineProject)
		' Duplicates are detected by measurement and machine category, not by key. A second
		' machine project of the same category with the same measurement adds no LegendVM of its
		' own.
		If InternalLegendsVM.Any(Function(item As LegendVM) item.Measurement = aoLegend.Measurement AndAlso item.MachineCategory = aoProject.Category) = False Then
			Dim lsText As String = MachineProject.MeasurementToString(aoLegend.Measurement)
			Me.InternalLegendsVM.Add(New LegendVM(aoLegend, lsText, aoProject.Category, aoProject.Key))
		End If
	End Sub

	Private Sub OpenExternalMap()
		Dim lsUrl As String
		' Invariant culture keeps a dot as decimal separator in the URLs. Example: center 52.5,
		' 13.4 at zoom 16 gives the OSM fragment map=16/52.5/13.4.
		Dim latString As String = Me.Center.Latitude.ToString(CultureInfo.InvariantCulture)
		Dim lonString As String = Me.Center.Longitude.ToString(CultureInfo.InvariantCulture)
		Dim zoomString As String = Me.ZoomLevel.ToString(CultureInfo.InvariantCulture)

		Select Case Me.SelectedExternalMap.Key
			Case "Bing"
				lsUrl = $"https://www.bing.com/maps?cp={latString}~{lonString}&lvl={zoomString}"
			Case NameOf(Strings.GoogleEarth)
				Dim lsProjectName As String = Me.CurrentProject.ProjectName.GetValue()
				Dim lsFilePath As String = Path.Combine(Path.GetTempPath(), "NorriliaTemp.kml")
				Dim sri = Application.GetResourceStream(New Uri("pack://application:,,,/Norrilia.WPFContent;component/src/Resources/GoogleEarth.kml", UriKind.Absolute))
				Dim lsEarthData As String

				Using lsr As StreamReader = New StreamReader(sri.Stream)
					lsEarthData = lsr.ReadToEnd()
				End Using

				' The project name is escaped for XML before it goes into the KML. KML coordinates
				' are written longitude first, then latitude.
				lsEarthData = lsEarthData.Replace("[NAME]", System.Security.SecurityElement.Escape(lsProjectName))
				lsEarthData = lsEarthData.Replace("[LOCATION]", lonString + "," + latString)

				Using sw As StreamWriter = New StreamWriter(lsFilePath, False)
					sw.Write(lsEarthData)
					sw.Close()

				End Using
				' The temp KML path is passed to Process.Start like a URL, so the file opens with
				' the program registered for it; each call overwrites the same file.
				lsUrl = lsFilePath

			Case NameOf(Strings.GoogleMaps)
				lsUrl = $"https://www.google.com/maps/@?api=1&map_action=map&center={latString},{lonString}&zoom={zoomString}"

			Case "OSM"
				lsUrl = $"https://www.openstreetmap.org/#map={zoomString}/{latString}/{lonString}"

			Case Else
				lsUrl = ""

		End Select

		Try
			' Any failure to start the browser or viewer is swallowed and the map view stays as it
			' was.
			Process.Start(lsUrl)
		Catch
		End Try
	End Sub

	''' <summary>
	''' Runs on a thread-pool thread once the timer delay has passed. The event lets the view cancel
	''' or supply the viewport whose bounds the attribution query needs.
	''' </summary>
	Private Sub ProcessAttributionsTimer(state As Object)
		Dim loArgs As New MapAttributionEventArgs()

		OnPreviewAttribution(loArgs)
		If loArgs.Cancel = False Then SetAttribution(loArgs.Viewport)
	End Sub

#End Region 'Methods

#Region "Read/Write"

	Public Sub Write(aoWriter As XmlWriter)
		' Writes MapParent with layout, zoom, center, external map key, the first checked
		' alignment, the view flags, the first checked provider and one MapChild per child.
		' Alignment and provider elements are omitted when nothing is checked.
		aoWriter.WriteStartElement("MapParent")

		' The layout is written as a number, and Read parses it back with ValueAsInt.
		aoWriter.WriteElementString(NameOf(Me.MapLayout), XmlConvert.ToString(Me.MapLayout))
		aoWriter.WriteElementString(NameOf(Me.ZoomLevel), XmlConvert.ToString(Me.ZoomLevel))
		' Twelve fixed decimals, for example "52.500000000000,13.400000000000", which Read parses
		' with Location.Parse in invariant culture.
		aoWriter.WriteElementString(NameOf(Me.Center), FormattableString.Invariant($"{Me.Center.Latitude:f12},{Me.Center.Longitude:f12}"))
		aoWriter.WriteElementString(NameOf(Me.SelectedExternalMap), Me.SelectedExternalMap.Key)

		For Each loAlignment In Me.Alignments
			If loAlignment.Checked Then
				aoWriter.WriteElementString("Alignment", loAlignment.Value)
				Exit For
			End If
		Next

		aoWriter.WriteElementString(NameOf(Me.ViewFilteredDataOnly), XmlConvert.ToString(Me.ViewFilteredDataOnly))
		aoWriter.WriteElementString(NameOf(Me.ViewLocationInclusions), XmlConvert.ToString(Me.ViewLocationInclusions))
		aoWriter.WriteElementString(NameOf(Me.ViewLocationExclusions), XmlConvert.ToString(Me.ViewLocationExclusions))

		For Each loProvider As CheckedListItem(Of AzureMapProviderType) In BaseMapProviders
			If loProvider.Checked Then
				' "G" writes the enum name, which ImportProviderKey maps back to the same value.
				aoWriter.WriteElementString("ProviderManager", loProvider.Value.ToString("G"))
				Exit For
			End If
		Next

		For liInd As Integer = 0 To Me.MapViewModels.Count - 1
			aoWriter.WriteStartElement("MapChild")
			' The index attribute lets Read find the matching child even if the elements are
			' reordered.
			aoWriter.WriteAttributeString("index", XmlConvert.ToString(liInd))

			Me.MapViewModels.Item(liInd).Write(aoWriter)

			'Wrap up MapChild
			aoWriter.WriteEndElement()
		Next

		'Wrap up MapParent
		aoWriter.WriteEndElement()
	End Sub

	''' <summary>
	''' Restores state from the current format if it is present, otherwise from the older format.
	''' SuspendEvents is held in Try and Finally, so restored legend selections never mark the
	''' project dirty, even when reading fails partway.
	''' </summary>
	Public Sub Read(aoNewVM As XPath.XPathNavigator, aoOldVM As XPath.XPathNavigator)
		SuspendEvents = True
		Try

		If aoNewVM IsNot Nothing Then

			Dim loParentKey As XPath.XPathNavigator = aoNewVM.SelectSingleNode("MapParent")

			Dim liZoomLevel As Integer = loParentKey.SelectSingleNode(NameOf(Me.ZoomLevel)).ValueAsInt
			Me.ZoomLevel = liZoomLevel

			' A missing or unparsable center keeps the current one and reading goes on.
			Try
				Dim loCenter As Location = Location.Parse(loParentKey.SelectSingleNode(NameOf(Me.Center)).Value, CultureInfo.InvariantCulture)
				Me.Center = loCenter
			Catch ex As Exception
				' Unable to show saved center point.
			End Try


			Me.SelectedExternalMap = Me.ExternalMaps.SingleOrDefault(Function(item As ExternalMap) item.Key = loParentKey.SelectSingleNode(NameOf(Me.SelectedExternalMap)).Value)

			Me.ViewFilteredDataOnly = loParentKey.SelectSingleNode(NameOf(Me.ViewFilteredDataOnly)).ValueAsBoolean

			' The inclusion and exclusion flags are optional; when their element is absent the
			' current values stay.
			Dim loNav As XPath.XPathNavigator = loParentKey.SelectSingleNode(NameOf(Me.ViewLocationInclusions))
			If loNav IsNot Nothing Then Me.ViewLocationInclusions = loNav.ValueAsBoolean
			loNav = loParentKey.SelectSingleNode(NameOf(Me.ViewLocationExclusions))
			If loNav IsNot Nothing Then Me.ViewLocationExclusions = loNav.ValueAsBoolean

			loNav = loParentKey.SelectSingleNode("Alignment")
			If loNav IsNot Nothing Then
				Dim lsValue = loNav.Value

				For Each loAlignment In Me.Alignments
					If loAlignment.Value = lsValue Then
						' Checking the saved alignment runs Alignments_ItemPropertyChanged, which
						' unchecks the others and builds the AlignmentSource.
						loAlignment.Checked = True
						Exit For
					End If
				Next
			End If

			Dim lobBasemapiProviderType As AzureMapProviderType = ImportProviderKey(loParentKey.SelectSingleNode("ProviderManager").Value)

			' Checking the restored provider runs MapProviders_ItemPropertyChanged, which unchecks
			' the rest and rebuilds the providers of every child.
			Me.BaseMapProviders.Single(Function(item As CheckedListItem(Of AzureMapProviderType)) item.Value = lobBasemapiProviderType).Checked = True


			For Each loNode As XPath.XPathNavigator In aoNewVM.Select("MapParent/MapChild")
				Dim liIndex As Integer = loNode.SelectSingleNode("@index").ValueAsInt
				Dim loSelectedLegend As LegendVM
				Dim loMapVM = Me.MapViewModels(liIndex)
				' Use the key to find the legend VM
				loSelectedLegend = Me.InternalLegendsVM.SingleOrDefault(Function(item As LegendVM) As Boolean
																					Dim key As XPath.XPathNavigator = loNode.SelectSingleNode("SelectedLegendKey")
																					If key Is Nothing Then Return False
																					Return item.Key = key.Value
																				End Function)
				loMapVM.SelectedLegendVM = loSelectedLegend
			Next

			' The layout is applied last, after zoom, center and legends are in place, through
			' UpdateLayout.
			Me.MapLayout = CType(loParentKey.SelectSingleNode(NameOf(Me.MapLayout)).ValueAsInt, eMapLayout)

		ElseIf aoOldVM IsNot Nothing Then
			'<!-- START OLD VIEW MODEL CODE, do not use, remove with old configuration (10 -> 11 -->

			Dim loNewVM As MapView = Nothing
			' The older format is read into a MapView and mapped onto every child. A NaN center
			' gives Location.Empty, and the last matching legend in the view wins because the loop
			' does not stop early.
			loNewVM = New MapView()
			loNewVM.Read(aoOldVM)

			If Double.IsNaN(loNewVM.CenterY.GetValue()) OrElse Double.IsNaN(loNewVM.CenterX.GetValue()) Then
				Me.Center = Location.Empty
			Else
				Me.Center = New Location(loNewVM.CenterY.GetValue(), loNewVM.CenterX.GetValue())
			End If
			Me.ViewFilteredDataOnly = loNewVM.FilteredDataOnly.GetValue()
			Me.ZoomLevel = loNewVM.ZoomLevel.GetValue()

			For Each loAlignment In Me.Alignments
				loAlignment.Checked = (loAlignment.Value = loNewVM.SelectedAlignmentFileKey.GetValue())
			Next

			For Each lmapVM In MapViewModels
				Select Case loNewVM.MapViewSource.GetValue()
					Case eCoverageType.IndividualPass
						lmapVM.SelectedDataSource = lmapVM.DataSourceList.SingleOrDefault(Function(item As CheckableItemWPF(Of MapChildVM.eSource)) item.Value = MapChildVM.eSource.IndividualPasses)
					Case eCoverageType.FinalCoverage
						lmapVM.SelectedDataSource = lmapVM.DataSourceList.SingleOrDefault(Function(item As CheckableItemWPF(Of MapChildVM.eSource)) item.Value = MapChildVM.eSource.FinalCoverage)
					Case eCoverageType.None
						lmapVM.SelectedDataSource = Nothing
					Case eCoverageType.RawData
						lmapVM.SelectedDataSource = lmapVM.DataSourceList.SingleOrDefault(Function(item As CheckableItemWPF(Of MapChildVM.eSource)) item.Value = MapChildVM.eSource.Raw)
				End Select

				For Each loLegend As LegendVM In LegendsView
					If loLegend.Measurement = loNewVM.SelectedMeasurement.GetValue() Then
						lmapVM.SelectedLegendVM = loLegend
					End If
				Next

				lmapVM.LegendExpanded = loNewVM.ShowLegend.GetValue()

				For Each loPass In lmapVM.PassesList
					loPass.Checked = loNewVM.SelectedPasses.Contains(loPass.Value)
				Next

				Dim lobBasemapiProviderType As AzureMapProviderType = ImportProviderKey(loNewVM.ProviderKey.GetValue())

				' The saved provider is the same for every map, so checking it inside the loop
				' repeats the same selection for each child.
				Me.BaseMapProviders.Single(Function(item As CheckedListItem(Of AzureMapProviderType)) item.Value = lobBasemapiProviderType).Checked = True
			Next
			'<!-- END OLD VIEW MODEL CODE -->
		End If

		Finally
			SuspendEvents = False
		End Try
	End Sub

	''' <summary>
	''' Maps old and current provider names to the current types. For example, "CanvasLight" becomes
	''' AzureBaseRoad and "Aerial" becomes AzureAerial; any unknown name, including "None", becomes
	''' None.
	''' </summary>
	Private Shared Function ImportProviderKey(aKey As String) As AzureMapProviderType
		Dim loProviderType As AzureMapProviderType

		Select Case aKey
			Case "AerialOnDemand", "BingRestAerialSource", "AzureImageryBaseLabelsRoad"
				loProviderType = AzureMapProviderType.AzureImageryBaseLabelsRoad

			Case "Aerial", "AzureAerial"
				loProviderType = AzureMapProviderType.AzureAerial

			Case "AzureImageryBaseHybridRoad"
				loProviderType = AzureMapProviderType.AzureImageryBaseHybridRoad

			Case "BingRestRoadSource", "CanvasGray", "CanvasLight", "RoadOnDemand", "AzureBaseRoad"
				loProviderType = AzureMapProviderType.AzureBaseRoad

			Case "CanvasDark", "AzureBaseDarkGrey"
				loProviderType = AzureMapProviderType.AzureBaseDarkGrey

			Case Else
				loProviderType = AzureMapProviderType.None

		End Select

		Return loProviderType

	End Function

	Friend Sub SetAttribution(aGeoBounds As LocationRect)
		' Runs on the timer thread, so the checked provider is read on the UI thread through the
		' dispatcher.
		Dim loSelectedProvider As CheckedListItem(Of AzureMapProviderType) = Application.Current.Dispatcher.Invoke(Of CheckedListItem(Of AzureMapProviderType))(Function() BaseMapProviders.SingleOrDefault(Function(item As CheckedListItem(Of AzureMapProviderType)) item.Checked))
		Dim attributionText As String
		' The text is empty when the base map is hidden, when nothing is checked or when map 0 has
		' no providers yet.
		If loSelectedProvider Is Nothing OrElse loSelectedProvider.Value = AzureMapProviderType.None OrElse MapViewModels(0).BasemapProviders Is Nothing Then
			attributionText = String.Empty
		Else
			' The first supported source of each provider of map 0 is sent, and the call blocks
			' the timer thread on Result until the service answers. The arguments follow the order
			' longitude then latitude, southwest corner first.
			Dim roadSources As IEnumerable(Of String) = MapViewModels(0).BasemapProviders.Select(Function(provider As MapProviderBase) provider.SupportedSources.Item(0))
			Dim attributions As ReadOnlyCollection(Of String) = Me._AttributionService.GetAttributionAsync(roadSources, Me.ZoomLevel, aGeoBounds.Southwest.Longitude, aGeoBounds.Southwest.Latitude, aGeoBounds.Northeast.Longitude, aGeoBounds.Northeast.Latitude).Result
			attributionText = String.Join(" ", attributions)
		End If
		' Every map gets the same text joined by single spaces, since all maps share one base map.
		For Each loMapVM As MapChildVM In MapViewModels
			loMapVM.Attribution = attributionText
		Next
	End Sub

	Friend Sub StartAttributionTimer()
		' A due time of 3000 ms with an infinite period makes the timer fire once; each call
		' replaces a pending due time.
		Me._AttributionTimer.Change(AttributionTimerInterval, Timeout.Infinite)
	End Sub

	Friend Sub StopAttributionTimer()
		' Cancels a pending attribution request without disposing the timer.
		Me._AttributionTimer.Change(Timeout.Infinite, Timeout.Infinite)
	End Sub

	''' <summary>
	''' Index 0 is always the hide entry. When the SRS is known and only that entry exists, the five
	''' road and aerial entries are added and Road, at index 1, is checked. When the SRS is unknown,
	''' the hide entry is checked and any added entries stay in the list.
	''' </summary>
	Private Sub UpdateBasemapList()
		If Me.BaseMapProviders.Count = 0 Then
			Me.BaseMapProviders.Add(New CheckedListItem(Of AzureMapProviderType)("Hide base map", AzureMapProviderType.None))
		End If

		If Me.IsKnownSRS Then
			If Me.BaseMapProviders.Count = 1 Then
				Me.BaseMapProviders.Add(New CheckedListItem(Of AzureMapProviderType)("Road", AzureMapProviderType.AzureBaseRoad))
				Me.BaseMapProviders.Add(New CheckedListItem(Of AzureMapProviderType)("Road - Dark", AzureMapProviderType.AzureBaseDarkGrey))
				Me.BaseMapProviders.Add(New CheckedListItem(Of AzureMapProviderType)("Aerial", AzureMapProviderType.AzureAerial))
				Me.BaseMapProviders.Add(New CheckedListItem(Of AzureMapProviderType)("Aerial with labels", AzureMapProviderType.AzureImageryBaseLabelsRoad))
				Me.BaseMapProviders.Add(New CheckedListItem(Of AzureMapProviderType)("Aerial with labels and roads", AzureMapProviderType.AzureImageryBaseHybridRoad))
				Me.BaseMapProviders(1).Checked = True
			End If
		Else
			Me.BaseMapProviders(0).Checked = True
		End If
	End Sub

	Private Sub UpdateBasemapProviders()
		' Single needs exactly one checked entry. Each child then gets its own list from a
		' separate Build call.
		_ProviderBuilder.ProviderType = Me.BaseMapProviders.Single(Function(item As CheckedListItem(Of AzureMapProviderType)) item.Checked).Value

		For Each loMapVM In Me.MapViewModels
			loMapVM.BasemapProviders = _ProviderBuilder.Build()
		Next
	End Sub
#End Region 'Read/Write


	''' <summary>
	''' Shared by the mini map and the base maps; its provider type and SRS flag must be set before
	''' each Build.
	''' </summary>
	Private ReadOnly _ProviderBuilder As ProviderBuilder
	Private ReadOnly _AttributionService As PrisaviaGroup.Maps.Azure.Render.AzureAttributionService

	''' <summary>
	''' Created in the constructor, rescheduled by StartAttributionTimer and disposed in Dispose.
	''' </summary>
	Private ReadOnly _AttributionTimer As Timer
	Private mSelectedExternalMap As ExternalMap
	Private mZoomSelectChecked As Boolean
	Private mViewFilteredDataOnly As Boolean = True
	Private mViewLocationInclusions As Boolean
	Private mViewLocationExclusions As Boolean
	Private mCurrentPosition As String = String.Empty
	Private mAlignmentSource As AlignmentMapSource
	''' <summary>
	''' Starts in Normal mode, the only mode from which every interactive command can start.
	''' </summary>
	Private mInteractionMode As eInteractionMode = eInteractionMode.Normal
	Private mZoomLevel As Integer
	''' <summary>
	''' Starts empty until a child, a command or Read sets a center.
	''' </summary>
	Private mCenter As Location = Location.Empty
	Private mMinZoomLevel As Integer
	Private mMaxZoomLevel As Integer
	Private _IsKnownSRS As Boolean
	''' <summary>
	''' Only ever pushed by AddZoomLevel and popped by ZoomBack; Read does not restore it.
	''' </summary>
	Private _PreviousGeoBounds As Stack(Of ZoomWindow)
	Private mAlignmentSelectionVisibility As Visibility = Visibility.Visible
	Private mLayoutVisibility As Visibility = Visibility.Visible
	Private mRulerVisibility As Visibility
	Private mAdvancedZoomVisibility As Visibility = Visibility.Visible
	Private mBaseMapProvidersVisibility As Visibility = Visibility.Visible
	Private mViewFilterOptionsVisibility As Visibility = Visibility.Visible
	Private mViewLocationsFiltersVisibility As Visibility = Visibility.Visible
	Private mIsAlignmentsEnabled As Boolean
	Private mCanZoomToStation As Boolean

End Class
