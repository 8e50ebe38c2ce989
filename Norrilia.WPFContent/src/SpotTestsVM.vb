Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Xml
Imports System.Xml.XPath
Imports Norrilia.Common
Imports Norrilia.Reports
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.UI.Win
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports LORDATIX.Geometry
Imports System.Collections.Generic
Imports Norrilia.Readers
Imports LORDATIX.GeoFramework
Imports LORDATIX.Units
Imports Norrilia.Languages

''' <summary>
''' As a NotInheritable class, all disposal work sits in the private Dispose(Boolean), which
''' detaches the project event handlers and disposes the map view model passed to the constructor.
''' </summary>
Public NotInheritable Class SpotTestsVM
    Inherits Reports.ContentVM
    Implements IDisposable

#Region "Declarations"

    ' Telemetry Key
    Private Const csName As String = "SpotTestsVM"
    ''' <summary>
    ''' Set on the first Dispose call so that handlers are removed and MapVM is disposed at most
    ''' once.
    ''' </summary>
    Private disposedValue As Boolean

#Region "Properties"


    ''' <summary>
    ''' Re-entrancy flag, raised by Refresh and by ViewModels_ItemPropertyChanged so that
    ''' PropertyChanged events caused by this class's own writes to a SpotTestVM are ignored rather
    ''' than handled again.
    ''' </summary>
    Private _IgnoreEvents As Boolean

    ''' <summary>
    ''' Map view model supplied by the caller; its StaticItems hold one SpotTestMapVM per plotted
    ''' test, and this class disposes it in Dispose.
    ''' </summary>
    Private _MapVM As MapParentVM


    ''' <summary>
    ''' Filled by LoadPasses with the entries 1 to 20 and handed by reference to every SpotTestVM,
    ''' so entries added later also appear in existing view models.
    ''' </summary>
    Private _PassNumbers As ObservableCollection(Of ListItem(Of Integer))
    ''' <summary>
    ''' Fixed in the constructor to three entries; FindStatusType maps a model's status key onto one
    ''' of them and returns Nothing when the key matches none.
    ''' </summary>
    Private _StatusTypes As Collection(Of ListItem(Of String))

    ''' <summary>
    ''' Mirror of CurrentProject.SpotTestTypes kept by LoadTestTypes, with the type key as Value and
    ''' the type name as Text; the same ListItem instances are reused across reloads.
    ''' </summary>
    Private _TestTypes As ObservableCollection(Of ListItem(Of String))


    ''' <summary>
    ''' Mirror of the project's alignment files kept by LoadAlignments; shared by reference with
    ''' every SpotTestVM and searched by display text when pasting.
    ''' </summary>
    Private _AlignmentFiles As ObservableCollection(Of AlignmentFileVM)
    Private _AlignmentList As Dictionary(Of String, String)

    ''' <summary>
    ''' LoadChart sets this to 1 when the chart is shown beside the map and to 2 when the chart is
    ''' collapsed.
    ''' </summary>
    Private mMapColumnSpan As Integer
    Private mNorthingCaption As String = String.Empty
    Private mEastingCaption As String = String.Empty
    Private mOffsetCaption As String = String.Empty
    Private mStationCaption As String = String.Empty
    ''' <summary>
    ''' Set by Refresh to "f6" for a geographic display system and to "f3" otherwise.
    ''' </summary>
    Private mNumberFormat As String = String.Empty

    ''' <summary>
    ''' Drives ZoomToTest_CanExecute; Remove clears it when the removed test is the selected one.
    ''' </summary>
    Private mSelectedSpotTest As SpotTestVM
    Private mMapCenterNorthing As Double
    Private mMapCenterEasting As Double

    ''' <summary>
    ''' Computed once in the constructor by Utils.CreateDateTimeFormatString and never recomputed
    ''' here.
    ''' </summary>
    Private _TimestampFormatString As String = String.Empty

    ''' <summary>
    ''' Groups built by RefreshGroups; the constructor attaches GroupPropertyChangedHandler to their
    ''' ItemPropertyChanged so that checking a group makes it the selected group.
    ''' </summary>
    Private _Groups As ObservableItemCollection(Of SpotTestGroupVM)

    ''' <summary>
    ''' The project's spot test models; Add, Remove and paste-replace change this collection and the
    ''' selected group's item list together, keyed by the test key.
    ''' </summary>
    Private _SpotTestsModel As SpotTestCollection
    ''' <summary>
    ''' Resolved in StationToCoordinate to find the alignment files named by a test's selections.
    ''' </summary>
    Private _AlignmentFilesM As AlignmentFileCollection

    ''' <summary>
    ''' Fed by LoadChart with a title and a point list, or with Nothing for groups whose tests are
    ''' not turned into points.
    ''' </summary>
    Private _Chart As SpotTestChartVM
    Private _ChartToolbarVM As ChartToolbarVM
    Private mChartVisibility As Visibility
    Private mSelectedChartTest As ListItem(Of String)

    Private mProject As Project

#End Region

#End Region

