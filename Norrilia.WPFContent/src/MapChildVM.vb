' Holds the view-model state behind one map pane: the chosen legend and data source, zoom and
' centre, the ruler and zoom-box tools, and the inclusion and exclusion location-filter polygons.
' Changes to the legend, data source, zoom level, filtered-only flag or checked passes go through
' DrawMapWrapper, which queues DrawMap on the application dispatcher at background priority.
' DrawMap builds or reuses a data view, asks the machine project for a tile file, hands it to the
' tiled provider and records the first point, last point, extent and centre that the zoom commands
' use. Selecting a legend runs Update before drawing, and Update creates the tiled provider that
' DrawMap later fills. The mouse handlers take no arguments and read MouseLocation, so the view
' must set it before each call.
#Region " Imports "

Imports GalaSoft.MvvmLight.CommandWpf
Imports DotSpatial.Positioning
Imports System.Collections.ObjectModel
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports Telerik.Windows.Controls.Map
Imports LORDATIX.Geometry
Imports Norrilia.Readers
Imports Norrilia.Languages


#End Region


''' <summary>
''' Owns the individual-passes data view, the tiled data provider and the mini-map provider, and
''' releases them in Dispose. The static and dynamic item collections come from the caller and are
''' only wrapped read-only here, so the caller's changes show through.
''' </summary>
Public NotInheritable Class MapChildVM
    Inherits ObservableObject
    Implements IDisposable

#Region " Properties "

    Public Property BasemapProviders As ReadOnlyCollection(Of MapProviderBase)

    Public Property MiniMapProvider As MapProviderBase

    ''' <summary>
    ''' Created once in Update, using the SRS flag of that moment. A later SRS change does not
    ''' rebuild it. DrawMap replaces its MapSource, and ClearDataProvider empties it.
    ''' </summary>
    Friend Property DataProvider As CustomTiledProvider

    Public Property ClusteringEnabled As Boolean

    Public Property ClusterGenerator As IClusterGenerator

    Private mMiniMapExpanderVisibility As Visibility = Visibility.Collapsed

    Public Property MiniMapExpanderVisibility As Visibility
        Get
            Return mMiniMapExpanderVisibility
        End Get
        Set
            SetProperty(mMiniMapExpanderVisibility, Value)
        End Set
    End Property

    ''' <summary>
    ''' Pixel size of the map view, written by the view. ZoomToExtent divides it by the data extent
    ''' to choose a zoom level, so it must be set before ZoomExtent runs.
    ''' </summary>
    Public Property ActualWidth As Double

    Public Property ActualHeight As Double

    ''' <summary>
    ''' True only between a left-button press that started a ruler segment or a zoom box and the
    ''' following release. MapMouseMove ignores drag handling while it is False.
    ''' </summary>
    Private Property MouseDown As Boolean

    ''' <summary>
    ''' Red polyline that is placed on LocalItems only while InteractionMode is Ruler. Its points
    ''' are cleared on every mode change.
    ''' </summary>
    Private ReadOnly Property RulerLine As PolylineData

    Public ReadOnly Property RulerInfo As RulerVM = New RulerVM

    ''' <summary>
    ''' Zoom-box rectangle whose extended data holds the "MouseDownLocation" anchor that the
    ''' constructor registers. The mouse handlers size the box from that anchor to the pointer.
    ''' </summary>
    Friend ReadOnly Property MapZoomSelection As RectangleData

    Private ReadOnly Property ExclusionStyle As MapShapeFill

    Private ReadOnly Property InclusionStyle As MapShapeFill

    ''' <summary>
    ''' Rebuilt from scratch by DrawLocationFilters each time. MapLocationFilters is the read-only
    ''' wrapper over it that the view binds to.
    ''' </summary>
    Public ReadOnly Property InternalMapLocationFilters As ObservableCollection(Of Object)

    Public ReadOnly Property MapLocationFilters As ReadOnlyObservableCollection(Of Object)

    ''' <summary>
    ''' Raised by ZoomToExtent before Center and ZoomLevel change, so handlers still see the old
    ''' view.
    ''' </summary>
    Friend Event ZoomingToExtent()

    ''' <summary>
    ''' Raised by ContextSearch with the clicked location and by CenterSearch with the current
    ''' Center.
    ''' </summary>
    Friend Event SearchLocation(sender As MapChildVM, aLocation As Location)

    Public ReadOnly Property StaticItems As ObservableCollection(Of Object)

    Public ReadOnly Property StaticItemsRO As ReadOnlyObservableCollection(Of Object)

    Public ReadOnly Property DynamicItems As ObservableCollection(Of Object)

    Public ReadOnly Property DynamicItemsRO As ReadOnlyObservableCollection(Of Object)

    ''' <summary>
    ''' Holds the tool shapes (ruler line, zoom box). Every InteractionMode change clears it.
    ''' </summary>
    Public ReadOnly Property LocalItems As ObservableCollection(Of MapShapeData)

    Public ReadOnly Property LocalItemsRO As ReadOnlyObservableCollection(Of MapShapeData)

    Public ReadOnly Property LegendsView As ListCollectionView

    Private _Attribution As String = ""

    Public Property Attribution As String
        Get
            Return _Attribution
        End Get
        Set
            SetProperty(_Attribution, Value)
        End Set
    End Property

    Private mSelectedLegendVM As LegendVM

    ''' <summary>
    ''' Setting the same legend again does nothing. A different legend first runs Update, which
    ''' refreshes the SRS flag, the source list and the pass list for that legend's machine project,
    ''' and then queues a redraw.
    ''' </summary>
    Public Property SelectedLegendVM As LegendVM
        Get
            Return mSelectedLegendVM
        End Get
        Set
            If [Set](mSelectedLegendVM, Value) Then
                Update()
                DrawMapWrapper()
            End If
        End Set
    End Property

    Private mCenter As Location = Location.Empty

    ''' <summary>
    ''' Compares only latitude and longitude, so assigning an equal location raises no change. It
    ''' starts as Empty, and DrawMap moves it to the first data point while it is still empty.
    ''' </summary>
    Public Property Center As Location
        Get
            Return mCenter
        End Get
        Set
            If mCenter.Latitude <> Value.Latitude OrElse mCenter.Longitude <> Value.Longitude Then
                SetProperty(mCenter, Value)
            End If
        End Set
    End Property

    Private mToolsVisibility As Visibility = Visibility.Visible

    Public Property ToolsVisibility As Visibility
        Get
            Return mToolsVisibility
        End Get
        Set
            [Set](mToolsVisibility, Value)
        End Set
    End Property

    Private mDataSourceReadOnly As Boolean

    ''' <summary>
    ''' Stores the flag without change notification. When True, Update skips the whole source,
    ''' visibility and pass-list refresh.
    ''' </summary>
    Friend Property DataSourceReadOnly As Boolean
        Get
            Return mDataSourceReadOnly
        End Get
        Set
            If mDataSourceReadOnly <> Value Then
                mDataSourceReadOnly = Value
            End If
        End Set
    End Property

    Private mDataSourcesVisibility As Visibility = Visibility.Visible

    ''' <summary>
    ''' While ShowDataSources is False, a request to show the source picker is dropped, but a
    ''' request to hide it still applies.
    ''' </summary>
    Public Property DataSourcesVisibility As Visibility
        Get
            Return mDataSourcesVisibility
        End Get
        Set
            If ShowDataSources = False And Value = Visibility.Visible Then
                Exit Property
            End If
            [Set](mDataSourcesVisibility, Value)
        End Set
    End Property

    Private mCurrentPosition As String = String.Empty

    ''' <summary>
    ''' Set from ConvertLocationToString on every mouse move, and by DrawMap when it is still empty.
    ''' It holds a northing line and an easting line.
    ''' </summary>
    Public Property CurrentPosition As String
        Get
            Return mCurrentPosition
        End Get
        Private Set
            [Set](mCurrentPosition, Value)
        End Set
    End Property

    Private mMapState As eMapState

    ''' <summary>
    ''' Each state maps to a status text. Status in turn sets StatusVisibility: for example, Success
    ''' and Undefined give an empty text and so hide the status. Some texts are literals and the
    ''' rest come from the localized Strings resource.
    ''' </summary>
    Public Property MapState As eMapState
        Get
            Return mMapState
        End Get
        Set
            If mMapState <> Value Then
                mMapState = Value
                ' Reads the property after the field was updated, so the switch works on the new
                ' state.
                Select Case MapState

                    Case eMapState.EmptyProject
                        Status = "No data in the project."
                    Case eMapState.FilterOutdated
                        Status = Strings.ApplyFilterLong
                    Case eMapState.NoFilterMatches
                        Status = Strings.ErrorNoFilteredData
                    Case eMapState.NothingSelected
                        Status = "No data is selected"
                    Case eMapState.Success
                        Status = String.Empty
                    Case eMapState.Undefined
                        Status = String.Empty
                    Case eMapState.Drawing
                        Status = Strings.DrawingMap
                End Select
            End If
        End Set
    End Property

    Private _IsKnownSRS As Boolean

    ''' <summary>
    ''' Set by Update: True when the project's primary display SRS does not match Web Mercator. It
    ''' keeps its last value, which starts False, when the project has no primary SRS. It selects
    ''' MapSRS, the ruler's distance formula and the provider's constructor argument.
    ''' </summary>
    Private Property IsKnownSRS As Boolean
        Get
            Return _IsKnownSRS
        End Get
        Set
            _IsKnownSRS = Value
        End Set
    End Property

    Private mAlignmentSource As IMapItemsVirtualizationSource

    Public Property AlignmentSource As IMapItemsVirtualizationSource
        Get
            Return mAlignmentSource
        End Get
        Set
            [Set](mAlignmentSource, Value)
        End Set
    End Property

    Private mStatus As String = String.Empty

    Public Property Status As String
        Get
            Return mStatus
        End Get
        Private Set
            If [Set](mStatus, Value) Then
                ' An empty status uses Hidden rather than Collapsed, so the status area keeps its
                ' layout space.
                If String.IsNullOrEmpty(Status) Then
                    StatusVisibility = Visibility.Hidden
                Else
                    StatusVisibility = Visibility.Visible
                End If
            End If
        End Set
    End Property

    Private mLegendExpanded As Boolean = True

    Public Property LegendExpanded As Boolean
        Get
            Return mLegendExpanded
        End Get
        Set
            [Set](mLegendExpanded, Value)
        End Set
    End Property

    Private mSelectionsExpanded As Boolean = True

    Public Property SelectionsExpanded As Boolean
        Get
            Return mSelectionsExpanded
        End Get
        Set
            [Set](mSelectionsExpanded, Value)
        End Set
    End Property

    Private mAllowDataSelection As Boolean = True

    Public Property AllowDataSelection As Boolean
        Get
            Return mAllowDataSelection
        End Get
        Set
            [Set](mAllowDataSelection, Value)
        End Set
    End Property

    Private mStatusVisibility As Visibility = Visibility.Collapsed

    Public Property StatusVisibility As Visibility
        Get
            Return mStatusVisibility
        End Get
        Private Set
            [Set](mStatusVisibility, Value)
        End Set
    End Property

    Private mSearchVisibility As Visibility = Visibility.Visible

    Public Property SearchVisibility As Visibility
        Get
            Return mSearchVisibility
        End Get
        Set
            [Set](mSearchVisibility, Value)
        End Set
    End Property

    Private mSourceFinalCoverageVisibility As Visibility = Visibility.Visible

    Public Property SourceFinalCoverageVisibility As Visibility
        Get
            Return mSourceFinalCoverageVisibility
        End Get
        Set
            [Set](mSourceFinalCoverageVisibility, Value)
        End Set
    End Property

    Private mSourcePassesVisibility As Visibility = Visibility.Visible

    Public Property SourcePassesVisibility As Visibility
        Get
            Return mSourcePassesVisibility
        End Get
        Set
            [Set](mSourcePassesVisibility, Value)
        End Set
    End Property

    Private mSourceRawVisibility As Visibility = Visibility.Visible

    Public Property SourceRawVisibility As Visibility
        Get
            Return mSourceRawVisibility
        End Get
        Set
            [Set](mSourceRawVisibility, Value)
        End Set
    End Property

    Private mPassesVisibility As Visibility = Visibility.Collapsed

    ''' <summary>
    ''' Driven by SelectedDataSource: Visible only while the individual-passes source is selected,
    ''' so the pass checklist appears only when it matters.
    ''' </summary>
    Public Property PassesVisibility As Visibility
        Get
            Return mPassesVisibility
        End Get
        Set
            [Set](mPassesVisibility, Value)
        End Set
    End Property

    Private mZoomLevel As Integer = 16

    ''' <summary>
    ''' Values outside MinZoomLevel..MaxZoomLevel are ignored silently. With the defaults 10..21,
    ''' setting 22 leaves the level at 16. A real change queues a redraw, because DrawMap asks for a
    ''' tile file at this level.
    ''' </summary>
    Public Property ZoomLevel As Integer
        Get
            Return mZoomLevel
        End Get
        Set
            If mZoomLevel <> Value AndAlso Value <= MaxZoomLevel AndAlso Value >= MinZoomLevel Then
                If SetProperty(mZoomLevel, Value) Then
                    DrawMapWrapper()
                End If
            End If
        End Set
    End Property

    Private mViewFilteredDataOnly As Boolean = True

    ''' <summary>
    ''' Passed to the tile source's ShowOnlyFiltered flag on every draw, so a change queues a
    ''' redraw.
    ''' </summary>
    Public Property ViewFilteredDataOnly As Boolean
        Get
            Return mViewFilteredDataOnly
        End Get
        Set
            If [Set](mViewFilteredDataOnly, Value) Then
                DrawMapWrapper()
            End If
        End Set
    End Property

    Private mMinZoomLevel As Integer = 10

    ''' <summary>
    ''' Changing either bound does not clamp the current ZoomLevel. Only later ZoomLevel sets and
    ''' ZoomToExtent's search range use it.
    ''' </summary>
    Public Property MinZoomLevel As Integer
        Get
            Return mMinZoomLevel
        End Get
        Friend Set
            [Set](mMinZoomLevel, Value)
        End Set
    End Property

    Private mMaxZoomLevel As Integer = 21

    Public Property MaxZoomLevel As Integer
        Get
            Return mMaxZoomLevel
        End Get
        Friend Set
            [Set](mMaxZoomLevel, Value)
        End Set
    End Property

    Private mMouseWheelMode As MouseWheelBehavior = MouseWheelBehavior.ZoomToPoint

    Public Property MouseWheelMode As MouseWheelBehavior
        Get
            Return mMouseWheelMode
        End Get
        Set
            [Set](mMouseWheelMode, Value)
        End Set
    End Property

    Private mIsKeyboardNavigationEnabled As Boolean = True

    Public Property IsKeyboardNavigationEnabled As Boolean
        Get
            Return mIsKeyboardNavigationEnabled
        End Get
        Set
            [Set](mIsKeyboardNavigationEnabled, Value)
        End Set
    End Property

    Private mDistanceUnit As Telerik.Windows.Controls.Map.DistanceUnit

    ''' <summary>
    ''' Set by Update from the project's display distance unit: US survey feet give miles, and any
    ''' other unit gives kilometres.
    ''' </summary>
    Public Property DistanceUnit As Telerik.Windows.Controls.Map.DistanceUnit
        Get
            Return mDistanceUnit
        End Get
        Friend Set
            [Set](mDistanceUnit, Value)
        End Set
    End Property

    ''' <summary>
    ''' Has one checkable entry per pass number from 1 to the data view's MaxPass, kept in step by
    ''' Update. Toggling an entry's Checked state queues a redraw through
    ''' PassesList_ItemPropertyChanged.
    ''' </summary>
    Public ReadOnly Property PassesList As ObservableItemCollection(Of CheckedListItem(Of Integer))

    ''' <summary>
    ''' A list of supported data sources to display data from
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property DataSourceList As Collection(Of CheckableItemWPF(Of eSource))

    Private mMouseLocation As Location

    ''' <summary>
    ''' Written by the view before it calls the mouse handlers. The handlers read it instead of
    ''' taking a parameter.
    ''' </summary>
    Public Property MouseLocation As Location
        Get
            Return mMouseLocation
        End Get
        Set
            SetProperty(mMouseLocation, Value)
        End Set
    End Property

    Private mCursor As Cursor

    Public Property Cursor As Cursor
        Get
            Return mCursor
        End Get
        Set
            [Set](mCursor, Value)
        End Set
    End Property

    Private mInteractionMode As eInteractionMode = eInteractionMode.Normal

    ''' <summary>
    ''' A real change first clears the tool shapes, the ruler points and the ruler text, so no
    ''' half-finished measurement or zoom box survives a switch. Only Ruler puts the ruler line back
    ''' and shows the ruler readout. MouseDown is left as it is.
    ''' </summary>
    Friend Property InteractionMode As eInteractionMode
        Get
            Return mInteractionMode
        End Get
        Set
            If [Set](mInteractionMode, value) Then
                LocalItems.Clear()
                RulerLine.Points.Clear()
                RulerInfo.Text = String.Empty
                Select Case value
                    Case eInteractionMode.Disabled
                        Cursor = Cursors.Arrow
                        RulerInfo.Visibility = Visibility.Collapsed
                    Case eInteractionMode.Normal
                        Cursor = Cursors.Arrow
                        RulerInfo.Visibility = Visibility.Collapsed
                    Case eInteractionMode.ZoomSelection
                        Cursor = Cursors.Cross
                        RulerInfo.Visibility = Visibility.Collapsed
                    Case eInteractionMode.Ruler
                        LocalItems.Add(RulerLine)
                        Cursor = Cursors.Pen
                        RulerInfo.Visibility = Visibility.Visible
                End Select
            End If
        End Set
    End Property


    Private mIsLocationFilterDrawingEnabled As Boolean = True

    ''' <summary>
    ''' Turning this off makes DrawLocationFilters clear all filter polygons. Turning it back on
    ''' rebuilds them.
    ''' </summary>
    Friend Property IsLocationFilterDrawingEnabled As Boolean
        Get
            Return mIsLocationFilterDrawingEnabled
        End Get
        Set
            If [Set](mIsLocationFilterDrawingEnabled, Value) Then
                DrawLocationFilters()
            End If
        End Set
    End Property

    Private mViewLocationInclusions As Boolean
    ''' <summary>
    ''' Starts False, so no inclusion polygons are drawn until the view enables this. Each change
    ''' rebuilds the polygon list.
    ''' </summary>
    Friend Property ViewLocationInclusions As Boolean
        Get
            Return mViewLocationInclusions
        End Get
        Set
            If [Set](mViewLocationInclusions, Value) Then
                DrawLocationFilters()
            End If
        End Set
    End Property

    Private mViewLocationExclusions As Boolean
    ''' <summary>
    ''' Starts False, like the inclusion flag. Each change rebuilds the whole polygon list, not just
    ''' the exclusions.
    ''' </summary>
    Friend Property ViewLocationExclusions As Boolean
        Get
            Return mViewLocationExclusions
        End Get
        Set
            If [Set](mViewLocationExclusions, Value) Then
                DrawLocationFilters()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Empty disables ZoomFirst. DrawMap sets it from the tile file's first point, or resets it to
    ''' Empty when nothing could be drawn.
    ''' </summary>
    Private Property FirstPoint As Location = Location.Empty

    Private Property LastPoint As Location = Location.Empty

    Private Property DataCenter As Location

    ''' <summary>
    ''' Pixel size of the drawn data at the zoom level of the draw that produced it. ZoomExtent and
    ''' both search commands require it to be non-empty. A draw that finds no data leaves it and
    ''' DataCenter at their previous values.
    ''' </summary>
    Private Property DataExtent As SizeD

    ''' <summary>
    ''' Cached view filtered to the checked passes. DrawMap reuses it while its combined group
    ''' equals the newly built one, and disposes and replaces it otherwise. Dispose also releases
    ''' it.
    ''' </summary>
    Private Property IndividualPassesView As MachineDataView

    ''' <summary>
    ''' CreateSearchVM writes the converted search point into this object, so it must be assigned
    ''' before a search starts.
    ''' </summary>
    Friend Property SearchSettings As MapSearchSettings

    ''' <summary>
    ''' When set, DrawMap uses this view directly instead of building one from the project's
    ''' processed filters, as long as its machine category matches the legend's project. It also
    ''' makes a successful draw count as Success even when the filter group is not applied.
    ''' </summary>
    Public Property SelectedDataView As MachineDataView

    Private Property CurrentProject As Project

    Private ReadOnly Property CurrentMachineProject As MachineProject
        Get
            ' Looked up from the selected legend's machine project key. It is Nothing when no
            ' legend is selected.
            Return If(SelectedLegendVM Is Nothing, Nothing, CurrentProject.MachineProjects(SelectedLegendVM.MachineProjectKey))
        End Get
    End Property

    ''' <summary>
    ''' DrawMapWrapper queues a draw only while this and IsVisible are both True. IsVisible starts
    ''' False, so nothing draws until the view marks the pane visible.
    ''' </summary>
    Friend Property IsEnabled As Boolean = True

    Friend Property IsVisible As Boolean

    Friend Property ShowDataSources As Boolean = True

    Private ReadOnly Property MapSRS As LORDATIX.GeoFramework.SpatialReferenceSystem
        Get
            ' GRS80 when IsKnownSRS is True, otherwise Web Mercator. It is the source system when
            ' map coordinates are converted into the project's display SRS for the position
            ' readout and for searches.
            Return If(IsKnownSRS, LORDATIX.GeoFramework.KnownSpatialReferences.GRS80, LORDATIX.GeoFramework.KnownSpatialReferences.WebMercator)
        End Get
    End Property

    Private mSelectedDataSource As CheckableItemWPF(Of eSource)
    ''' <summary>
    ''' Selecting individual passes shows the pass checklist, and any other choice or Nothing hides
    ''' it. Every real change queues a redraw.
    ''' </summary>
    Public Property SelectedDataSource As CheckableItemWPF(Of eSource)
        Get
            Return mSelectedDataSource
        End Get
        Set
            If [Set](mSelectedDataSource, Value) Then
                If Not SelectedDataSource Is Nothing AndAlso SelectedDataSource.Value = eSource.IndividualPasses Then
                    PassesVisibility = Visibility.Visible
                Else
                    PassesVisibility = Visibility.Collapsed
                End If
                DrawMapWrapper()
            End If
        End Set
    End Property

#End Region

#Region " Commands "

#Region " Context Menu "

    ''' <summary>
    ''' context menu items to view on the map
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property ContextMenuItems As ObservableCollection(Of MenuItemVM) = New ObservableCollection(Of MenuItemVM)

#Region " ContextSearch "

    Private _ContextSearch As New RelayCommand(Of Location)(AddressOf ContextSearch_Execute, AddressOf ContextSearch_CanExecute)

    Public ReadOnly Property ContextSearch As RelayCommand(Of Location)
        Get
            Return _ContextSearch
        End Get
    End Property

    Private Function ContextSearch_CanExecute(aLocation As Location) As Boolean
        ' Searching needs drawn data and a selected legend. CreateSearchVM dereferences the
        ' legend, so the second test guards it.
        Return DataExtent.IsEmpty = False AndAlso SelectedLegendVM IsNot Nothing
    End Function

    Private Sub ContextSearch_Execute(aLocation As Location)
        ' Passes a new Location built from the parameter's coordinates rather than the parameter
        ' itself.
        RaiseEvent SearchLocation(Me, New Location(aLocation.Latitude, aLocation.Longitude))
    End Sub

#End Region

#Region " CenterSearch "

    Private _CenterSearch As New RelayCommand(AddressOf CenterSearch_Execute, AddressOf CenterSearch_CanExecute)

    Public ReadOnly Property CenterSearch As RelayCommand
        Get
            Return _CenterSearch
        End Get
    End Property

    Private Function CenterSearch_CanExecute() As Boolean
        Return DataExtent.IsEmpty = False AndAlso SelectedLegendVM IsNot Nothing
    End Function

    Private Sub CenterSearch_Execute()
        RaiseEvent SearchLocation(Me, Center)
    End Sub

#End Region

#Region " ZoomFirst "

    Private _ZoomFirst As New RelayCommand(AddressOf ZoomFirst_Execute, AddressOf ZoomFirst_CanExecute)

    Public ReadOnly Property ZoomFirst As RelayCommand
        Get
            Return _ZoomFirst
        End Get
    End Property

    Private Function ZoomFirst_CanExecute() As Boolean
        ' Becomes available once a draw records a first point. DrawMap re-raises CanExecuteChanged
        ' after every draw that reaches its end.
        Return FirstPoint.IsEmpty = False
    End Function

    Private Sub ZoomFirst_Execute()
        ' Recentres only; the zoom level is kept.
        Center = FirstPoint
    End Sub

#End Region

#Region " ZoomLast "

    Private _ZoomLast As New RelayCommand(AddressOf ZoomLast_Execute, AddressOf ZoomLast_CanExecute)

    Public ReadOnly Property ZoomLast As RelayCommand
        Get
            Return _ZoomLast
        End Get
    End Property

    Private Function ZoomLast_CanExecute() As Boolean
        Return LastPoint.IsEmpty = False
    End Function

    Private Sub ZoomLast_Execute()
        Center = LastPoint
    End Sub

#End Region

#Region " ZoomExtent "

    Private _ZoomExtent As New RelayCommand(AddressOf ZoomExtent_Execute, AddressOf ZoomExtent_CanExecute)

    Public ReadOnly Property ZoomExtent As RelayCommand
        Get
            Return _ZoomExtent
        End Get
    End Property

    Private Function ZoomExtent_CanExecute() As Boolean
        Return DataExtent.IsEmpty = False
    End Function

    Private Sub ZoomExtent_Execute()
        ' Fits the last drawn extent into the view and centres on the data centre.
        ZoomToExtent(DataExtent, DataCenter)
    End Sub

#End Region

#Region " MapMouseMove "

    Private _MapMouseMove As RelayCommand

    Public ReadOnly Property MapMouseMove As RelayCommand
        Get
            Return _MapMouseMove
        End Get
    End Property

    ''' <summary>
    ''' Always refreshes the position readout. Drag handling runs only while the button is down. In
    ''' ruler mode the last point follows the pointer, which gives a rubber-band segment.
    ''' </summary>
    Friend Sub MapMouseMove_Execute()
        CurrentPosition = ConvertLocationToString(MouseLocation.Latitude, MouseLocation.Longitude)
        If Not MouseDown Then Return
        If InteractionMode = eInteractionMode.Ruler Then
            If RulerLine.Points.Count > 1 Then
                RulerLine.Points(RulerLine.Points.Count - 1) = MouseLocation
            End If
        ElseIf InteractionMode = eInteractionMode.ZoomSelection Then
            ' The zoom box is rebuilt from the stored anchor and the pointer, so the drag works in
            ' any direction. Example: anchor at latitude 10, longitude 20 and pointer at 9.5, 21
            ' gives a north-west corner of (10, 20), width 1 and height 0.5, in degrees.
            Dim lo As Object = MapZoomSelection.ExtendedData.GetValue("MouseDownLocation")
            If Not lo Is Nothing Then
                Dim loc As Location = CType(lo, Location)
                Dim r As New LocationRect(loc, MouseLocation)
                MapZoomSelection.Location = r.Northwest
                MapZoomSelection.Width = Math.Abs(MouseLocation.Longitude - loc.Longitude)
                MapZoomSelection.Height = Math.Abs(MouseLocation.Latitude - loc.Latitude)
            End If
        End If
    End Sub

#End Region

#Region " MapMouseLeftButtonDown "

    ''' <summary>
    ''' In ruler mode each press adds a new trailing point that MapMouseMove drags, so every click
    ''' starts a new segment. The first press also adds a fixed start point, which makes the line
    ''' two points long.
    ''' </summary>
    Friend Sub MapMouseLeftButtonDown_Execute()
        If InteractionMode = eInteractionMode.Ruler Then
            MouseDown = True
            If RulerLine.Points.Count = 0 Then RulerLine.Points.Add(New Location(MouseLocation.Latitude, MouseLocation.Longitude))
            RulerLine.Points.Add(MouseLocation)
        ElseIf InteractionMode = eInteractionMode.ZoomSelection Then
            ' Only one zoom box can exist at a time. While it is on LocalItems further presses are
            ' ignored, and in this class only an InteractionMode change clears it.
            If LocalItems.Contains(MapZoomSelection) = False Then
                MouseDown = True
                MapZoomSelection.ExtendedData.SetValue("MouseDownLocation", New Location(MouseLocation.Latitude, MouseLocation.Longitude))
                MapZoomSelection.Location = New Location(MouseLocation.Latitude, MouseLocation.Longitude)
                MapZoomSelection.Width = 0
                MapZoomSelection.Height = 0
                LocalItems.Add(MapZoomSelection)
            End If
        End If
    End Sub

#End Region

#Region " MapMouseLeftButtonUp "

    ''' <summary>
    ''' Ends any drag. In ruler mode it pins the last point, sums all segment lengths and writes a
    ''' two-line readout, metric then imperial.
    ''' </summary>
    Friend Sub MapMouseLeftButtonUp_Execute()
        MouseDown = False
        If InteractionMode = eInteractionMode.Ruler Then

            Dim ruler As New System.Text.StringBuilder

            ' A release with no earlier press in ruler mode leaves a single point, so no segment
            ' is summed and the distance stays zero.
            If RulerLine.Points.Count = 0 Then
                RulerLine.Points.Add(New Location(MouseLocation.Latitude, MouseLocation.Longitude))
            Else
                RulerLine.Points(RulerLine.Points.Count - 1) = New Location(MouseLocation.Latitude, MouseLocation.Longitude)
            End If


            Dim totalDistance As DotSpatial.Positioning.Distance
            ' With IsKnownSRS the points are taken as latitude and longitude, and each segment is
            ' measured with the positioning library's distance between positions. Otherwise the
            ' planar length of the raw coordinates is summed and taken as metres.
            If IsKnownSRS Then

                For index As Integer = 0 To RulerLine.Points.Count - 2
                    Dim startPos As New Position(New Latitude(RulerLine.Points(index).Latitude), New Longitude(RulerLine.Points(index).Longitude))
                    Dim endPos As New Position(New Latitude(RulerLine.Points(index + 1).Latitude), New Longitude(RulerLine.Points(index + 1).Longitude))
                    totalDistance += Position.DistanceTo(startPos, endPos)
                Next
            Else
                Dim dLength As Double

                For index As Integer = 0 To RulerLine.Points.Count - 2
                    dLength += GeometryUtils.LineLength(RulerLine.Points(index).Longitude,
                                                        RulerLine.Points(index).Latitude,
                                                        RulerLine.Points(index + 1).Longitude,
                                                        RulerLine.Points(index + 1).Latitude
                                                       )
                Next
                totalDistance = New DotSpatial.Positioning.Distance(dLength, DotSpatial.Positioning.DistanceUnit.Meters)
            End If


            ' Lengths below 100 m get two decimals, and lengths below 1000 m get one. Longer
            ' lengths switch to kilometres with one decimal. Example: 250 m falls in the middle
            ' branch.
            If totalDistance.ToMeters.Value < 100.0 Then
                ruler.AppendLine(totalDistance.ToMeters.ToString("n2", System.Globalization.CultureInfo.CurrentCulture) & " meters")
            ElseIf totalDistance.ToMeters.Value < 1000.0 Then
                ruler.AppendLine(totalDistance.ToMeters.ToString("n1", System.Globalization.CultureInfo.CurrentCulture) & " meters")
            Else
                ruler.AppendLine(totalDistance.ToKilometers.ToString("n1", System.Globalization.CultureInfo.CurrentCulture) & " kilometers")
            End If
            ' The imperial line follows the same pattern. It switches from feet to statute miles
            ' at 5280 feet, which is one mile.
            If totalDistance.ToFeet.Value < 100.0 Then
                ruler.AppendLine(totalDistance.ToFeet.ToString("n2", System.Globalization.CultureInfo.CurrentCulture) & " feet")
            ElseIf totalDistance.ToFeet.Value < 5280.0 Then
                ruler.AppendLine(totalDistance.ToFeet.ToString("n1", System.Globalization.CultureInfo.CurrentCulture) & " feet")
            Else
                ruler.AppendLine(totalDistance.ToStatuteMiles.ToString("n1", System.Globalization.CultureInfo.CurrentCulture) & " miles")
            End If
            ' TrimEnd drops the trailing line break that the last AppendLine adds.
            RulerInfo.Text = ruler.ToString.TrimEnd
        End If
    End Sub