#Region "Properties"

    Private _ZoomToTest As GalaSoft.MvvmLight.CommandWpf.RelayCommand

    Private Property IgnoreEvents() As Boolean
        Get
            Return _IgnoreEvents
        End Get
        Set(ByVal value As Boolean)
            _IgnoreEvents = value
        End Set
    End Property

    Public ReadOnly Property MapVM() As MapParentVM
        Get
            Return _MapVM
        End Get
    End Property

    Public ReadOnly Property PassNumbers As ObservableCollection(Of ListItem(Of Integer))
        Get
            Return _PassNumbers
        End Get
    End Property

    Public ReadOnly Property StatusTypes() As Collection(Of ListItem(Of String))
        Get
            Return _StatusTypes
        End Get
    End Property

    Public ReadOnly Property TestTypes() As ObservableCollection(Of ListItem(Of String))
        Get
            Return _TestTypes
        End Get
    End Property


    Public ReadOnly Property AlignmentFiles() As ObservableCollection(Of AlignmentFileVM)
        Get
            Return _AlignmentFiles
        End Get
    End Property

    Public ReadOnly Property AlignmentList() As Dictionary(Of String, String)
        Get
            Return _AlignmentList
        End Get
    End Property
    Public Property MapColumnSpan As Integer
        Get
            Return mMapColumnSpan
        End Get
        Set(value As Integer)
            [Set](mMapColumnSpan, value, "MapColumnSpan")
        End Set
    End Property

    Public Property NorthingCaption As String
        Get
            Return mNorthingCaption
        End Get
        Set(ByVal value As String)
            [Set](Me.mNorthingCaption, value, "NorthingCaption")
        End Set
    End Property

    Public Property EastingCaption As String
        Get
            Return mEastingCaption
        End Get
        Set(ByVal value As String)
            [Set](Me.mEastingCaption, value, "EastingCaption")
        End Set
    End Property

    Public Property OffsetCaption As String
        Get
            Return mOffsetCaption
        End Get
        Set(ByVal value As String)
            [Set](Me.mOffsetCaption, value, "OffsetCaption")
        End Set
    End Property
    Public Property StationCaption As String
        Get
            Return mStationCaption
        End Get
        Set(ByVal value As String)
            [Set](Me.mStationCaption, value, "StationCaption")
        End Set
    End Property

    Public Property NumberFormat As String
        Get
            Return mNumberFormat
        End Get
        Set(ByVal value As String)
            [Set](Me.mNumberFormat, value, "NumberFormat")
        End Set
    End Property

    Public Property SelectedSpotTest() As SpotTestVM
        Get
            Return mSelectedSpotTest
        End Get
        Set(ByVal value As SpotTestVM)
            [Set](Me.mSelectedSpotTest, value, "SelectedSpotTest")
        End Set
    End Property
    Public Property MapCenterNorthing() As Double
        Get
            Return mMapCenterNorthing
        End Get
        Set(ByVal value As Double)
            [Set](Me.mMapCenterNorthing, value, "MapCenterNorthing")
        End Set
    End Property
    Public Property MapCenterEasting() As Double
        Get
            Return mMapCenterEasting
        End Get
        Set(ByVal value As Double)
            [Set](Me.mMapCenterEasting, value, "MapCenterEasting")
        End Set
    End Property

    ''' <summary>
    ''' Station interval used when parsing station text, both in paste and in StationToCoordinate,
    ''' so the same text yields the same station value in both places.
    ''' </summary>
    Private ReadOnly Property StationInterval() As Integer
        Get
            Return Convert.ToInt32(CurrentProject.StationInterval.GetValue())
        End Get
    End Property
    Public ReadOnly Property TimestampFormatString() As String
        Get
            Return _TimestampFormatString
        End Get
    End Property

    Public ReadOnly Property Groups() As ObservableItemCollection(Of SpotTestGroupVM)
        Get
            Return _Groups
        End Get
    End Property

    Private ReadOnly Property SpotTestsModel() As SpotTestCollection
        Get
            Return _SpotTestsModel
        End Get
    End Property

    Private ReadOnly Property AlignmentFilesM() As AlignmentFileCollection
        Get
            Return _AlignmentFilesM
        End Get
    End Property

    Public ReadOnly Property Chart() As SpotTestChartVM
        Get
            Return _Chart
        End Get
    End Property
    Public ReadOnly Property ChartToolbarVM() As ChartToolbarVM
        Get
            Return _ChartToolbarVM
        End Get
    End Property
    Public Property ChartVisibility() As Visibility
        Get
            Return mChartVisibility
        End Get
        Set(ByVal value As Visibility)
            [Set](Me.mChartVisibility, value, "ChartVisibility")
        End Set
    End Property

    Public Property SelectedChartTest() As ListItem(Of String)
        Get
            Return mSelectedChartTest
        End Get
        Set(ByVal value As ListItem(Of String))
            ' LoadChart runs only when SetProperty reports a change, which also makes the repeated
            ' assignments in the constructor's test-type loop each redraw the chart.
            If SetProperty(Me.mSelectedChartTest, value, "SelectedChartTest") Then
                LoadChart()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set once, in the constructor, which rejects Nothing; every method below dereferences it
    ''' without a check.
    ''' </summary>
    Friend Property CurrentProject() As Project
        Get
            Return mProject
        End Get
        Private Set(ByVal value As Project)
            mProject = value
        End Set
    End Property

    Private mSelectedGroup As SpotTestGroupVM
    ''' <summary>
    ''' Selecting a group reloads the chart, redraws the map with only that group's tests, enables
    ''' paste-replace only if it has items, and filters map search to the group's key.
    ''' </summary>
    Public Property SelectedGroup() As SpotTestGroupVM
        Get
            Return mSelectedGroup
        End Get
        Private Set(ByVal value As SpotTestGroupVM)
            If SetProperty(mSelectedGroup, value, "SelectedGroup") Then
                LoadChart()
                DrawPoints()
                ' With no group the null-conditional yields a Nothing Integer?, the comparison
                ' yields Nothing and the If takes the False branch, so paste-replace is disabled.
                If SelectedGroup?.Items.Count > 0 Then
                    PasteReplaceEnabled = True
                Else
                    PasteReplaceEnabled = False
                End If
                If SelectedGroup Is Nothing Then
                    ' An empty key is written when no group is selected so the map search is not
                    ' left filtering on the previous group.
                    MapVM.SearchSettings.SpotTestGroupKey = ""
                Else
                    MapVM.SearchSettings.SpotTestGroupKey = SelectedGroup.Value
                End If
            End If
        End Set
    End Property

    Private mPasteReplaceEnabled As Boolean
    Public Property PasteReplaceEnabled() As Boolean
        Get
            Return mPasteReplaceEnabled
        End Get
        Private Set(ByVal value As Boolean)
            [Set](mPasteReplaceEnabled, value, "PasteReplaceEnabled")
        End Set
    End Property

    ''' <summary>
    ''' Eastings of a station alignment's first geometry, keyed by that geometry's key;
    ''' StationToCoordinate only adds entries, so each line's arrays are read from the model once
    ''' per instance.
    ''' </summary>
    Private ReadOnly Property CachedAlignmentX As Dictionary(Of String, Double())

    ''' <summary>
    ''' Northings matching CachedAlignmentX entry for entry under the same key.
    ''' </summary>
    Private ReadOnly Property CachedAlignmentY As Dictionary(Of String, Double())

    Public Property ZoomToTest As GalaSoft.MvvmLight.CommandWpf.RelayCommand
        Get
            Return _ZoomToTest
        End Get
        Set(ByVal value As GalaSoft.MvvmLight.CommandWpf.RelayCommand)
            _ZoomToTest = value
        End Set
    End Property

    ''' <summary>
    ''' Zooming needs a selected test, since the execute method reads its coordinates without a null
    ''' check.
    ''' </summary>
    Private Function ZoomToTest_CanExecute() As Boolean
        Return (SelectedSpotTest IsNot Nothing)
    End Function
    ''' <summary>
    ''' Converts the selected test's easting and northing from the display system to Web Mercator
    ''' when the display already matches it, otherwise to GRS80, and centres the map on the result;
    ''' a failed conversion leaves the map where it was.
    ''' </summary>
    Private Sub ZoomToTest_Execute()

        ' The Using block disposes the telemetry activity when the method ends, so the activity
        ' spans the whole conversion.
        Using TelemetryHelpers.Instrumentation.StartActivity(String.Format("{0}.{1}", csName, "ZoomToTest_Execute"))
            Dim res As ScalarResult
            If CurrentProject.DisplaySRS.PrimarySRS.Matches(KnownSpatialReferences.WebMercator, False) Then
                res = Utils.ConvertLocation(SelectedSpotTest.Easting, SelectedSpotTest.Northing, CurrentProject.DisplaySRS.PrimarySRS, KnownSpatialReferences.WebMercator)
            Else
                res = Utils.ConvertLocation(SelectedSpotTest.Easting, SelectedSpotTest.Northing, CurrentProject.DisplaySRS.PrimarySRS, KnownSpatialReferences.GRS80)
            End If
            If res.Result = eConversionResult.Success Then
                ' The map Location takes latitude first, so the converted Y is passed before X.
                MapVM.Center = New Telerik.Windows.Controls.Map.Location(res.Y, res.X)
            End If
        End Using
    End Sub


#End Region

#Region " Constructor "

    ''' <summary>
    ''' Order matters here: the lookup lists must exist before SpotTestVMs are built, groups must
    ''' exist before tests are sorted into them, and the chart selection needs both. The project
    ''' must not be Nothing, and the map view model is dereferenced at once, so it must not be
    ''' Nothing either.
    ''' </summary>
    Public Sub New(ByVal aMapParentViewModel As MapParentVM, ByVal aoProject As Project)

        ZoomToTest = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf ZoomToTest_Execute, AddressOf ZoomToTest_CanExecute, False)

        If aoProject Is Nothing Then
            Throw New ArgumentNullException("aoProject")
        End If
        CurrentProject = aoProject
        _MapVM = aMapParentViewModel
        MapVM.SearchSettings.IncludeSpotTests = True
        _SpotTestsModel = aoProject.SpotTests
        _AlignmentFilesM = aoProject.AlignmentFiles
        _Chart = New SpotTestChartVM()
        ' The caches are created before Refresh and any station conversion can reach
        ' StationToCoordinate.
        _CachedAlignmentX = New Dictionary(Of String, Double())
        _CachedAlignmentY = New Dictionary(Of String, Double())

        _TestTypes = New ObservableCollection(Of ListItem(Of String))
        LoadTestTypes()

        _StatusTypes = New Collection(Of ListItem(Of String))
        ' Status keys that match none of these values give a SpotTestVM with no status item, since
        ' FindStatusType returns Nothing.
        StatusTypes.Add(New ListItem(Of String)(Strings.NoneItem, ""))
        StatusTypes.Add(New ListItem(Of String)("Pass", "31B5E3E6DF9B46FB9C4656E962574A70"))
        StatusTypes.Add(New ListItem(Of String)("Fail", "6AC618376D8B4CFAA4268F1376769F88"))


        _TimestampFormatString = Utils.CreateDateTimeFormatString()


        _PassNumbers = New ObservableCollection(Of ListItem(Of Integer))
        LoadPasses()

        _AlignmentList = New Dictionary(Of String, String)
        _AlignmentFiles = New ObservableCollection(Of AlignmentFileVM)
        LoadAlignments()

        _Groups = New ObservableItemCollection(Of SpotTestGroupVM)
        ' RefreshGroups runs before GroupPropertyChangedHandler is attached, so the Checked flag
        ' it sets on the first group does not go through that handler; it assigns SelectedGroup
        ' directly instead.
        RefreshGroups()

        ' Each spot test goes into every group whose Value equals its TestGroupKey; a test whose
        ' key matches no current group gets no view model and is neither listed nor plotted.
        For Each lGroup As SpotTestGroupVM In Groups
            For Each lSpotTest As SpotTest In aoProject.SpotTests
                If lSpotTest.TestGroupKey.GetValue = lGroup.Value Then
                    Dim laViewModel As New SpotTestVM(lSpotTest, FindTestType(lSpotTest.TestTypeKey.GetValue), FindStatusType(lSpotTest.StatusKey.GetValue), AlignmentFiles, PassNumbers, CurrentProject)
                    lGroup.Items.Add(laViewModel)
                End If
            Next

            ' RefreshGroups has already attached these handlers, and AttachGroupHandlers removes
            ' before adding, so calling it again leaves one subscription per handler.
            AttachGroupHandlers(lGroup)
        Next

        AddHandler Groups.ItemPropertyChanged, AddressOf GroupPropertyChangedHandler

        ' The loop does not stop at the first match, so the last type in TestTypes order that has
        ' at least one test becomes the chart selection. For types A, B and C with tests only of A
        ' and C, C is chosen after A was briefly selected.
        For Each lTestType As ListItem(Of String) In TestTypes
            If SpotTestsModel.Any(Function(item) item.TestTypeKey.GetValue() = lTestType.Value) Then
                SelectedChartTest = lTestType
            End If
        Next


        ' Falls back to the first type, or Nothing when the project defines no test types.
        If Me.SelectedChartTest Is Nothing Then
            SelectedChartTest = Me.TestTypes.FirstOrDefault()
        End If

        _ChartToolbarVM = New ChartToolbarVM()
        ' This forces spot tests to read their associated AlignmentStations
        Refresh(False, False)

        ' Handlers are attached last, after all lists are consistent; ProcessedFiles handlers
        ' exist only for machines present now, and MachinesChangedHandler subscribes machines
        ' added later.
        AddHandler CurrentProject.AlignmentFiles.CollectionChanged, AddressOf AlignmentFiles_CollectionChanged
        AddHandler CurrentProject.MachineProjects.CollectionChanged, AddressOf MachinesChangedHandler
        For Each lMachine As MachineProject In CurrentProject.MachineProjects
            AddHandler lMachine.ProcessedFiles.CollectionChanged, AddressOf ProcessedFilesChangedHandler
        Next

    End Sub


#End Region

#Region " Destructor "
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
    ''' <summary>
    ''' Detaches the same handlers the constructor attached, walking only the machines currently in
    ''' the project, then disposes the map view model, which this class treats as its own.
    ''' </summary>
    Private Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                RemoveHandler CurrentProject.AlignmentFiles.CollectionChanged, AddressOf AlignmentFiles_CollectionChanged
                RemoveHandler CurrentProject.MachineProjects.CollectionChanged, AddressOf MachinesChangedHandler
                For Each lMachine As MachineProject In CurrentProject.MachineProjects
                    RemoveHandler lMachine.ProcessedFiles.CollectionChanged, AddressOf ProcessedFilesChangedHandler
                Next
                If MapVM IsNot Nothing Then
                    MapVM.Dispose()
                End If
            End If
            disposedValue = True
        End If
    End Sub

#End Region

#Region " Event Handlers "


#Region "Refresh"

    ''' <summary>
    ''' Collection changes may arrive on a worker thread; off the UI thread the reload is run
    ''' through Dispatcher.Invoke, which blocks the caller until LoadAlignments finishes on the UI
    ''' thread.
    ''' </summary>
    Private Sub AlignmentFiles_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If Application.Current.CheckAccess() Then
            LoadAlignments()
        Else
            Application.Current.Dispatcher.Invoke(New Action(AddressOf LoadAlignments))
        End If
    End Sub

    ''' <summary>
    ''' Both reloads run synchronously on the dispatcher; only Add events subscribe new machines'
    ''' ProcessedFiles, so removed or replaced machines keep whatever subscription they had.
    ''' </summary>
    Private Sub MachinesChangedHandler(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' Update SpotTestGroups when the machines change in case the groups need to change
        Application.Current.Dispatcher.Invoke(New Action(AddressOf RefreshGroups))
        ' Update PassNumbers when the machines change in case the passes change
        Application.Current.Dispatcher.Invoke(New Action(AddressOf LoadPasses))
        If e.Action = NotifyCollectionChangedAction.Add Then
            For Each lMachine As MachineProject In e.NewItems
                AddHandler lMachine.ProcessedFiles.CollectionChanged, AddressOf ProcessedFilesChangedHandler
            Next
        End If
    End Sub

    ''' <summary>
    ''' Any change to a machine's processed files may add or remove a group, since RefreshGroups
    ''' keys groups on whether a machine category has files.
    ''' </summary>
    Private Sub ProcessedFilesChangedHandler(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' Update SpotTestGroups when the datafiles change in case the groups need to change
        Application.Current.Dispatcher.Invoke(New Action(AddressOf RefreshGroups))
        ' Update PassNumbers when the data changes in case the ones we have detected edits.
        Application.Current.Dispatcher.Invoke(New Action(AddressOf LoadPasses))
    End Sub

    ''' <summary>
    ''' Handles property changes from any SpotTestVM in any group. Location-related changes
    ''' recompute coordinates from the station and, only on success, write the model and redraw the
    ''' point without reloading the chart. A test type change resets the unit, passing Nothing when
    ''' the type is cleared or unknown. Any other change writes the model, redraws the point and
    ''' reloads the chart.
    ''' </summary>
    Private Sub ViewModels_ItemPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If Not IgnoreEvents Then
            IgnoreEvents = True

            ' Group item lists only ever receive SpotTestVM instances from this class, so the cast
            ' holds for these events.
            Dim laViewModel As SpotTestVM = DirectCast(sender, SpotTestVM)

            Select Case e.PropertyName
                Case "SelectedAlignmentFileVM", "SelectedAlignmentVM", "SelectedLineVM", "SelectedStationAlignmentFileVM", "SelectedStationAlignmentVM", "StationRegion", "StationValue", "StationOffset"
                    'Horrifico - I don't know how, but my program goes in an infinite loop without
                    'this little puppy between these two ViewModels.
                    IgnoreEvents = True
                    ' When no station alignment, region or parsable station is set,
                    ' StationToCoordinate returns False and the model is left unchanged.
                    If StationToCoordinate(laViewModel) Then
                        laViewModel.UpdateModel(CurrentProject.DisplaySRS.PrimarySRS, CurrentProject.SpotTests.SpatialReference)
                        DrawPoint(laViewModel)
                    End If
                    IgnoreEvents = False
                Case "TestType"
                    Dim loType As SpotTestType = Nothing
                    If laViewModel.TestType IsNot Nothing Then
                        ' TryGetValue leaves loType as Nothing when the key is not a current
                        ' project type, and SetUnit receives that Nothing.
                        CurrentProject.SpotTestTypes.Items.TryGetValue(laViewModel.TestType.Value, loType)
                    End If
                    laViewModel.SetUnit(loType)
                Case Else
                    laViewModel.UpdateModel(CurrentProject.DisplaySRS.PrimarySRS, CurrentProject.SpotTests.SpatialReference)
                    DrawPoint(laViewModel)
                    LoadChart()
            End Select
            IgnoreEvents = False
        End If
    End Sub

    ''' <summary>
    ''' Attached to every group's item list, so the sender is compared with the selected group's
    ''' list and other groups' changes leave PasteReplaceEnabled alone.
    ''' </summary>
    Private Sub GroupCollectionChangedHandler(sender As Object, e As NotifyCollectionChangedEventArgs)
        If sender Is Me.SelectedGroup.Items Then
            PasteReplaceEnabled = (Me.SelectedGroup.Items.Count > 0)
        End If
    End Sub

    ''' <summary>
    ''' Only checking selects a group; unchecking one leaves SelectedGroup as it is until another
    ''' group is checked.
    ''' </summary>
    Private Sub GroupPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "Checked" AndAlso DirectCast(sender, SpotTestGroupVM).Checked Then
            SelectedGroup = DirectCast(sender, SpotTestGroupVM)
        End If
    End Sub

#End Region

#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Requires a selected group, whose key is stamped on the model before it joins the project
    ''' collection. The point is not drawn here; callers such as PasteFromClipboardAdd redraw the
    ''' map afterwards.
    ''' </summary>
    Public Sub Add(ByVal aoSpotTest As SpotTest)
        If aoSpotTest Is Nothing Then Throw New ArgumentNullException("aoSpotTest")

        aoSpotTest.TestGroupKey.SetValue(Me.SelectedGroup.Value)
        Me.SpotTestsModel.Add(aoSpotTest)

        ' We need a view model to populate the grid even for records we generate by patterns
        ' We just won't show them in the grid or map
        Dim lViewModel As New SpotTestVM(aoSpotTest, FindTestType(aoSpotTest.TestTypeKey.GetValue), FindStatusType(aoSpotTest.StatusKey.GetValue), AlignmentFiles, PassNumbers, CurrentProject)
        ' Adding to the item list raises CollectionChanged, which GroupCollectionChangedHandler
        ' turns into PasteReplaceEnabled being True.
        Me.SelectedGroup.Items.Add(lViewModel)
        LoadChart()
    End Sub

    ''' <summary>
    ''' Nothing is ignored; otherwise the model is removed by key, the view model is removed from
    ''' the selected group (a no-op if it belongs to another group), and its map point and the chart
    ''' are updated.
    ''' </summary>
    Public Sub Remove(ByVal aoSpotTestVM As SpotTestVM)
        If aoSpotTestVM Is Nothing Then Return

        Me.SpotTestsModel.Remove(aoSpotTestVM.Key)
        Me.SelectedGroup.Items.Remove(aoSpotTestVM)
        If aoSpotTestVM Is Me.SelectedSpotTest Then
            Me.SelectedSpotTest = Nothing
        End If
        Dim loMapPoint As SpotTestMapVM = FindMapPoint(aoSpotTestVM)
        If loMapPoint IsNot Nothing Then
            Me.MapVM.StaticItems.Remove(loMapPoint)
        End If
        Me.LoadChart()
    End Sub
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' SingleOrDefault returns Nothing when no entry matches and throws InvalidOperationException
    ''' if two entries share the key.
    ''' </summary>
    Private Function FindStatusType(ByVal aKey As String) As ListItem(Of String)
        Return (From laItem As ListItem(Of String) In StatusTypes
                Where laItem.Value = aKey).SingleOrDefault
    End Function
    ''' <summary>
    ''' TestTypes keys stay unique because LoadTestTypes adds only keys not already listed, so
    ''' SingleOrDefault here finds at most one match.
    ''' </summary>
    Private Function FindTestType(ByVal aKey As String) As ListItem(Of String)
        Return (From laItem As ListItem(Of String) In TestTypes
                Where laItem.Value = aKey).SingleOrDefault
    End Function

    ''' <summary>
    ''' Linear scan with an ordinal, case-sensitive key comparison; the typed loop variable casts
    ''' every static map item to SpotTestMapVM.
    ''' </summary>
    Private Function FindMapPoint(ByVal aoSpotTestVM As SpotTestVM) As SpotTestMapVM
        For Each loSpotTestMap As SpotTestMapVM In MapVM.StaticItems
            If loSpotTestMap.Key.Equals(aoSpotTestVM.Key, StringComparison.Ordinal) Then Return loSpotTestMap
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Attaches the item and collection handlers to a group exactly once.
    ''' </summary>
    Private Sub AttachGroupHandlers(ByVal aoGroup As SpotTestGroupVM)
        ' RemoveHandler of a delegate that is not attached does nothing, so removing before adding
        ' leaves one subscription however often this runs.
        RemoveHandler aoGroup.Items.ItemPropertyChanged, AddressOf ViewModels_ItemPropertyChanged
        RemoveHandler aoGroup.Items.CollectionChanged, AddressOf GroupCollectionChangedHandler
        AddHandler aoGroup.Items.ItemPropertyChanged, AddressOf ViewModels_ItemPropertyChanged
        AddHandler aoGroup.Items.CollectionChanged, AddressOf GroupCollectionChangedHandler
    End Sub



#End Region

#Region "Paste"

    ''' <summary>
    ''' Reloads test types, recomputes grid captions and the number format, and optionally refreshes
    ''' the map models and every SpotTestVM. IgnoreEvents is held throughout so the SpotTestVM
    ''' changes it causes are not handled as user edits.
    ''' </summary>
    Public Sub Refresh(ByVal abRefreshMaps As Boolean, abRefreshSpotTests As Boolean)
        IgnoreEvents = True
        If abRefreshMaps Then
            MapVM.UpdateModels()
        End If

        LoadTestTypes()

        ' The unit text is appended directly to each caption; PasteFromClipboardAdd matches these
        ' columns by prefix because of this suffix.
        Dim lsUnits As String = UnitConversion.Units(CurrentProject.DisplaySRS.DistanceUnit).ToString(UnitFormat.Standard)
        ' Northing & Easting are in project distance units
        If ((CurrentProject.DisplaySRS.PrimarySRS IsNot Nothing) AndAlso (CurrentProject.DisplaySRS.PrimarySRS.IsGeographic)) Then
            NorthingCaption = Strings.Latitude

            EastingCaption = Strings.Longitude
            NumberFormat = "f6"
        Else
            NorthingCaption = Strings.Northing & lsUnits
            EastingCaption = Strings.Easting & lsUnits
            NumberFormat = "f3"

        End If
        ' Offset is in the project's small distance units
        OffsetCaption = Strings.Offset & lsUnits
        StationCaption = Strings.Station & lsUnits

        If abRefreshSpotTests Then
            For Each lGroup As SpotTestGroupVM In Me.Groups
                For Each lSpotTestVM As SpotTestVM In lGroup.Items
                    Dim loType As SpotTestType = Nothing
                    If lSpotTestVM.TestType IsNot Nothing Then
                        CurrentProject.SpotTestTypes.Items.TryGetValue(lSpotTestVM.TestType.Value, loType)
                    End If
                    ' The station interval is passed as Int32 and the type is looked up again,
                    ' leaving Nothing for a test type unknown to the project.
                    lSpotTestVM.Refresh(CurrentProject.DisplaySRS.PrimarySRS, CurrentProject.SpotTests.SpatialReference, Convert.ToInt32(CurrentProject.StationInterval.GetValue()), loType)
                Next
            Next
        End If
        IgnoreEvents = False
    End Sub

    ''' <summary>
    ''' Removes groups whose machine category no longer has processed files, adds groups for
    ''' categories that gained files, reattaches handlers, and repairs the selection.
    ''' </summary>
    Private Sub RefreshGroups()
        Dim loGroupVM As SpotTestGroupVM
        ' Enumerating in reverse lets groups be removed during the loop without disturbing the
        ' enumeration.
        For Each loGroupVM In New CollectionReverseEnumerator(Of SpotTestGroupVM)(Groups)
            If CurrentProject.MachineProjects.ItemByCategory(loGroupVM.MachineType).ProcessedFiles.Count = 0 Then
                Groups.Remove(loGroupVM)
            End If
        Next
        For Each loMachineProject As MachineProject In From item In CurrentProject.MachineProjects Where item.ProcessedFiles.Count > 0
            ' A per-iteration copy is captured by the lambda below, so it sees this machine and
            ' not a shared loop variable.
            Dim loMachineProjectLocal As MachineProject = loMachineProject
            If Not Groups.Any(Function(item) item.MachineType = loMachineProjectLocal.Category) Then
                ' Thermal profiler and dielectric categories get one group each and compactors get
                ' three; categories other than these three get no group.
                If loMachineProject.Category = eMachineCategory.PavingThermalProfiler Then
                    loGroupVM = New SpotTestGroupVM("DD47A52B-FABA-4089-8B1E-69C3D25C23D0", loMachineProject.Category, Strings.SpotTestGroupThermal, Visibility.Collapsed, False)
                    Groups.Add(loGroupVM)
                ElseIf loMachineProject.Category = eMachineCategory.Compactor Then
                    ' This trial-section group is the only one created with True as the last
                    ' argument, and its key is the one LoadChart compares against when building
                    ' chart points.
                    loGroupVM = New SpotTestGroupVM("7E8A6699-9496-45BF-A9DF-18F976D69DA7", loMachineProject.Category, Strings.SpotTestGroupCompactorTrialSection, Visibility.Visible, True)
                    Groups.Add(loGroupVM)
                    loGroupVM = New SpotTestGroupVM("7A5D4509-08B6-479F-B669-C0273D6D4B4F", loMachineProject.Category, Strings.SpotTestGroupCompactor, Visibility.Visible, False)
                    Groups.Add(loGroupVM)
                    loGroupVM = New SpotTestGroupVM("8A271BB6-072D-44C2-AAB5-2B7CAF19BD80", loMachineProject.Category, Strings.SpotTestGroupCompactorFinalCoverage, Visibility.Collapsed, False)
                    Groups.Add(loGroupVM)
                ElseIf loMachineProject.Category = eMachineCategory.Dielectric Then
                    loGroupVM = New SpotTestGroupVM("872A8953-13A0-4F1F-A297-1270247BA7B2", loMachineProject.Category, Strings.SpotTestGroupDielectric, Visibility.Collapsed, False)
                    Groups.Add(loGroupVM)
                End If
            End If
        Next

        For Each loGroupVM In Groups
            AttachGroupHandlers(loGroupVM)
        Next

        ' When the selected group vanished or none was chosen, the first group is selected and
        ' checked; with no groups the selection becomes Nothing.
        If Groups.Count = 0 Then
            Me.SelectedGroup = Nothing
        ElseIf Not Groups.Contains(Me.SelectedGroup) Then
            Me.SelectedGroup = Groups(0)
            Me.SelectedGroup.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Reads tab-separated clipboard text whose first row names the columns, maps each header to a
    ''' column kind, then turns every following row into a SpotTest added to the selected group. Any
    ''' exception ends the paste silently, keeping rows already added. The result is the growth of
    ''' the project's spot test count, for example 3 when two rows were added before a failing third
    ''' row would have made it 3, or 2 if it failed.
    ''' </summary>
    Friend Function PasteFromClipboardAdd() As Integer
        Dim liStart As Integer
        Dim liValue As Integer
        Dim loStringReader As StringReader = Nothing
        Dim laColumnIndex As New List(Of Reports.SpotTests.eColumnIndex)
        Try
            ' An empty clipboard yields an empty string, whose first ReadLine gives Nothing, so
            ' the Split throws and the paste returns 0 through the catch.
            loStringReader = New StringReader(Windows.Forms.Clipboard.GetText)
            Dim lsLine As String = loStringReader.ReadLine
            Dim lsaLine() As String = lsLine.Split(ControlChars.Tab)
            Dim loNewSpotTest As SpotTest
            Dim lfStation As Single
            ' first row is headings, see if we can find one equal to a column heading
            For Each lsHeader As String In lsaLine
                ' Headers are trimmed and upper-cased invariantly, so exact captions match
                ' regardless of case or surrounding spaces.
                Select Case lsHeader.Trim.ToUpperInvariant
                    Case Strings.ID.ToUpperInvariant
                        laColumnIndex.Add(Reports.SpotTests.eColumnIndex.Name)
                    Case Strings.Latitude.ToUpperInvariant
                        laColumnIndex.Add(Reports.SpotTests.eColumnIndex.Latitude)
                    Case Strings.Longitude.ToUpperInvariant
                        laColumnIndex.Add(Reports.SpotTests.eColumnIndex.Longitude)
                    Case Strings.Pass.ToUpperInvariant
                        laColumnIndex.Add(Reports.SpotTests.eColumnIndex.Pass)
                    Case Strings.DateValue.ToUpperInvariant
                        laColumnIndex.Add(Reports.SpotTests.eColumnIndex.TestDate)
                    Case Strings.TestType.ToUpperInvariant
                        laColumnIndex.Add(Reports.SpotTests.eColumnIndex.Type)
                    Case Strings.Value.ToUpperInvariant
                        laColumnIndex.Add(Reports.SpotTests.eColumnIndex.Value)
                    Case Strings.AlignmentFile.ToUpperInvariant
                        laColumnIndex.Add(Reports.SpotTests.eColumnIndex.AlignmentFile)
                    Case Strings.Alignment.ToUpperInvariant
                        laColumnIndex.Add(Reports.SpotTests.eColumnIndex.Alignment)
                    Case Strings.Line.ToUpperInvariant
                        laColumnIndex.Add(Reports.SpotTests.eColumnIndex.AlignmentLine)
                    Case Strings.StationAlignmentFile.ToUpperInvariant
                        laColumnIndex.Add(Reports.SpotTests.eColumnIndex.StationFile)
                    Case Strings.StationAlignment.ToUpperInvariant
                        laColumnIndex.Add(Reports.SpotTests.eColumnIndex.StationAlignment)
                    Case Strings.Region.ToUpperInvariant
                        laColumnIndex.Add(Reports.SpotTests.eColumnIndex.StationRegion)
                    Case Else
                        ' Unit-suffixed captions such as Northing plus units are matched by prefix
                        ' using the untrimmed header; Northing and Easting reuse the Latitude and
                        ' Longitude column kinds, so either naming fills the same two values.
                        If lsHeader.StartsWith(Strings.Northing, StringComparison.CurrentCultureIgnoreCase) Then
                            laColumnIndex.Add(Reports.SpotTests.eColumnIndex.Latitude)
                        ElseIf lsHeader.StartsWith(Strings.Easting, StringComparison.CurrentCultureIgnoreCase) Then
                            laColumnIndex.Add(Reports.SpotTests.eColumnIndex.Longitude)
                        ElseIf lsHeader.StartsWith(Strings.Offset, StringComparison.CurrentCultureIgnoreCase) Then
                            laColumnIndex.Add(Reports.SpotTests.eColumnIndex.StationOffset)
                        ElseIf lsHeader.StartsWith(Strings.Station, StringComparison.CurrentCultureIgnoreCase) Then
                            laColumnIndex.Add(Reports.SpotTests.eColumnIndex.StationLocation)
                        Else
                            ' Unknown columns keep their position in the list so later cell
                            ' indexes stay aligned with the headers.
                            laColumnIndex.Add(Reports.SpotTests.eColumnIndex.Unknown)
                        End If
                End Select
            Next

            liStart = Me.CurrentProject.SpotTests.Count

            Do
                Dim lfNorthing As Double = Double.NaN
                Dim lfEasting As Double = Double.NaN
                lsLine = loStringReader.ReadLine
                If lsLine Is Nothing Then Exit Do
                lsaLine = lsLine.Split(ControlChars.Tab)
                If lsaLine.Length >= 1 Then
                    loNewSpotTest = New SpotTest
                    Dim loAlignmentFile As AlignmentFile = Nothing
                    Dim loAlignment As Alignment = Nothing
                    Dim loAlignmentStationFile As AlignmentFile = Nothing
                    Dim loAlignmentStation As Alignment = Nothing

                    ' Cells are read by header position, so a row with fewer cells than headers
                    ' throws IndexOutOfRangeException and ends the paste at that row.
                    For liHeaderIndex As Integer = 0 To laColumnIndex.Count - 1
                        Select Case laColumnIndex(liHeaderIndex)
                            Case Reports.SpotTests.eColumnIndex.Latitude
                                ' Text that does not parse leaves the coordinate as NaN, which
                                ' sends the row to the station path below.
                                If Not Double.TryParse(lsaLine(liHeaderIndex), Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.CurrentCulture, lfNorthing) Then lfNorthing = Double.NaN

                            Case Reports.SpotTests.eColumnIndex.Longitude
                                If Not Double.TryParse(lsaLine(liHeaderIndex), Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.CurrentCulture, lfEasting) Then lfEasting = Double.NaN


                            Case Reports.SpotTests.eColumnIndex.Name
                                loNewSpotTest.Name.SetValue(lsaLine(liHeaderIndex))
                            Case Reports.SpotTests.eColumnIndex.TestDate
                                ' Date.Parse and Single.Parse below throw on unreadable text,
                                ' which ends the whole paste rather than skipping one cell.
                                loNewSpotTest.Timestamp.SetValue(Date.Parse(lsaLine(liHeaderIndex), Globalization.CultureInfo.CurrentCulture))
                            Case Reports.SpotTests.eColumnIndex.Pass
                                ' Accepts a bare number or text beginning "Pass "; "Pass 3" gives
                                ' Substring(5) = "3", so 3.
                                If Not Integer.TryParse(lsaLine(liHeaderIndex), liValue) Then
                                    If lsaLine(liHeaderIndex).StartsWith("Pass ", StringComparison.Ordinal) Then
                                        Integer.TryParse(lsaLine(liHeaderIndex).Substring(5), liValue)
                                    End If
                                End If
                                ' Only 1 to 20 is stored, the same range LoadPasses offers.
                                If liValue > 0 AndAlso liValue <= 20 Then
                                    loNewSpotTest.PassNumber.SetValue(liValue)
                                End If
                            Case Reports.SpotTests.eColumnIndex.Type
                                Dim loTestType As SpotTestType = CurrentProject.SpotTestTypes.FindName(lsaLine(liHeaderIndex))
                                ' An unknown type name gives Nothing through the null-conditional,
                                ' so the test gets no type key.
                                loNewSpotTest.TestTypeKey.SetValue(loTestType?.Key)
                            Case Reports.SpotTests.eColumnIndex.Value
                                loNewSpotTest.Value.SetValue(Single.Parse(lsaLine(liHeaderIndex), Globalization.CultureInfo.CurrentCulture))
                            Case Reports.SpotTests.eColumnIndex.AlignmentFile
                                For Each lvmAlignmentFile As AlignmentFileVM In AlignmentFiles
                                    ' Files are matched by their displayed name with an ordinal,
                                    ' case-sensitive comparison; station files below compare
                                    ' ignoring case.
                                    If lvmAlignmentFile.Text.Equals(lsaLine(liHeaderIndex), StringComparison.Ordinal) Then
                                        loNewSpotTest.AlignmentFileKey.SetValue(lvmAlignmentFile.Value)
                                        loAlignmentFile = CurrentProject.AlignmentFiles(lvmAlignmentFile.Value)
                                        Exit For
                                    End If
                                Next
                            Case Reports.SpotTests.eColumnIndex.Alignment
                                ' Alignment only resolves when the AlignmentFile column comes
                                ' earlier in the same row; the line, station alignment and region
                                ' columns depend on earlier columns in the same way.
                                If loAlignmentFile IsNot Nothing Then
                                    For Each loAlignmentVM As Alignment In loAlignmentFile.Alignments
                                        If loAlignmentVM.Name.GetValue.Equals(lsaLine(liHeaderIndex), StringComparison.Ordinal) Then
                                            loNewSpotTest.AlignmentKey.SetValue(loAlignmentVM.Key)
                                            loAlignment = loAlignmentFile.Alignments(loAlignmentVM.Key)
                                            Exit For
                                        End If
                                    Next
                                End If
                            Case Reports.SpotTests.eColumnIndex.AlignmentLine
                                If loAlignment IsNot Nothing Then
                                    For Each loLine As Line In loAlignment.GeometryCollection.Values
                                        If loLine.Name.GetValue().Equals(lsaLine(liHeaderIndex), StringComparison.Ordinal) Then
                                            loNewSpotTest.AlignmentLineKey.SetValue(loLine.Key)
                                            Exit For
                                        End If
                                    Next
                                End If
                            Case Reports.SpotTests.eColumnIndex.StationFile
                                For Each lvmAlignmentFile As AlignmentFileVM In AlignmentFiles
                                    If lvmAlignmentFile.Text.Equals(lsaLine(liHeaderIndex), StringComparison.OrdinalIgnoreCase) Then
                                        loNewSpotTest.StationFileKey.SetValue(lvmAlignmentFile.Value)
                                        loAlignmentStationFile = CurrentProject.AlignmentFiles(lvmAlignmentFile.Value)
                                        Exit For
                                    End If
                                Next

                            Case Reports.SpotTests.eColumnIndex.StationAlignment
                                If loAlignmentStationFile IsNot Nothing Then
                                    For Each loAlignmentVM As Alignment In loAlignmentStationFile.Alignments
                                        If loAlignmentVM.Name.GetValue.Equals(lsaLine(liHeaderIndex), StringComparison.OrdinalIgnoreCase) Then
                                            loNewSpotTest.StationAlignmentKey.SetValue(loAlignmentVM.Key)
                                            loAlignmentStation = loAlignmentStationFile.Alignments(loAlignmentVM.Key)
                                            Exit For
                                        End If
                                    Next
                                End If

                            Case Reports.SpotTests.eColumnIndex.StationRegion
                                If loAlignmentStation IsNot Nothing Then
                                    For Each loStationRegion As StationRegion In loAlignmentStation.StationRegions
                                        If loStationRegion.Name.GetValue.Equals(lsaLine(liHeaderIndex), StringComparison.OrdinalIgnoreCase) Then
                                            loNewSpotTest.StationRegionKey.SetValue(loStationRegion.Key)
                                            Exit For
                                        End If
                                    Next
                                End If

                            Case Reports.SpotTests.eColumnIndex.StationLocation
                                ' FromStationString returns NaN for unreadable text, which leaves
                                ' the station unset; parsed values are stored in the project's
                                ' location unit.
                                lfStation = Reports.ReportUtils.FromStationString(lsaLine(liHeaderIndex), StationInterval)
                                If Not Single.IsNaN(lfStation) Then
                                    loNewSpotTest.Station.SetValue(lfStation, CurrentProject.CurrentUnits.LocationUnit)
                                End If

                            Case Reports.SpotTests.eColumnIndex.StationOffset
                                ' Offset reuses lfStation as scratch. Text that does not parse as
                                ' a number leaves the offset unset.
                                If Single.TryParse(lsaLine(liHeaderIndex), Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.CurrentCulture, lfStation) Then
                                    loNewSpotTest.StationOffset.SetValue(lfStation, CurrentProject.CurrentUnits.LocationUnit)
                                End If

                        End Select
                    Next liHeaderIndex
                    ' With both coordinates present they are converted directly; otherwise a
                    ' temporary view model converts the station and offset, and only a successful
                    ' conversion writes coordinates into the model.
                    If Not Double.IsNaN(lfNorthing) AndAlso Not Double.IsNaN(lfEasting) Then
                        SetLocation(loNewSpotTest, lfEasting, lfNorthing)
                    Else
                        Dim laSpotTestVM As New SpotTestVM(loNewSpotTest, FindTestType(loNewSpotTest.TestTypeKey.GetValue), FindStatusType(loNewSpotTest.StatusKey.GetValue), AlignmentFiles, PassNumbers, CurrentProject)
                        If StationToCoordinate(laSpotTestVM) Then
                            laSpotTestVM.UpdateModel(CurrentProject.DisplaySRS.PrimarySRS, CurrentProject.SpotTests.SpatialReference)
                        End If
                    End If
                    ' Add stamps the selected group's key and builds the grid view model; with no
                    ' group selected it throws and the catch ends the paste.
                    Add(loNewSpotTest)
                    liValue += 1
                End If

            Loop

        Catch ex As Exception
            ' Invalid text on the clipboard - ignore it.
        Finally
            loStringReader?.Dispose()
        End Try
        ' Counted from the project collection, so the result reflects models actually added, not
        ' rows read.
        liStart = Me.CurrentProject.SpotTests.Count - liStart

        ' The map is redrawn once after all rows, since Add does not draw points.
        DrawPoints()

        Return liStart
    End Function

    Friend Function PasteFromClipboardReplace() As Integer
        ' Copying the items first keeps the list of old tests fixed while the paste appends new
        ' ones to the same group.
        Dim laOldItems As New List(Of SpotTestVM)(Me.SelectedGroup.Items)
        Dim liAdded As Integer = PasteFromClipboardAdd()
        ' The previous tests are removed only after the paste has added at least one test. If the
        ' paste adds nothing, the selected group keeps its previous tests.
        If liAdded > 0 Then
            ' Each old test leaves both the model collection and the group list; map and chart are
            ' rebuilt once after the loop instead of per removal.
            For Each laViewModel As SpotTestVM In laOldItems
                Me.SpotTestsModel.Remove(laViewModel.Key)
                Me.SelectedGroup.Items.Remove(laViewModel)
            Next
            DrawPoints()
            LoadChart()
        End If

        Return liAdded

    End Function

    ' if the conversion fails, the spot test location is left unchanged
    Private Sub SetLocation(ByVal aoSpotTest As SpotTest, ByVal afX As Double, ByVal afY As Double)
        ' Converts from the display system to the spot test collection's own spatial reference,
        ' taking X as easting and Y as northing.
        Dim loResult As ScalarResult = Utils.ConvertLocation(afX, afY, CurrentProject.DisplaySRS.PrimarySRS, CurrentProject.SpotTests.SpatialReference)
        If loResult.Result = eConversionResult.Success Then
            aoSpotTest.X.SetValue(loResult.X)
            aoSpotTest.Y.SetValue(loResult.Y)
        End If
    End Sub

#End Region

#Region " IPersistProjectState "
    ''' <summary>
    ''' View layout comes from the MapView node of "ViewSpotTests.xml" and saved state from the
    ''' SpotTests child of the parent; either can be Nothing and is passed to MapVM.Read as is.
    ''' </summary>
    Public Overrides Sub Read(ByVal aoReader As Common.IProjectReader2, ByVal aoParentNode As XPathNavigator)
        Dim loStateNode As XPathNavigator = Nothing
        Dim loViewNode As XPathNavigator = aoReader.OpenXPathNavigator("ViewSpotTests.xml")
        If loViewNode IsNot Nothing Then loViewNode = loViewNode.SelectSingleNode("MapView")
        If aoParentNode IsNot Nothing Then loStateNode = aoParentNode.SelectSingleNode("SpotTests")
        MapVM.Read(
        loStateNode, loViewNode)
    End Sub

    ''' <summary>
    ''' Writes a SpotTests element with Version 1 around the map state, the element name Read looks
    ''' for under its parent node.
    ''' </summary>
    Public Overrides Sub Write(ByVal aoWriter As XmlWriter)
        aoWriter.WriteStartElement("SpotTests")
        aoWriter.WriteAttributeString("Version", "1")
        MapVM.Write(aoWriter)
        aoWriter.WriteEndElement()
    End Sub

#End Region

#Region "Chart and Points"

    Public Sub DrawPoints()
        ' Clearing removes every static map item, so only the selected group's tests remain
        ' plotted; with no group the map shows none.
        Me.MapVM.StaticItems.Clear()

        If Me.SelectedGroup IsNot Nothing Then

            For Each laViewModel As SpotTestVM In Me.SelectedGroup.Items
                Me.DrawPoint(laViewModel)
            Next

        End If
    End Sub

    ''' <summary>
    ''' Replaces any existing point with the same key, so a test has at most one point; when
    ''' projection fails the old point is still removed and no new one is added.
    ''' </summary>
    Private Sub DrawPoint(ByVal aoSpotTestVM As SpotTestVM)
        Dim loSpotTestMap As SpotTestMapVM = FindMapPoint(aoSpotTestVM)
        If Not (loSpotTestMap Is Nothing) Then
            Me.MapVM.StaticItems.Remove(loSpotTestMap)
        End If
        Dim loDisplaySRS As SpatialReferenceSystem = CurrentProject.DisplaySRS.PrimarySRS
        Dim loMapSRS As SpatialReferenceSystem = MapVM.MapSRS
        Dim lfNorthing As Double
        Dim lfEasting As Double
        ' Projected coordinates in another unit are converted to meters first; for example 1000 US
        ' survey feet become about 304.8 m. Geographic coordinates stay in degrees.
        If ((Not loDisplaySRS.IsGeographic) AndAlso (loDisplaySRS.Unit <> eUnit.Meter)) Then
            UnitConversion.ConvertScalar(aoSpotTestVM.Northing, lfNorthing, loDisplaySRS.Unit, eUnit.Meter)
            UnitConversion.ConvertScalar(aoSpotTestVM.Easting, lfEasting, loDisplaySRS.Unit, eUnit.Meter)
        Else
            lfNorthing = aoSpotTestVM.Northing
            lfEasting = aoSpotTestVM.Easting
        End If
        Dim loLocation As ScalarResult = Projection.ScalarConversion(lfEasting, lfNorthing, loDisplaySRS, loMapSRS)
        If loLocation.Result = eConversionResult.Success Then
            loSpotTestMap = New SpotTestMapVM
            loSpotTestMap.Key = aoSpotTestVM.Key
            loSpotTestMap.Location = New Telerik.Windows.Controls.Map.Location(loLocation.Y, loLocation.X)
            loSpotTestMap.Tooltip = aoSpotTestVM.Tooltip
            Dim loTestType As SpotTestType = Nothing
            If (aoSpotTestVM.TestType IsNot Nothing) AndAlso
                    CurrentProject.SpotTestTypes.Items.TryGetValue(aoSpotTestVM.TestType.Value, loTestType) Then
                ' The value sets the fill colour and the type sets border and shape; FromRgb drops
                ' alpha, so points are opaque.
                Dim loColor As System.Drawing.Color = loTestType.TranslateValueToColor(aoSpotTestVM.Value)
                loSpotTestMap.FillBrush = New SolidColorBrush(Windows.Media.Color.FromRgb(loColor.R, loColor.G, loColor.B))
                loSpotTestMap.OutlineBrush = New SolidColorBrush(Windows.Media.Color.FromRgb(loTestType.BorderColor.R, loTestType.BorderColor.G, loTestType.BorderColor.B))
                loSpotTestMap.Shape = loTestType.Shape
            Else
                ' A test with no type, or a type unknown to the project, is drawn as a black
                ' square.
                loSpotTestMap.FillBrush = Brushes.Black
                loSpotTestMap.OutlineBrush = Brushes.Black
                loSpotTestMap.Shape = SpotTestShape.Square
            End If
            Me.MapVM.StaticItems.Add(loSpotTestMap)
        End If
    End Sub

    ' loads northing and easting based on station and alignment
    Private Function StationToCoordinate(ByVal aoSpotTestVM As SpotTestVM) As Boolean
        Dim loAlignmentFile As AlignmentFile = Nothing
        Dim loAlignment As Alignment = Nothing
        Dim loLine As Line = Nothing
        Dim loAlignmentStationFile As AlignmentFile = Nothing
        Dim loAlignmentStation As Alignment = Nothing
        Dim loStationRegion As StationRegion = Nothing
        If (aoSpotTestVM.SelectedAlignmentFileVM IsNot Nothing) AndAlso AlignmentFilesM.TryGetValue(aoSpotTestVM.SelectedAlignmentFileVM.Value, loAlignmentFile) Then
            If aoSpotTestVM.SelectedAlignmentVM IsNot Nothing AndAlso loAlignmentFile.Alignments.TryGetValue(aoSpotTestVM.SelectedAlignmentVM.Value, loAlignment) Then
                ' found the alignment
                ' now get the selected line
                If aoSpotTestVM.SelectedLineVM IsNot Nothing Then
                    loAlignment.GeometryCollection.TryGetValue(aoSpotTestVM.SelectedLineVM.Value, loLine)
                End If
            End If
        End If

        ' All five conditions short-circuit in order, so a missing file, alignment or region
        ' leaves the later lookups unrun and the method returns False below.
        If (aoSpotTestVM.SelectedStationAlignmentFileVM IsNot Nothing) AndAlso AlignmentFilesM.TryGetValue(aoSpotTestVM.SelectedStationAlignmentFileVM.Value, loAlignmentStationFile) AndAlso
            aoSpotTestVM.SelectedStationAlignmentVM IsNot Nothing AndAlso loAlignmentStationFile.Alignments.TryGetValue(aoSpotTestVM.SelectedStationAlignmentVM.Value, loAlignmentStation) AndAlso
                     aoSpotTestVM.StationRegion IsNot Nothing Then
            loAlignmentStation.StationRegions.TryGetValue(aoSpotTestVM.StationRegion.Value, loStationRegion)
        End If

        If loAlignmentStation Is Nothing OrElse loStationRegion Is Nothing Then Return False
        Dim loPoint As PointD
        Dim lfStation As Single
        Dim lfOffset As Single

        ' The station alignment's first geometry serves both as cache key and as the reference
        ' line for offset direction; First throws if the alignment has no geometry.
        Dim lsLine As String = loAlignmentStation.GeometryCollection.First.Key

        Dim loResult As ScalarResult
        Dim liSegment As Integer
        Dim loAlignPoint As PointD
        Dim loOffsetPoint As PointD
        Dim loOffsetResult As PointD()

        Dim lafAlignmentX As Double() = Nothing
        If Not CachedAlignmentX.TryGetValue(lsLine, lafAlignmentX) Then
            lafAlignmentX = loAlignmentStation.GeometryCollection.First.Value.ActualEastings.GetValues
            CachedAlignmentX.Add(lsLine, lafAlignmentX)
        End If
        Dim lafAlignmentY As Double() = Nothing
        If Not CachedAlignmentY.TryGetValue(lsLine, lafAlignmentY) Then
            lafAlignmentY = loAlignmentStation.GeometryCollection.First.Value.ActualNorthings.GetValues
            CachedAlignmentY.Add(lsLine, lafAlignmentY)
        End If

        ' The station text is reparsed each time with the project interval; NaN means it was
        ' unreadable.
        lfStation = Reports.ReportUtils.FromStationString(aoSpotTestVM.StationValue, StationInterval)
        If Single.IsNaN(lfStation) Then Return False

        Dim leUnit As LORDATIX.Units.eUnit = CurrentProject.DisplaySRS.DistanceUnit
        ' Station and offset are in the display distance unit and FindCoordinates works in meters,
        ' so both are converted in place first.
        LORDATIX.Units.UnitConversion.ConvertScalar(lfStation, lfStation, leUnit, LORDATIX.Units.eUnit.Meter)
        LORDATIX.Units.UnitConversion.ConvertScalar(aoSpotTestVM.StationOffset, lfOffset, leUnit, LORDATIX.Units.eUnit.Meter)
        loPoint = loAlignmentStation.FindCoordinates(loStationRegion, lfStation)

        If Not loPoint.IsValid Then Return False

        ' The offset is tested in display units; zero keeps the point on the alignment.
        If aoSpotTestVM.StationOffset <> 0 Then
            loAlignPoint = New PointD(loPoint.X, loPoint.Y)
            liSegment = GeometryUtils.ClosestSegmentToPoint2(loAlignPoint, lafAlignmentX, lafAlignmentY)
            ' The closest segment runs from vertex i to vertex i+1, so the next vertex fixes the
            ' direction the perpendicular is built against.
            loOffsetPoint = New PointD(lafAlignmentX(liSegment + 1), lafAlignmentY(liSegment + 1))
            loOffsetResult = GeometryUtils.CreatePerpendicularSegments(loAlignPoint, loOffsetPoint, Math.Abs(lfOffset))

            ' Negative offsets take the first of the two perpendicular points and positive offsets
            ' the second, so the sign selects the side of the alignment.
            If aoSpotTestVM.StationOffset < 0 Then
                loPoint = loOffsetResult(0)
            Else
                loPoint = loOffsetResult(1)
            End If
        End If

        ' The point is converted from meters to the station file's unit before its system
        ' conversion; for a file in feet, 100 m becomes about 328.08.
        Dim lfOut As Double = loPoint.X
        Dim lfResult As Double = loPoint.X
        UnitConversion.ConvertScalar(lfOut, lfResult, eUnit.Meter, loAlignmentStationFile.SpatialReference.Unit)
        loPoint.X = lfResult
        lfOut = loPoint.Y
        lfResult = loPoint.Y
        UnitConversion.ConvertScalar(lfOut, lfResult, eUnit.Meter, loAlignmentStationFile.SpatialReference.Unit)
        loPoint.Y = lfResult

        loResult = Utils.ConvertLocation(loPoint.X, loPoint.Y, loAlignmentStationFile.SpatialReference, CurrentProject.DisplaySRS.PrimarySRS)

        If loResult.Result = eConversionResult.Success Then
            aoSpotTestVM.Easting = loResult.X
            aoSpotTestVM.Northing = loResult.Y
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Synchronises AlignmentFiles with the project in two passes: a reverse pass drops view models
    ''' whose keys left the model and refreshes the names of those that remain, then a forward pass
    ''' adds view models for new files and for new alignments in existing files.
    ''' </summary>
    Public Sub LoadAlignments()
        Dim loAlignmentFile As AlignmentFile = Nothing
        Dim laAlignmentFileVM As AlignmentFileVM = Nothing
        Dim loAlignment As Alignment = Nothing
        Dim laAlignmentVM As AlignmentVM = Nothing
        Dim loStationRegion As StationRegion = Nothing

        'remove alignmentFiles not in model
        'remove alignments not in alignmentFileVM
        'remove station regions not in model
        For Each laAlignmentFileVM In New CollectionReverseEnumerator(Of AlignmentFileVM)(Me.AlignmentFiles)
            If CurrentProject.AlignmentFiles.TryGetValue(laAlignmentFileVM.Value, loAlignmentFile) Then
                laAlignmentFileVM.Text = loAlignmentFile.Name.GetValue
                'see if this alignmentVM is in the model
                For Each laAlignmentVM In New CollectionReverseEnumerator(Of AlignmentVM)(laAlignmentFileVM.Alignments)
                    If loAlignmentFile.Alignments.TryGetValue(laAlignmentVM.Value, loAlignment) Then
                        laAlignmentVM.Text = loAlignment.Name.GetValue
                        For Each lListItem As ListItem(Of String) In New CollectionReverseEnumerator(Of ListItem(Of String))(laAlignmentVM.Regions)
                            If loAlignment.StationRegions.TryGetValue(lListItem.Value, loStationRegion) Then
                                lListItem.Text = loStationRegion.Name.GetValue
                            Else
                                laAlignmentVM.Regions.Remove(lListItem)
                            End If
                        Next
                    Else
                        laAlignmentFileVM.Alignments.Remove(laAlignmentVM)
                    End If

                Next
            Else
                Me.AlignmentFiles.Remove(laAlignmentFileVM)
            End If
        Next

        'add alignmentFiles in model but not in alignmentFileVM
        'add alignments in model but not in alignmentFileVM

        For Each loAlignmentFile In CurrentProject.AlignmentFiles
            laAlignmentFileVM = (From item In AlignmentFiles Where item.Value = loAlignmentFile.Key).FirstOrDefault
            If laAlignmentFileVM IsNot Nothing Then
                For Each loAlignment In loAlignmentFile.Alignments
                    ' SingleOrDefault throws if an alignment key appears twice in a file's view
                    ' model list.
                    laAlignmentVM = (From item In laAlignmentFileVM.Alignments Where item.Value = loAlignment.Key).SingleOrDefault
                    If laAlignmentVM Is Nothing Then
                        laAlignmentFileVM.Alignments.Add(New AlignmentVM(loAlignment))
                    End If
                Next
            Else
                laAlignmentFileVM = New AlignmentFileVM(loAlignmentFile)
                Me.AlignmentFiles.Add(laAlignmentFileVM)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Adds entries 01 to 20 once, when any machine has compaction coverage among its processed
    ''' files; the check for value 1 stops repeated calls from adding duplicates, and nothing here
    ''' removes them.
    ''' </summary>
    Private Sub LoadPasses()
        If CurrentProject.MachineProjects.Any(Function(item) item.ProcessedFiles.Contains(eCoverageType.Compaction)) Then
            If Not PassNumbers.Any(Function(item) item.Value = 1) Then
                For lIndex As Integer = 1 To 20
                    ' Formatted with two digits, so 7 is shown as "07".
                    PassNumbers.Add(New ListItem(Of Integer)(lIndex.ToString("00", Globalization.CultureInfo.CurrentCulture), lIndex))
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the chart only when a group and a chart test are selected and the group allows
    ''' charting. Points are built only for the group with the trial-section key: X is the pass
    ''' number and Y the value, so a test of the chosen type at pass 2 with value 95.1 gives (2,
    ''' 95.1). Other chartable groups update the chart with Nothing.
    ''' </summary>
    Private Sub LoadChart()
        Dim lbCanChart As Boolean
        Dim laPoints As List(Of IChartPoint) = Nothing
        If (Me.SelectedGroup IsNot Nothing) AndAlso (Me.SelectedChartTest IsNot Nothing) Then
            lbCanChart = Me.SelectedGroup.CanChart
        End If
        If lbCanChart Then
            If Me.SelectedGroup.Value = "7E8A6699-9496-45BF-A9DF-18F976D69DA7" Then
                laPoints = New List(Of IChartPoint)(Me.SelectedGroup.Items.Count)
                For Each lSpotTestVM As SpotTestVM In Me.SelectedGroup.Items
                    ' A test with no type yields Nothing from the null-conditional, which the If
                    ' treats as False, so untyped tests are skipped.
                    If lSpotTestVM.TestType?.Value = Me.SelectedChartTest.Value Then
                        If lSpotTestVM.PassNumber IsNot Nothing Then
                            laPoints.Add(New ChartPointWithTooltip(CDbl(lSpotTestVM.PassNumber.Value), lSpotTestVM.Value, lSpotTestVM.Tooltip))
                        End If
                    End If
                Next
            End If
            Me.Chart.Update(Me.SelectedChartTest.Text, laPoints)
            Me.ChartVisibility = Visibility.Visible
            Me.MapColumnSpan = 1
        Else
            Me.ChartVisibility = Visibility.Collapsed
            Me.MapColumnSpan = 2
        End If
    End Sub

    ''' <summary>
    ''' Walks backwards by index so removals do not shift unvisited items; surviving items are
    ''' renamed in place, keeping the ListItem instances that SpotTestVMs and bindings already hold,
    ''' and new project types are appended in project order.
    ''' </summary>
    Private Sub LoadTestTypes()
        Dim loTestTypeItem As ListItem(Of String)
        Dim loSpotTestType As SpotTestType
        For liIndex As Integer = TestTypes.Count - 1 To 0 Step -1
            loTestTypeItem = TestTypes(liIndex)
            loSpotTestType = Nothing
            If CurrentProject.SpotTestTypes.Items.TryGetValue(loTestTypeItem.Value, loSpotTestType) Then
                loTestTypeItem.Text = loSpotTestType.Name
            Else
                TestTypes.Remove(loTestTypeItem)
            End If
        Next
        For Each lloSpotTestType As SpotTestType In CurrentProject.SpotTestTypes.Items
            Dim loSpotTestTypeLocal As SpotTestType = lloSpotTestType
            ' A local copy is captured by the lambda so each check compares against this
            ' iteration's type key.
            If TestTypes.None(Function(item) item.Value = loSpotTestTypeLocal.Key) Then
                TestTypes.Add(New ListItem(Of String)(loSpotTestTypeLocal.Name, loSpotTestTypeLocal.Key))
            End If
        Next

    End Sub
#End Region

End Class