#End Region

#End Region

#End Region

#Region " Methods "

    Private disposedValue As Boolean

    ''' <summary>
    ''' Releases the pass view, the data provider and the mini-map provider when they exist. The
    ''' flag is set in every case, so a second call does nothing.
    ''' </summary>
    Private Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Not IndividualPassesView Is Nothing Then IndividualPassesView.Dispose()
                If Not DataProvider Is Nothing Then DataProvider.Dispose()
                If Not MiniMapProvider Is Nothing Then MiniMapProvider.Dispose()
            End If

        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
    End Sub

    ''' <summary>
    ''' Only changes to the Checked flag redraw, so other item property changes cost nothing.
    ''' </summary>
    Private Sub PassesList_ItemPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "Checked" Then
            DrawMapWrapper()
        End If
    End Sub

    ''' <summary>
    ''' Seeds the three selectable sources in a fixed order with no selection; Update later picks
    ''' one. The static and dynamic collections are kept by reference and wrapped read-only, and the
    ''' tool shapes and filter styles are built once here.
    ''' </summary>
    Public Sub New(ByVal aoProject As Project, ByVal aoLegends As ListCollectionView, ByVal aoStaticItems As ObservableCollection(Of Object), ByVal aoDynamicItems As ObservableCollection(Of Object))

        _LegendsView = aoLegends

        _DataSourceList = New Collection(Of CheckableItemWPF(Of eSource))
        DataSourceList.Add(New CheckableItemWPF(Of eSource)(Strings.FinalCoverage, eSource.FinalCoverage))
        DataSourceList.Add(New CheckableItemWPF(Of eSource)(Strings.IndividualPasses, eSource.IndividualPasses))
        DataSourceList.Add(New CheckableItemWPF(Of eSource)(Strings.RawData, eSource.Raw))

        _PassesList = New ObservableItemCollection(Of CheckedListItem(Of Integer))
        AddHandler PassesList.ItemPropertyChanged, AddressOf PassesList_ItemPropertyChanged
        _InternalMapLocationFilters = New ObservableCollection(Of Object)
        _MapLocationFilters = New ReadOnlyObservableCollection(Of Object)(InternalMapLocationFilters)

        _StaticItems = aoStaticItems
        _StaticItemsRO = New ReadOnlyObservableCollection(Of Object)(StaticItems)
        _DynamicItems = aoDynamicItems
        _DynamicItemsRO = New ReadOnlyObservableCollection(Of Object)(aoDynamicItems)
        _LocalItems = New ObservableCollection(Of MapShapeData)
        _LocalItemsRO = New ReadOnlyObservableCollection(Of MapShapeData)(LocalItems)

        Dim lineFill As New MapShapeFill With {.Stroke = Brushes.Red, .StrokeThickness = 3}
        _RulerLine = New PolylineData With {.Points = New LocationCollection, .ShapeFill = lineFill}
        ' Reuses the variable for a new, separate fill: a blue outline with a 15% opaque blue
        ' interior for the zoom box.
        lineFill = New MapShapeFill() With {.Stroke = Brushes.RoyalBlue, .StrokeThickness = 2, .Fill = New SolidColorBrush(Colors.RoyalBlue) With {.Opacity = 0.15}}
        Dim eps As New ExtendedPropertySet()
        ' Registers the key that the mouse handlers store and read on the zoom box. Without it the
        ' anchor could not be kept in the shape's extended data.
        eps.RegisterProperty("MouseDownLocation", "MouseDownLocation", GetType(Location), Nothing)
        _MapZoomSelection = New RectangleData With {.ExtendedData = New ExtendedData(eps), .ShapeFill = lineFill}


        _InclusionStyle = New MapShapeFill With {.StrokeThickness = 2, .Stroke = Brushes.DodgerBlue}
        _ExclusionStyle = New MapShapeFill With {.StrokeThickness = 2, .Stroke = Brushes.OrangeRed}

        CurrentProject = aoProject
    End Sub

    ''' <summary>
    ''' Syncs the pane with the project and the selected legend's machine project: the SRS flag, the
    ''' provider, the distance unit, which sources may be shown, the default source and the pass
    ''' checklist. The SelectedLegendVM setter calls it before drawing.
    ''' </summary>
    Friend Sub Update()
        If Not CurrentProject.DisplaySRS.PrimarySRS Is Nothing Then
            IsKnownSRS = (CurrentProject.DisplaySRS.PrimarySRS.Matches(LORDATIX.GeoFramework.KnownSpatialReferences.WebMercator, False) = False)
        End If

        ' The provider is built only once, so the SRS flag given to its constructor is the one
        ' current on the first Update.
        If DataProvider Is Nothing Then
            DataProvider = New CustomTiledProvider(IsKnownSRS)
        End If

        If CurrentProject.DisplaySRS.DistanceUnit = LORDATIX.Units.eUnit.USSurveyFoot Then
            DistanceUnit = Telerik.Windows.Controls.Map.DistanceUnit.Mile
        Else
            DistanceUnit = Telerik.Windows.Controls.Map.DistanceUnit.Kilometer
        End If

        ' The source and pass refresh needs a selected legend, and it is skipped while
        ' DataSourceReadOnly is set.
        If Not CurrentMachineProject Is Nothing AndAlso DataSourceReadOnly = False Then
            For Each oSource As CheckableItemWPF(Of eSource) In DataSourceList
                Select Case oSource.Value

                    Case eSource.FinalCoverage
                        If CurrentMachineProject.GriddingAllowed Then
                            oSource.Visibility = Visibility.Visible
                        Else
                            oSource.Visibility = Visibility.Collapsed
                        End If

                    Case eSource.IndividualPasses
                        If CurrentMachineProject.ProcessedFiles.Contains(eCoverageType.IndividualPasses) Then
                            oSource.Visibility = Visibility.Visible
                        Else
                            oSource.Visibility = Visibility.Collapsed
                        End If


                    Case eSource.Raw
                        ' Raw data is offered only when gridding is not allowed, while final
                        ' coverage needs gridding. So at most one of the two is visible at a time.
                        If CurrentMachineProject.ProcessedFiles.Contains(eCoverageType.RawData) AndAlso CurrentMachineProject.GriddingAllowed = False Then
                            oSource.Visibility = Visibility.Visible
                        Else
                            oSource.Visibility = Visibility.Collapsed
                        End If

                End Select
            Next
            ' When no source is selected, or the selected one was just hidden, the fallback is
            ' chosen by the gridding flag alone: final coverage if gridding is allowed, raw
            ' otherwise. Single always finds its item, because the list holds each value once.
            If SelectedDataSource Is Nothing OrElse SelectedDataSource.Visibility = Visibility.Collapsed Then
                Dim ds As eSource = If(CurrentMachineProject.GriddingAllowed, eSource.FinalCoverage,
                                    eSource.Raw)
                SelectedDataSource = DataSourceList.Single(Function(item) item.Value = ds)
            End If

            ' The picker is shown only when there is a real choice. Example: gridding allowed and
            ' individual passes processed make two visible sources, so the picker is shown.
            If (From item In DataSourceList Where item.Visibility = Visibility.Visible).LongCount > 1 Then
                DataSourcesVisibility = Visibility.Visible
            Else
                DataSourcesVisibility = Visibility.Collapsed
            End If

            Dim viewPasses As MachineDataView = CurrentMachineProject.ObtainDataView(eCoverageType.IndividualPasses)
            If viewPasses IsNot Nothing Then
                ' Grows or shrinks the checklist to match MaxPass, leaving existing entries and
                ' their checked state alone. Example: 3 entries and MaxPass 5 add passes 4 and 5,
                ' each labelled with the localized word and a two-digit number.
                If PassesList.Count < viewPasses.MaxPass Then
                    For Pass As Integer = PassesList.Count + 1 To viewPasses.MaxPass
                        PassesList.Add(New CheckedListItem(Of Integer)(Strings.Pass & Pass.ToString(" 00",
                                                                                              System.Globalization.CultureInfo.CurrentCulture), Pass))
                    Next
                ElseIf PassesList.Count > viewPasses.MaxPass Then
                    ' Removes from the end. Example: 6 entries and MaxPass 4 remove indexes 5 and
                    ' 4, which leaves passes 1..4. With MaxPass 0 the bound becomes 1 and every
                    ' entry is removed.
                    For Pass As Integer = PassesList.Count To Math.Max(1, viewPasses.MaxPass + 1) Step -1
                        PassesList.RemoveAt(Pass - 1)
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Blanks the map layer by dropping its source. Before the first Update there is no provider,
    ''' so it does nothing.
    ''' </summary>
    Friend Sub ClearDataProvider()
        If Not DataProvider Is Nothing Then
            DataProvider.MapSource = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A wrapper for the DrawMap sub that invokes the DrawMap task in the UI thread Dispatcher
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub DrawMapWrapper()
        ' Nothing is queued while the pane is disabled or hidden, and MapState is then left
        ' unchanged. Each call queues its own DrawMap, which reads the state current when it runs,
        ' so quick successive changes queue several draws.
        If IsEnabled AndAlso IsVisible Then
            MapState = eMapState.Drawing
            ' Background priority lets pending input and rendering run before the draw.
            Application.Current.Dispatcher.BeginInvoke(New System.Action(AddressOf DrawMap), System.Windows.Threading.DispatcherPriority.Background)
        End If
    End Sub

    ''' <summary>
    ''' Draws the map in the UI thread
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DrawMap()
        ' Stays Nothing unless a non-empty data view and the legend's data legend give a tile
        ' file. Every path that leaves it Nothing ends with a cleared map and NoFilterMatches.
        Dim tFile As Norrilia.Common.FileMap = Nothing

        ' No legend means nothing to draw or colour. The state is reset and the provider is left
        ' as it is.
        If Me.SelectedLegendVM Is Nothing Then
            Me.MapState = eMapState.Undefined
            Exit Sub
        End If

        If Me.SelectedDataSource Is Nothing Then
            Me.ClearDataProvider()
            Me.MapState = eMapState.NothingSelected
            Exit Sub

        End If

        Me.MapState = eMapState.Drawing

        Dim cProject As MachineProject = Me.CurrentProject.MachineProjects(Me.SelectedLegendVM.MachineProjectKey)

        Dim DataView As MachineDataView = Nothing

        ' An explicit data view takes precedence. If its machine category differs from the
        ' legend's project, no view is used and the draw ends with no data.
        If Me.SelectedDataView IsNot Nothing Then
            If cProject.Category = Me.SelectedDataView.MachineCategory Then DataView = Me.SelectedDataView
        ElseIf Me.SelectedDataSource.Value <> eSource.None Then
            ' Combines the processed filter group with the machine project's filters. It then
            ' applies the processed override filter when a key is set and that key exists in the
            ' current machine project's library.
            Dim oGroup As Common.FilterGroup = Me.CurrentProject.ProcessedFilterGroup

            Dim oCombinedGroup As Norrilia.Common.CombinedFilterGroup = Me.CurrentProject.FilterLibrary.CreateCombinedGroup(cProject, oGroup)

            Dim oOverrideFilter As Norrilia.Common.OverrideFilter = Nothing

            If Me.CurrentProject.ProcessedOverrideFilterKey.Length > 0 Then
                If Me.CurrentMachineProject.FilterLibrary.OverrideFilters.TryGetValue(Me.CurrentProject.ProcessedOverrideFilterKey.GetValue, oOverrideFilter) = True Then
                    oCombinedGroup.ApplyOverride(oOverrideFilter)
                End If
            End If

            Select Case Me.SelectedDataSource.Value

                Case eSource.Raw
                    DataView = cProject.ObtainDataView(eCoverageType.RawData, oCombinedGroup, False, True)

                Case eSource.FinalCoverage
                    DataView = cProject.ObtainDataView(eCoverageType.FinalCoverage, oCombinedGroup, False, True)

                Case eSource.IndividualPasses
                    ' Collects the checked pass numbers. With none checked no view is built and
                    ' the map is cleared.
                    Dim nPasses As New Collection(Of Integer)

                    For Each oChecked As CheckedListItem(Of Integer) In Me.PassesList.Where(Function(item) item.Checked = True)
                        nPasses.Add(oChecked.Value)
                    Next

                    If nPasses.Count > 0 Then

                        Dim oSelectedPasses As New Norrilia.Common.FilterParameterInt32

                        oSelectedPasses.IsApplicable.SetValue(True)
                        oSelectedPasses.IsSelected.SetValue(True)
                        oSelectedPasses.SelectAll.SetValue(False)

                        Dim oPasses As Norrilia.Common.FilterParameterInt32 = oCombinedGroup.DataFilter.ItemAsInt32(eFilterVariable.PassCount)

                        ' When the existing filter restricts passes, only checked passes that it
                        ' also allows are kept. Example: checked {1, 2, 3} against a filter
                        ' allowing {2, 3, 4} leaves {2, 3}. An unconfigured or select-all filter
                        ' keeps the checked list as it is.
                        If Not oPasses Is Nothing AndAlso oPasses.IsConfigured Then

                            If oPasses.SelectAll.GetValue = True Then
                                oSelectedPasses.SelectedValues.SetValues(nPasses.ToArray)
                            Else
                                oSelectedPasses.SelectedValues.SetValues(nPasses.Intersect(oPasses.SelectedValues).ToArray)
                            End If

                        Else

                            oSelectedPasses.SelectedValues.SetValues(nPasses.ToArray)

                        End If

                        oOverrideFilter = New Common.OverrideFilter

                        oOverrideFilter.DataFilter.Add(eFilterVariable.PassCount, oSelectedPasses)

                        ' Works on a deep copy, so oCombinedGroup stays free of the pass override.
                        ' It is used below to get the base view, while the copy both filters the
                        ' cached view and decides whether the cache is still valid.
                        Dim oCombinedAndOverrideGroup As CombinedFilterGroup = oCombinedGroup.DeepCopy

                        oCombinedAndOverrideGroup.ApplyOverride(oOverrideFilter)

                        If Me.IndividualPassesView Is Nothing OrElse Me.IndividualPassesView.CombinedGroup.Equals(oCombinedAndOverrideGroup) = False Then
                            Dim oDataView As MachineDataView = cProject.ObtainDataView(eCoverageType.IndividualPasses, oCombinedGroup, False, True)
                            ' The old cached view is disposed before it is replaced, so only one
                            ' pass view is held at a time.
                            Me.IndividualPassesView?.Dispose()
                            Me.IndividualPassesView = New MachineDataView(oDataView, oCombinedAndOverrideGroup, True)
                        End If

                        DataView = Me.IndividualPassesView

                    End If

            End Select


        End If

        ' A Nothing view makes the comparison Nothing rather than True, so the tile lookup is
        ' skipped.
        If DataView?.DataLength > 0 Then

            If Not Me.SelectedLegendVM Is Nothing Then

                Dim oDL As DataLegend = Nothing

                ' A legend key missing from the machine project's legends leaves no tile file and
                ' so clears the map.
                If cProject.DataLegends.Items.TryGetValue(Me.SelectedLegendVM.Key, oDL) = True Then
                    tFile = cProject.ObtainDataMap(DataView, oDL, Me.ZoomLevel)
                End If
            End If
        End If

        ' Polygons come from the view's own group, which includes any override, unlike the
        ' parameterless overload.
        If DataView IsNot Nothing Then DrawLocationFilters(DataView.CombinedGroup)

        ' Clears the map and disables ZoomFirst and ZoomLast. The extent and data centre from the
        ' last successful draw are kept.
        If tFile Is Nothing Then
            Me.ClearDataProvider()
            Me.FirstPoint = Location.Empty
            Me.LastPoint = Location.Empty
            Me.MapState = eMapState.NoFilterMatches
            Exit Sub
        Else

            Dim oSource As New CustomTiledMapSource(tFile)
            oSource.ShowOnlyFiltered = Me.ViewFilteredDataOnly

            Me.DataProvider.MapSource = oSource

            ' The tile file stores X as the horizontal and Y as the vertical coordinate, while
            ' Location takes latitude first, so the pair is swapped.
            Me.FirstPoint = New Location(tFile.FirstPoint.Y, tFile.FirstPoint.X)
            Me.LastPoint = New Location(tFile.LastPoint.Y, tFile.LastPoint.X)

            Me.DataExtent = New SizeD(tFile.ExtentPixels.Width, tFile.ExtentPixels.Height)

            Me.DataCenter = New Location(tFile.Center.Y, tFile.Center.X)

            ' Only the first draw centres on the data. Later draws keep wherever the user has
            ' panned.
            If Me.Center.IsEmpty = True Then Me.Center = New Location(tFile.FirstPoint.Y, tFile.FirstPoint.X)

            If String.IsNullOrEmpty(Me.CurrentPosition) = True Then
                Me.CurrentPosition = Me.ConvertLocationToString(Me.Center.Latitude, Me.Center.Longitude)
            End If

        End If

        ' Updates the enabled state of the zoom buttons from the new first point, last point and
        ' extent.
        Me.ZoomFirst.RaiseCanExecuteChanged()
        Me.ZoomLast.RaiseCanExecuteChanged()
        Me.ZoomExtent.RaiseCanExecuteChanged()

        ' A drawn map counts as current only when the selected filter group has been applied or an
        ' explicit view is used. Otherwise the status prompts to apply the filter.
        If Me.CurrentProject.SelectedFilterGroupApplied.GetValue = True OrElse Me.SelectedDataView IsNot Nothing Then
            Me.MapState = eMapState.Success
        Else
            Me.MapState = eMapState.FilterOutdated
        End If

    End Sub

    ''' <summary>
    ''' Creates Map Shape Data for the active inclusions and exclusions filters, if any.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DrawLocationFilters()

        ' Chooses the filter group itself: the explicit view's group if there is one, else the
        ' processed group combined for the selected legend's project, without any override. With
        ' drawing disabled or no legend the polygons are just cleared.
        If IsLocationFilterDrawingEnabled Then
            Dim oGroup As CombinedFilterGroup = Nothing
            Dim oView As Norrilia.Common.MachineDataView = SelectedDataView

            If oView IsNot Nothing Then
                oGroup = oView.CombinedGroup
            Else
                If SelectedLegendVM IsNot Nothing Then
                    Dim oProject As MachineProject = CurrentProject.MachineProjects(SelectedLegendVM.MachineProjectKey)
                    oGroup = CurrentProject.FilterLibrary.CreateCombinedGroup(oProject, CurrentProject.ProcessedFilterGroup)
                End If
            End If


            If Not oGroup Is Nothing Then
                DrawLocationFilters(oGroup)
            Else
                InternalMapLocationFilters.Clear()
            End If
        Else
            InternalMapLocationFilters.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Always clears first, so the list reflects only the given group and the current inclusion and
    ''' exclusion flags.
    ''' </summary>
    Private Sub DrawLocationFilters(aoGroup As Norrilia.Common.CombinedFilterGroup)
        InternalMapLocationFilters.Clear()

        Dim oLocationFilter As LocationFilter
        Dim oSRS As LORDATIX.GeoFramework.SpatialReferenceSystem

        If IsLocationFilterDrawingEnabled Then

            ' Converts filter outlines into the same system as MapSRS: Web Mercator when the
            ' project uses it, GRS80 otherwise.
            If CurrentProject.DisplaySRS.PrimarySRS.Matches(LORDATIX.GeoFramework.KnownSpatialReferences.WebMercator, False) Then
                oSRS = LORDATIX.GeoFramework.KnownSpatialReferences.WebMercator
            Else
                oSRS = LORDATIX.GeoFramework.KnownSpatialReferences.GRS80
            End If

            Dim oResult As LORDATIX.GeoFramework.ArrayResult
            Dim oLocationFilterData As PolygonData

            If ViewLocationInclusions Then

                ' Each operation filter adds at most one inclusion polygon. An outline whose
                ' projection fails is skipped without notice.
                For Each oFilter As Norrilia.Common.CombinedOperationFilter In aoGroup.OperationFilters
                    With oFilter
                        oLocationFilter = oFilter.LocationFilters.Inclusion
                        oResult = LORDATIX.GeoFramework.Projection.ArrayConversion(oLocationFilter.ActualEastings.GetValues, oLocationFilter.ActualNorthings.GetValues, oLocationFilter.SpatialReference, oSRS)
                        If oResult.Result = LORDATIX.GeoFramework.eConversionResult.Success Then
                            oLocationFilterData = New PolygonData With {.Points = WpfUtils.CreateMapLocations(oResult.X, oResult.Y),
                                                                        .ShapeFill = InclusionStyle}
                            InternalMapLocationFilters.Add(oLocationFilterData)
                        End If
                    End With
                Next
            End If

            If ViewLocationExclusions Then
                For Each oFilter As Norrilia.Common.CombinedOperationFilter In aoGroup.OperationFilters
                    With oFilter
                        ' Unlike inclusions, each operation filter can add several exclusion
                        ' polygons, one per exclusion outline.
                        For Each oLocationFilter In oFilter.LocationFilters.Exclusions
                            oResult = LORDATIX.GeoFramework.Projection.ArrayConversion(oLocationFilter.ActualEastings.GetValues, oLocationFilter.ActualNorthings.GetValues, oLocationFilter.SpatialReference, oSRS)
                            If oResult.Result = LORDATIX.GeoFramework.eConversionResult.Success Then
                                oLocationFilterData = New PolygonData With {.Points = WpfUtils.CreateMapLocations(oResult.X, oResult.Y),
                                                                            .ShapeFill = ExclusionStyle}
                                InternalMapLocationFilters.Add(oLocationFilterData)
                            End If
                        Next
                    End With
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Takes latitude and longitude in the map's system. A geographic project SRS shows them in
    ''' degrees with six decimals. Otherwise they are converted from MapSRS to the project SRS and
    ''' shown with one decimal and the project's distance unit. The northing line comes first.
    ''' </summary>
    Private Function ConvertLocationToString(ByVal afY As Double, ByVal afX As Double) As String

        Dim sEasting As String = ""
        Dim sNorthing As String = ""

        ' Without a project or primary SRS the readout is empty rather than raw map coordinates.
        If CurrentProject Is Nothing OrElse CurrentProject.DisplaySRS.PrimarySRS Is Nothing Then Return String.Empty

        Dim sUnit As String

        If CurrentProject.DisplaySRS.PrimarySRS.IsGeographic Then
            sUnit = "°"
            sEasting = afX.ToString("f6", System.Globalization.CultureInfo.CurrentCulture)
            sNorthing = afY.ToString("f6", System.Globalization.CultureInfo.CurrentCulture)
            sEasting = String.Format(System.Globalization.CultureInfo.CurrentCulture, "{0} ({1}): {2}", Strings.Longitude, sUnit, sEasting)
            sNorthing = String.Format(System.Globalization.CultureInfo.CurrentCulture, "{0} ({1}): {2}", Strings.Latitude, sUnit, sNorthing)
        Else
            Dim oResult As LORDATIX.GeoFramework.ScalarResult = Norrilia.Common.Utils.ConvertLocation(afX, afY, MapSRS, CurrentProject.DisplaySRS.PrimarySRS)
            ' A failed conversion leaves both parts empty, so the result is only the line break.
            If oResult.Result = LORDATIX.GeoFramework.eConversionResult.Success Then
                sEasting = oResult.X.ToString("f1", System.Globalization.CultureInfo.CurrentCulture)
                sNorthing = oResult.Y.ToString("f1", System.Globalization.CultureInfo.CurrentCulture)
                sUnit = LORDATIX.Units.UnitConversion.Units(CurrentProject.DisplaySRS.DistanceUnit).ToString
                sEasting = String.Format(System.Globalization.CultureInfo.CurrentCulture, "{0} ({1}): {2}", Strings.Easting, sUnit, sEasting)
                sNorthing = String.Format(System.Globalization.CultureInfo.CurrentCulture, "{0} ({1}): {2}", Strings.Northing, sUnit, sNorthing)
            End If
        End If

        Return sNorthing & vbNewLine & sEasting

    End Function

    ''' <summary>
    ''' Steps the zoom level until the extent just fits the view. The extent is treated as measured
    ''' at the current ZoomLevel: each level down halves it and each level up doubles it, within
    ''' MinZoomLevel..MaxZoomLevel.
    ''' </summary>
    Friend Sub ZoomToExtent(aoExtentPixels As LORDATIX.SizeD, aoCenter As Location)

        Dim newZoomLevel As Integer = ZoomLevel
        Dim xRatio, yRatio As Double
        Dim z As Integer

        xRatio = ActualWidth / aoExtentPixels.Width
        yRatio = ActualHeight / aoExtentPixels.Height

        ' Too large: zoom out until both ratios reach 1. Example: an 800×600 view and a 3000×1000
        ' extent at 16 give ratios 0.27 and 0.6. After halving to 1500×500 one ratio is still
        ' below 1; after halving to 750×250 both are at least 1, so the level becomes 14.
        If xRatio < 1 OrElse yRatio < 1 Then
            For z = ZoomLevel - 1 To MinZoomLevel Step -1
                aoExtentPixels = New SizeD(aoExtentPixels.Width / 2, aoExtentPixels.Height / 2)
                xRatio = ActualWidth / aoExtentPixels.Width
                yRatio = ActualHeight / aoExtentPixels.Height
                newZoomLevel -= 1
                If xRatio >= 1 AndAlso yRatio >= 1 Then
                    Exit For
                End If
            Next

        ElseIf xRatio > 1 OrElse yRatio > 1 Then

            For z = ZoomLevel + 1 To MaxZoomLevel
                aoExtentPixels = New SizeD(aoExtentPixels.Width * 2, aoExtentPixels.Height * 2)
                xRatio = ActualWidth / aoExtentPixels.Width
                yRatio = ActualHeight / aoExtentPixels.Height
                If xRatio < 1 OrElse yRatio < 1 Then
                    Exit For
                Else
                    newZoomLevel += 1
                End If
            Next

        End If

        RaiseEvent ZoomingToExtent()

        Me.Center = aoCenter

        ' Only a real level change goes through the ZoomLevel setter, which redraws. A centre
        ' change alone does not redraw.
        If Not Me.ZoomLevel = newZoomLevel Then
            Me.ZoomLevel = newZoomLevel

        End If

    End Sub

    ''' <summary>
    ''' initializes the data search for the specified location
    ''' </summary>
    ''' <param name="aoLocation">The location to search</param>
    ''' <returns>a data search object populated for the current project and selected data view</returns>
    ''' <remarks></remarks>
    Friend Function CreateSearchVM(aoLocation As Location) As DataSearchVM
        ' Converts the map location into the project's display SRS through MapSRS and stores the
        ' result in SearchSettings. It needs a selected legend and an assigned SearchSettings, and
        ' it passes the explicit data view (possibly Nothing) on to the search.
        Dim oOverride As OverrideFilter = Nothing
        Dim oResult As LORDATIX.GeoFramework.ScalarResult = Norrilia.Common.Utils.ConvertLocation(aoLocation.Longitude, aoLocation.Latitude, MapSRS,
                                                                   CurrentProject.DisplaySRS.PrimarySRS)

        Dim oProject As MachineProject = CurrentProject.MachineProjects(Me.SelectedLegendVM.MachineProjectKey)
        Dim oGroup As CombinedFilterGroup
        If SelectedDataView Is Nothing Then
            oGroup = CurrentProject.FilterLibrary.CreateCombinedGroup(oProject, CurrentProject.ProcessedFilterGroup)
            If CurrentProject.ProcessedOverrideFilterKey.Length > 0 Then
                oOverride = CurrentMachineProject.FilterLibrary.OverrideFilters(CurrentProject.ProcessedOverrideFilterKey.GetValue)
            End If

            If oOverride IsNot Nothing Then oGroup.ApplyOverride(oOverride)
        End If

        Me.SearchSettings.InitialNorthing = oResult.Y
        Me.SearchSettings.InitialEasting = oResult.X


        Return New DataSearchVM(CurrentProject, CurrentProject.DisplaySRS.PrimarySRS, Me.SearchSettings, Me.SelectedDataView)

    End Function

    ''' <summary>
    ''' Persists only the selected legend's key, and writes nothing when no legend is selected.
    ''' </summary>
    Public Sub Write(aoWriter As System.Xml.XmlWriter)

        If Not Me.SelectedLegendVM Is Nothing Then

            aoWriter.WriteElementString("SelectedLegendKey", Me.SelectedLegendVM.Key)

        End If

    End Sub

    ''' <summary>
    ''' Needs a selected legend. It copies the background colour, then re-adds the levels in their
    ''' sorted view order inside one begin/end update block, and finally refreshes the legend
    ''' view-model and queues a redraw with the new colours.
    ''' </summary>
    Friend Sub ApplyLegendChanges(aoLegend As CustomizeLegendVM)
        Dim loLegend As DataLegend = Me.CurrentProject.MachineProjects(Me.SelectedLegendVM.MachineProjectKey).DataLegends.Items(Me.SelectedLegendVM.Key)

        loLegend.BackgroundColor.SetValue(System.Drawing.Color.FromArgb(LORDATIX.UI.Win.Extensions.ToARGB(aoLegend.SelectedBackground.Brush.Color)))

        loLegend.BeginUpdate()
        For Each item As CustomizeLegendItemVM In aoLegend.SortedLegendItems.View
            loLegend.AddLevel(item.Level, ColorUtils.GetKnownColor(LORDATIX.UI.Win.Extensions.ToARGB(item.BrushInfo.Brush.Color)))
        Next
        loLegend.EndUpdate()
        SelectedLegendVM.Update(loLegend)
        Me.DrawMapWrapper()
    End Sub

#End Region

    ''' <summary>
    ''' Values for the data source picker. None is never added to DataSourceList, and DrawMap treats
    ''' it as no data.
    ''' </summary>
    Public Enum eSource As Integer
        None
        Raw
        IndividualPasses
        FinalCoverage
    End Enum

End Class
