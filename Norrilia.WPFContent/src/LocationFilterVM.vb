' Binds one location filter, an inclusion or exclusion area, to an editing panel and a map. It
' copies the filter's values into bindable text, list and visibility properties, validates what
' the user types, and writes parsed values back to the filter. The constructor fills everything
' through UpdateSourceState, UpdateViewModel and UpdatePositions, and only then subscribes to the
' filter, the project's alignment files and the coordinate table. Writes to the filter are gated
' by the inherited Ready flag, which the fill routines clear while they assign properties, so
' populating the view does not push values back into the filter. Filter changes arrive in
' SelectedFilter_PropertyChanged, which recalculates positions and redraws the table and map,
' while map drags and table edits return through SetLocation.
Imports GalaSoft.MvvmLight.CommandWpf
Imports System.Globalization
Imports System.Text
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports Norrilia.Common
Imports LORDATIX.GeoFramework
Imports GalaSoft.MvvmLight
Imports LORDATIX.Collections
Imports LORDATIX.UI.Win
Imports LORDATIX.Units
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Map
Imports Norrilia.Reports
Imports System.Windows

''' <summary>
''' The setters below use the Boolean result of [Set] to decide whether to forward a value to the
''' filter, and most also test the inherited Ready flag before they do.
''' </summary>
Public NotInheritable Class LocationFilterVM
    Inherits FilterItemVM
    ''' <summary>
    ''' Prefix for telemetry activity names, so the copy command's activity is named
    ''' "LocationFilterVM.TableCopy_Execute".
    ''' </summary>
    Private Const csName As String = "LocationFilterVM"

#Region " Private Members "

    ''' <summary>
    ''' Supplies the display spatial reference, units, station interval, alignment files and filter
    ''' library used throughout.
    ''' </summary>
    Private _CurrentProject As Project
    ''' <summary>
    ''' Nothing when the filter is edited at project level. When set, the Override switch is shown
    ''' and editing follows it (see UpdateSourceState), and CreateMapShapes looks in this machine's
    ''' filter library first.
    ''' </summary>
    Private _CurrentMachine As MachineProject

    ''' <summary>
    ''' The wrapped filter that every bound value is read from and written to. It is set once in the
    ''' constructor and never replaced.
    ''' </summary>
    Private _SelectedFilter As LocationFilter

    ''' <summary>
    ''' Key of the owning operation filter. CreateMapShapes uses it to find that operation's
    ''' inclusion area and draw it behind an exclusion area, and an empty key skips that lookup.
    ''' </summary>
    Private _OperationFilterKey As String

    ''' <summary>
    ''' Copied from the project by UpdateViewModel. The same number goes to ToStationString when
    ''' stations are shown and to FromStationString when they are parsed, so both directions use the
    ''' interval captured at the last refresh.
    ''' </summary>
    Private _StationInterval As Integer ' Used to convert between station string and value

#End Region

#Region "           Properties           "
    Friend ReadOnly Property CurrentProject As Project
        Get
            Return _CurrentProject
        End Get
    End Property
    Private ReadOnly Property CurrentMachine As MachineProject
        Get
            Return _CurrentMachine
        End Get
    End Property
    Friend ReadOnly Property SelectedFilter As LocationFilter
        Get
            Return _SelectedFilter
        End Get
    End Property
    Private ReadOnly Property OperationFilterKey As String
        Get
            Return _OperationFilterKey
        End Get
    End Property

    Private Property StationInterval As Integer
        Get
            Return _StationInterval
        End Get
        Set(value As Integer)
            _StationInterval = value
        End Set
    End Property

    ''' <summary>
    ''' View model for the coordinate table.
    ''' </summary>
    Private _TableVM As GeometryVM
    ''' <summary>
    ''' Created once in the constructor, which hooks its Items collection for row edits; a
    ''' replacement instance would not have that handler.
    ''' </summary>
    Public Property TableVM As GeometryVM
        Get
            Return _TableVM
        End Get
        Set(value As GeometryVM)
            _TableVM = value
        End Set
    End Property

    ''' <summary>
    ''' Gets a value indicating the style that should be used to display an exclusion polygon on a map.
    ''' </summary>
    Private ReadOnly Property ExclusionStyle As MapShapeFill

    ''' <summary>
    ''' Gets a value indicating the style that should be used to display an inclusion polygon on a map.
    ''' </summary>
    Private ReadOnly Property InclusionStyle As MapShapeFill

    ''' <summary>
    ''' CreateMapShapes clears and refills its StaticItems and DynamicItems, and its Center and
    ''' MapSRS supply positions for new and dragged points.
    ''' </summary>
    Private ReadOnly Property MapVM As MapParentVM

    ''' <summary>
    ''' Gets or sets a list of exclusion types for a filter.
    ''' </summary>
    Private _ExclusionList As ReadOnlyCollection(Of ListItem(Of ExclusionTypeValue))
    ''' <summary>
    ''' Filled only for exclusion filters, with the fixed choices built in the constructor; it stays
    ''' Nothing for inclusion filters.
    ''' </summary>
    Public Property ExclusionList As ReadOnlyCollection(Of ListItem(Of ExclusionTypeValue))
        Get
            Return _ExclusionList
        End Get
        Set(value As ReadOnlyCollection(Of ListItem(Of ExclusionTypeValue)))
            _ExclusionList = value
        End Set
    End Property

    Private mIsExclusion As Boolean
    ''' <summary>
    ''' Captured once from the filter in the constructor; later changes to the filter's flag are not
    ''' reflected here.
    ''' </summary>
    Public Property IsExclusion As Boolean
        Get
            Return mIsExclusion
        End Get
        Private Set(value As Boolean)
            mIsExclusion = value
        End Set
    End Property

    Private mSelectedExclusionType As ListItem(Of ExclusionTypeValue)
    ''' <summary>
    ''' Writes the chosen type straight to the filter without a Ready check, so the constructor's
    ''' initial selection also writes the matched value back.
    ''' </summary>
    Public Property SelectedExclusionType As ListItem(Of ExclusionTypeValue)
        Get
            Return mSelectedExclusionType
        End Get
        Set(value As ListItem(Of ExclusionTypeValue))
            If [Set](mSelectedExclusionType, value) Then
                SelectedFilter.ExclusionType.SetValue(value.Value)
            End If
        End Set
    End Property

#Region " Station Filters "
    Private mRegionList As Collection(Of ListItem(Of String))
    ''' <summary>
    ''' Regions of the selected alignment, replaced by LoadRegions with a new collection each time;
    ''' the start and stop region selections search it.
    ''' </summary>
    Public Property RegionList As Collection(Of ListItem(Of String))
        Get
            Return mRegionList
        End Get
        Private Set(value As Collection(Of ListItem(Of String)))
            [Set](mRegionList, value)
        End Set
    End Property

    Private mAlignmentFileList As Collection(Of ListItem(Of String))
    ''' <summary>
    ''' Alignment files offered for stationing; LoadAlignmentFiles edits this collection in place
    ''' rather than replacing it.
    ''' </summary>
    Public Property AlignmentFileList As Collection(Of ListItem(Of String))
        Get
            Return mAlignmentFileList
        End Get
        Private Set(value As Collection(Of ListItem(Of String)))
            [Set](mAlignmentFileList, value)
        End Set
    End Property

    Private mAlignmentList As Collection(Of ListItem(Of String))
    ''' <summary>
    ''' Alignments of the selected file, replaced wholesale by LoadAlignments whenever the file
    ''' selection is assigned.
    ''' </summary>
    Public Property AlignmentList As Collection(Of ListItem(Of String))
        Get
            Return mAlignmentList
        End Get
        Private Set(value As Collection(Of ListItem(Of String)))
            [Set](mAlignmentList, value)
        End Set
    End Property

    Private mOverrideVisibility As Visibility
    ''' <summary>
    ''' Visible only for a non-exclusion filter edited under a machine. UpdateStationSelections also
    ''' reads it to decide whether to copy the filter's station keys into the selections.
    ''' </summary>
    Public Property OverrideVisibility As Visibility
        Get
            Return mOverrideVisibility
        End Get
        Set(value As Visibility)
            [Set](mOverrideVisibility, value)
        End Set
    End Property

    Private mCanEdit As Boolean
    ''' <summary>
    ''' True for exclusions and project-level filters; for a machine-level inclusion filter it
    ''' follows Override.
    ''' </summary>
    Public Property CanEdit As Boolean
        Get
            Return mCanEdit
        End Get
        Set(value As Boolean)
            [Set](mCanEdit, value)
        End Set
    End Property

    Private mOverride As Boolean
    Public Property [Override] As Boolean
        Get
            Return mOverride
        End Get
        Set(value As Boolean)
            If [Set](mOverride, value) Then
                ' The flag is pushed to the filter only once the view is Ready and only for
                ' inclusion filters; an exclusion filter never receives it from here.
                If Not Ready OrElse SelectedFilter.IsExclusion.GetValue Then Return
                SelectedFilter.Override.SetValue(value)
            End If
        End Set
    End Property

    Private mUseStationing As Boolean
    Public Property UseStationing As Boolean
        Get
            Return mUseStationing
        End Get
        Set(value As Boolean)
            If [Set](mUseStationing, value) Then
                If Not Ready Then Return
                ' The flag is written first, because UpdateSourceState re-reads it from the filter
                ' to show or hide the station inputs of the offset panel.
                SelectedFilter.OffsetUseStationing.SetValue(value)
                UpdateSourceState()
            End If
        End Set
    End Property

    Private mUseStationingText As String = String.Empty
    Public Property UseStationingText As String
        Get
            Return mUseStationingText
        End Get
        Set(value As String)
            [Set](mUseStationingText, value)
        End Set
    End Property

    Private mStationFileListItem As ListItem(Of String)
    Public Property StationFileListItem As ListItem(Of String)
        Get
            Return mStationFileListItem
        End Get
        Set(value As ListItem(Of String))
            ' The key is written only when the selection changed and the view is Ready, and a
            ' cleared selection stores an empty key.
            If [Set](mStationFileListItem, value) AndAlso Ready Then
                If value Is Nothing Then
                    SelectedFilter.StationAlignmentFileKey.SetValue(String.Empty)
                Else
                    SelectedFilter.StationAlignmentFileKey.SetValue(value.Value)
                End If
            End If
            ' Runs on every assignment, changed or not and ready or not, so the alignment list
            ' always matches the current file. UpdateStationSelections relies on this to fill
            ' AlignmentList before it picks the alignment.
            LoadAlignments()
        End Set
    End Property

    Private mStationAlignmentListItem As ListItem(Of String)
    Public Property StationAlignmentListItem As ListItem(Of String)
        Get
            Return mStationAlignmentListItem
        End Get
        Set(value As ListItem(Of String))
            If [Set](mStationAlignmentListItem, value) AndAlso Ready Then
                If value Is Nothing Then
                    SelectedFilter.StationAlignmentKey.SetValue(String.Empty)
                Else
                    SelectedFilter.StationAlignmentKey.SetValue(value.Value)
                End If
            End If
            ' Rebuilds RegionList on every assignment; the start and stop region lookups in
            ' UpdateStationSelections depend on that.
            LoadRegions()
        End Set
    End Property


    Private mStartRegionText As String = String.Empty
    Public Property StartRegionText As String
        Get
            Return mStartRegionText
        End Get
        Set(value As String)
            [Set](mStartRegionText, value)
        End Set
    End Property


    Private mStartRegionListItem As ListItem(Of String)
    Public Property StartRegionListItem As ListItem(Of String)
        Get
            Return mStartRegionListItem
        End Get
        Set(value As ListItem(Of String))
            If [Set](mStartRegionListItem, value) Then
                If Not Ready Then Return

                ' A cleared selection stores an empty start region key in the filter.
                If value Is Nothing Then
                    SelectedFilter.OffsetStartRegionKey.SetValue(String.Empty)
                Else
                    SelectedFilter.OffsetStartRegionKey.SetValue(value.Value)
                End If
            End If
        End Set
    End Property

    Private mStartStationText As String = String.Empty
    Public Property StartStationText As String
        Get
            Return mStartStationText
        End Get
        Set(value As String)
            [Set](mStartStationText, value)
        End Set
    End Property

    Private mStartStationValue As String
    Public Property StartStationValue As String
        Get
            Return mStartStationValue
        End Get
        Set(value As String)
            If [Set](mStartStationValue, value) Then
                If Not Ready Then Return

                ' FromStationString turns the typed text into a distance with the captured
                ' StationInterval and reports unreadable text as NaN. In that case the error is
                ' recorded and the filter keeps its previous start station.
                Dim dValue As Single = ReportUtils.FromStationString(StartStationValue, StationInterval)
                If Single.IsNaN(dValue) Then
                    AddError("Value is not a valid station.", NameOf(StartStationValue))
                    Return
                Else
                    ' RemoveError uses the same literal message as AddError above, so the two
                    ' strings must stay identical for the error to clear.
                    RemoveError("Value is not a valid station.", NameOf(StartStationValue))
                End If
                SelectedFilter.OffsetStartStation.SetValue(dValue)
            End If
        End Set
    End Property

    Private mStopRegionText As String
    Public Property StopRegionText As String
        Get
            Return mStopRegionText
        End Get
        Set(value As String)
            [Set](mStopRegionText, value)
        End Set
    End Property

    Private mStopRegionListItem As ListItem(Of String)
    Public Property StopRegionListItem As ListItem(Of String)
        Get
            Return mStopRegionListItem
        End Get
        Set(value As ListItem(Of String))
            If [Set](mStopRegionListItem, value) Then
                If Not Ready Then Return

                If value Is Nothing Then
                    SelectedFilter.OffsetStopRegionKey.SetValue(String.Empty)
                Else
                    SelectedFilter.OffsetStopRegionKey.SetValue(value.Value)
                End If
            End If
        End Set
    End Property

    Private mStopStationText As String = String.Empty
    Public Property StopStationText As String
        Get
            Return mStopStationText
        End Get
        Set(value As String)
            [Set](mStopStationText, value)
        End Set
    End Property

    Private mStopStationValue As String = String.Empty
    Public Property StopStationValue As String
        Get
            Return mStopStationValue
        End Get
        Set(value As String)
            If [Set](mStopStationValue, value) Then
                If Not Ready Then Return

                ' Same validation as the start station: NaN records the error and leaves
                ' OffsetStopStation unchanged.
                Dim dValue As Single = ReportUtils.FromStationString(StopStationValue, StationInterval)
                If Single.IsNaN(dValue) Then
                    AddError("Value is not a valid station.", NameOf(StopStationValue))
                    Return
                Else
                    RemoveError("Value is not a valid station.", NameOf(StopStationValue))
                End If
                SelectedFilter.OffsetStopStation.SetValue(dValue)
            End If
        End Set
    End Property

    Private mUseCoordinatesText As String = String.Empty
    Public Property UseCoordinatesText As String
        Get
            Return mUseCoordinatesText
        End Get
        Set(value As String)
            [Set](mUseCoordinatesText, value)
        End Set
    End Property

    Private mUseCoordinates As Boolean
    Public Property UseCoordinates As Boolean
        Get
            Return mUseCoordinates
        End Get
        Set(value As Boolean)
            If [Set](mUseCoordinates, value) Then
                If Not Ready Then Return
                ' As with UseStationing, the flag is written first and UpdateSourceState then
                ' decides from the filter whether the coordinate inputs are shown.
                SelectedFilter.OffsetUseCoordinates.SetValue(value)
                UpdateSourceState()
            End If
        End Set
    End Property

    Private mStartNorthingText As String = String.Empty
    Public Property StartNorthingText As String
        Get
            Return mStartNorthingText
        End Get
        Set(value As String)
            [Set](mStartNorthingText, value)
        End Set
    End Property

    Private mStartNorthingValue As String = String.Empty
    Public Property StartNorthingValue As String
        Get
            Return mStartNorthingValue
        End Get
        Set(value As String)
            If [Set](mStartNorthingValue, value) Then
                If Not Ready Then Return
                ' Either half of the start pair triggers ProcessStartCoordinates, which parses
                ' both halves and writes only when both are numbers.
                ProcessStartCoordinates()
            End If
        End Set
    End Property

    Private mStartEastingText As String = String.Empty
    Public Property StartEastingText As String
        Get
            Return mStartEastingText
        End Get
        Set(value As String)
            [Set](mStartEastingText, value)
        End Set
    End Property

    Private mStartEastingValue As String = String.Empty
    Public Property StartEastingValue As String
        Get
            Return mStartEastingValue
        End Get
        Set(value As String)
            If [Set](mStartEastingValue, value) Then
                If Not Ready Then Return
                ' A change to the easting half reprocesses the whole start pair, so the northing
                ' text is validated again too.
                ProcessStartCoordinates()
            End If
        End Set
    End Property

    Private mStopNorthingText As String = String.Empty
    Public Property StopNorthingText As String
        Get
            Return mStopNorthingText
        End Get
        Set(value As String)
            [Set](mStopNorthingText, value)
        End Set
    End Property

    Private mStopNorthingValue As String = String.Empty
    Public Property StopNorthingValue As String
        Get
            Return mStopNorthingValue
        End Get
        Set(value As String)
            If [Set](mStopNorthingValue, value) Then
                If Not Ready Then Return
                ' Both halves of the stop pair go through ProcessStopCoordinates, which writes
                ' point index 1.
                ProcessStopCoordinates()
            End If
        End Set
    End Property

    Private mStopEastingText As String = String.Empty
    Public Property StopEastingText As String
        Get
            Return mStopEastingText
        End Get
        Set(value As String)
            [Set](mStopEastingText, value)
        End Set
    End Property

    Private mStopEastingValue As String = String.Empty
    Public Property StopEastingValue As String
        Get
            Return mStopEastingValue
        End Get
        Set(value As String)
            If [Set](mStopEastingValue, value) Then
                If Not Ready Then Return
                ProcessStopCoordinates()
            End If
        End Set
    End Property

    Private mStartOffsetText As String = String.Empty
    Public Property StartOffsetText As String
        Get
            Return mStartOffsetText
        End Get
        Set(value As String)
            [Set](mStartOffsetText, value)
        End Set
    End Property

    Private mStartOffsetValue As String = String.Empty
    Public Property StartOffsetValue As String
        Get
            Return mStartOffsetValue
        End Get
        Set(value As String)
            If [Set](mStartOffsetValue, value) Then
                If Not Ready Then Return

                Dim dValue As Single
                ' The message embeds the current caption, so RemoveError matches an earlier
                ' AddError only if StartOffsetText has not changed in between.
                Dim sError As String = String.Format(CultureInfo.CurrentCulture, Languages.Strings.ValidationNumber, StartOffsetText)
                ' The two-argument TryParse reads the text in the current culture. On failure the
                ' filter keeps its old offset.
                If Single.TryParse(StartOffsetValue, dValue) Then
                    RemoveError(sError, NameOf(StartOffsetValue))
                    SelectedFilter.OffsetStart.SetValue(dValue)
                Else
                    AddError(sError, NameOf(StartOffsetValue))
                End If
            End If
        End Set
    End Property

    Private mStopOffsetText As String = String.Empty
    Public Property StopOffsetText As String
        Get
            Return mStopOffsetText
        End Get
        Set(value As String)
            [Set](mStopOffsetText, value)
        End Set
    End Property

    Private mStopOffsetValue As String = String.Empty
    Public Property StopOffsetValue As String
        Get
            Return mStopOffsetValue
        End Get
        Set(value As String)
            If [Set](mStopOffsetValue, value) Then
                If Not Ready Then Return

                Dim dValue As Single
                ' Same rule as the start offset: the caption-based message must match between
                ' AddError and RemoveError, and unparsable text leaves OffsetStop untouched.
                Dim sError As String = String.Format(CultureInfo.CurrentCulture, Languages.Strings.ValidationNumber, StopOffsetText)
                If Single.TryParse(StopOffsetValue, dValue) Then
                    RemoveError(sError, NameOf(StopOffsetValue))
                    SelectedFilter.OffsetStop.SetValue(dValue)
                Else
                    AddError(sError, NameOf(StopOffsetValue))
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts collapsed; UpdateSourceState sets this and the other panel visibilities from the
    ''' filter's source and its stationing and coordinate flags.
    ''' </summary>
    Private mTableVisibility As Visibility = Visibility.Collapsed
    Public Property TableVisibility As Visibility
        Get
            Return mTableVisibility
        End Get
        Set(value As Visibility)
            [Set](mTableVisibility, value)
        End Set
    End Property
    Private mOffsetVisibility As Visibility = Visibility.Collapsed
    Public Property OffsetVisibility As Visibility
        Get
            Return mOffsetVisibility
        End Get
        Set(value As Visibility)
            [Set](mOffsetVisibility, value)
        End Set
    End Property
    Private mOffsetStationsVisibility As Visibility = Visibility.Collapsed
    Public Property OffsetStationsVisibility As Visibility
        Get
            Return mOffsetStationsVisibility
        End Get
        Set(value As Visibility)
            [Set](mOffsetStationsVisibility, value)
        End Set
    End Property

    Private mOffsetCoordinatesVisibility As Visibility = Visibility.Collapsed
    Public Property OffsetCoordinatesVisibility As Visibility
        Get
            Return mOffsetCoordinatesVisibility
        End Get
        Set(value As Visibility)
            [Set](mOffsetCoordinatesVisibility, value)
        End Set
    End Property

    ''' <summary>
    ''' Hint text for the current source, chosen in UpdateSourceState.
    ''' </summary>
    Private mSourceStatus As String = String.Empty
    Public Property SourceStatus As String
        Get
            Return mSourceStatus
        End Get
        Set(value As String)
            [Set](mSourceStatus, value)
        End Set
    End Property

    Private mTableReadOnly As Boolean
    ''' <summary>
    ''' True for a full alignment copy, for no source and for offset sources; false for partial
    ''' alignment and custom sources.
    ''' </summary>
    Public Property TableReadOnly As Boolean
        Get
            Return mTableReadOnly
        End Get
        Set(value As Boolean)
            [Set](mTableReadOnly, value)
        End Set
    End Property

    Private mInsertVisibility As Visibility
    Public Property InsertVisibility As Visibility
        Get
            Return mInsertVisibility
        End Get
        Set(value As Visibility)
            [Set](mInsertVisibility, value)
        End Set
    End Property

    Private mRemoveVisibility As Visibility
    Public Property RemoveVisibility As Visibility
        Get
            Return mRemoveVisibility
        End Get
        Set(value As Visibility)
            [Set](mRemoveVisibility, value)
        End Set
    End Property

    Private mUseCustomCenterlineEndpoints As Boolean
    Public Property UseCustomCenterlineEndpoints As Boolean
        Get
            Return mUseCustomCenterlineEndpoints
        End Get
        Set(value As Boolean)
            If [Set](mUseCustomCenterlineEndpoints, value) Then
                If Not Ready Then Return
                ' Both centerline endpoint flags are forwarded only when Ready; during
                ' UpdateViewModel they are just mirrored from the filter.
                SelectedFilter.UseCustomCenterlineEndpoints.SetValue(value)
            End If
        End Set
    End Property

    Private mUseEstimatedCenterlineEndpoints As Boolean
    Public Property UseEstimatedCenterlineEndpoints As Boolean
        Get
            Return mUseEstimatedCenterlineEndpoints
        End Get
        Set(value As Boolean)
            If [Set](mUseEstimatedCenterlineEndpoints, value) Then
                If Not Ready Then Return
                SelectedFilter.UseEstimatedCenterlineEndpoints.SetValue(value)
            End If
        End Set
    End Property

    Private mCenterlineStartNorthingValue As String = String.Empty
    Public Property CenterlineStartNorthingValue As String
        Get
            Return mCenterlineStartNorthingValue
        End Get
        Set(value As String)
            If [Set](mCenterlineStartNorthingValue, value) Then
                If Not Ready Then Return
                ' Either half of the centerline start triggers ProcessCenterlineStart.
                ' UpdatePositions and SetCenterlineStart clear Ready first, so their assignments
                ' do not trigger it once per half.
                ProcessCenterlineStart()
            End If
        End Set
    End Property

    Private mCenterlineStartEastingValue As String = String.Empty
    Public Property CenterlineStartEastingValue As String
        Get
            Return mCenterlineStartEastingValue
        End Get
        Set(value As String)
            If [Set](mCenterlineStartEastingValue, value) Then
                If Not Ready Then Return
                ProcessCenterlineStart()
            End If
        End Set
    End Property

    Private mCenterlineStopNorthingValue As String = String.Empty
    Public Property CenterlineStopNorthingValue As String
        Get
            Return mCenterlineStopNorthingValue
        End Get
        Set(value As String)
            If [Set](mCenterlineStopNorthingValue, value) Then
                If Not Ready Then Return
                ' Either half of the centerline stop triggers ProcessCenterlineStop, under the
                ' same Ready rule as the start.
                ProcessCenterlineStop()
            End If
        End Set
    End Property

    Private mCenterlineStopEastingValue As String = String.Empty
    Public Property CenterlineStopEastingValue As String
        Get
            Return mCenterlineStopEastingValue
        End Get
        Set(value As String)
            If [Set](mCenterlineStopEastingValue, value) Then
                If Not Ready Then Return
                ProcessCenterlineStop()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Visible for inclusion filters that are project-level or overridden on a machine; collapsed
    ''' for every exclusion filter.
    ''' </summary>
    Private mCenterlineVisibility As Visibility = Visibility.Collapsed
    Public Property CenterlineVisibility As Visibility
        Get
            Return mCenterlineVisibility
        End Get
        Set(value As Visibility)
            [Set](mCenterlineVisibility, value)
        End Set
    End Property

    Friend Sub TableInsertLocation(aiSelectedIndex As Integer)
        ' Inserts into the filter a copy of the table row at the given index, using that row's
        ' easting and northing in the display spatial reference. The index must be a valid row of
        ' TableVM.Items.
        SelectedFilter.InsertLocation(aiSelectedIndex, TableVM.Items(aiSelectedIndex).Easting, TableVM.Items(aiSelectedIndex).Northing, CurrentProject.DisplaySRS.PrimarySRS)
    End Sub

#End Region

#End Region ' Properties

#Region "           Commands           "

    Public Property TableAddLocation As New RelayCommand(AddressOf TableAddLocation_Execute, AddressOf TableAddLocation_CanExecute, False)
    Private Function TableAddLocation_CanExecute() As Boolean
        ' Allowed only for partial alignment, custom and offset sources; full copies and filters
        ' without a source cannot gain points here.
        If SelectedFilter?.Source.GetValue() = eLocationFilterSource.AlignmentDrawingPortion OrElse SelectedFilter.Source.GetValue() = eLocationFilterSource.Custom OrElse SelectedFilter.Source.GetValue() = eLocationFilterSource.Offset Then
            Return True
        End If
        Return False
    End Function

    Private Sub TableAddLocation_Execute()
        ' An empty table seeds its first point at the map centre, passed as longitude and
        ' latitude. The point is given in Web Mercator when the display system matches it and in
        ' GRS80 otherwise.
        If TableVM.Items.Count = 0 Then
            If CurrentProject.DisplaySRS.PrimarySRS.Matches(KnownSpatialReferences.WebMercator, False) Then
                SelectedFilter.AddLocation(MapVM.Center.Longitude, MapVM.Center.Latitude, KnownSpatialReferences.WebMercator)
            Else
                SelectedFilter.AddLocation(MapVM.Center.Longitude, MapVM.Center.Latitude, KnownSpatialReferences.GRS80)
            End If
        Else
            ' Otherwise the last definition point is duplicated in the filter's own spatial
            ' reference, so the new point starts on top of the previous one.
            SelectedFilter.AddLocation(SelectedFilter.DefinitionEastings.LastValue, SelectedFilter.DefinitionNorthings.LastValue, SelectedFilter.SpatialReference)
        End If
    End Sub

    ''' <summary>
    ''' Copies the polygon to the clipboard, with headers.
    ''' </summary>
    Public Property TableCopy As New RelayCommand(AddressOf TableCopy_Execute, False)

    Private Sub TableCopy_Execute()
        ' The activity is named from csName and the handler name and ends when the Using block
        ' disposes it.
        Using activity = TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{ NameOf(TableCopy_Execute)}")
            CopyGridToClipboard(True)
        End Using
    End Sub

    ''' <summary>
    ''' Copies the polygon to the clipboard, without headers.
    ''' </summary>
    Public ReadOnly Property TableCopyWithoutHeaders As New RelayCommand(AddressOf TableCopyWithoutHeaders_Execute, False)

    Private Sub TableCopyWithoutHeaders_Execute()
        Using activity = TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{ NameOf(TableCopyWithoutHeaders_Execute)}")
            CopyGridToClipboard(False)
        End Using
    End Sub

    ''' <summary>
    ''' Pastes the values from the clipboard.
    ''' </summary>
    Public ReadOnly Property TablePaste As New RelayCommand(AddressOf TablePaste_Execute, AddressOf TablePaste_CanExecute, False)

    Private Function TablePaste_CanExecute() As Boolean
        ' Paste is refused with no filter and for a full alignment copy, whose table is read-only;
        ' otherwise it depends only on the clipboard holding text.
        If SelectedFilter Is Nothing Then Return False
        If SelectedFilter.Source.GetValue = eLocationFilterSource.AlignmentDrawingCopy Then Return False
        Return Clipboard.ContainsText
    End Function

    Private Sub TablePaste_Execute()
        Using activity = TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{ NameOf(TablePaste_Execute)}")
            PasteFromClipboard()
        End Using
    End Sub
#End Region ' Commands

#Region "           Constructors/Destructors           "

    '''<summary>
    ''' Creates a new LocationFilterVM and wraps the filter.
    ''' </summary>
    Public Sub New(aoFilter As Object, aoProject As Project, aMachine As MachineProject, aoMapVM As MapParentVM, ByVal aOperationFilterKey As String)
        _CurrentProject = aoProject
        _CurrentMachine = aMachine
        ' CType throws if aoFilter is some other reference type than LocationFilter.
        _SelectedFilter = CType(aoFilter, LocationFilter)
        _OperationFilterKey = aOperationFilterKey
        RegionList = New Collection(Of ListItem(Of String))
        AlignmentFileList = New Collection(Of ListItem(Of String))
        AlignmentList = New Collection(Of ListItem(Of String))
        ' The lists, table and map styles are created before the first fill, because
        ' UpdatePositions updates TableVM and CreateMapShapes uses the styles.
        TableVM = New GeometryVM
        _MapVM = aoMapVM
        _InclusionStyle = New MapShapeFill()
        ' Inclusion areas are outlined in blue and exclusion areas in orange-red, both with a
        ' stroke of 2.
        InclusionStyle.StrokeThickness = 2.0
        InclusionStyle.Stroke = Media.Brushes.DodgerBlue
        _ExclusionStyle = New MapShapeFill()
        ExclusionStyle.StrokeThickness = 2.0
        ExclusionStyle.Stroke = Media.Brushes.OrangeRed
        ' Source state comes first so that OverrideVisibility and Override are already set when
        ' UpdateViewModel calls UpdateStationSelections, which skips the selections for a machine
        ' filter that is not overridden.
        UpdateSourceState()
        UpdateViewModel()
        UpdatePositions()
        ' Handlers are attached only after the initial fill, so filter changes made during it are
        ' not routed through SelectedFilter_PropertyChanged.
        AddHandler SelectedFilter.PropertyChanged, AddressOf Me.SelectedFilter_PropertyChanged
        AddHandler CurrentProject.AlignmentFiles.CollectionChanged, AddressOf AlignmentFiles_CollectionChanged
        AddHandler TableVM.Items.ItemPropertyChanged, AddressOf Coordinate_PropertyChanged
        IsExclusion = SelectedFilter.IsExclusion.GetValue
        If IsExclusion Then
            ' The exclusion choices are fixed at machine, task, product, fertilizer and
            ' contaminant, each labelled through ExclusionTypeProperty.ToString.
            Dim ExclusionTypeItems As New Collection(Of ListItem(Of ExclusionTypeValue))
            ExclusionTypeItems.Add(New ListItem(Of ExclusionTypeValue)(ExclusionTypeProperty.[ToString](ExclusionTypeValue.Machine), ExclusionTypeValue.Machine))
            ExclusionTypeItems.Add(New ListItem(Of ExclusionTypeValue)(ExclusionTypeProperty.[ToString](ExclusionTypeValue.Task), ExclusionTypeValue.Task))
            ExclusionTypeItems.Add(New ListItem(Of ExclusionTypeValue)(ExclusionTypeProperty.[ToString](ExclusionTypeValue.Product), ExclusionTypeValue.Product))
            ExclusionTypeItems.Add(New ListItem(Of ExclusionTypeValue)(ExclusionTypeProperty.[ToString](ExclusionTypeValue.Fertilizer), ExclusionTypeValue.Fertilizer))
            ExclusionTypeItems.Add(New ListItem(Of ExclusionTypeValue)(ExclusionTypeProperty.[ToString](ExclusionTypeValue.Contaminant), ExclusionTypeValue.Contaminant))
            ExclusionList = New ReadOnlyCollection(Of ListItem(Of ExclusionTypeValue))(ExclusionTypeItems)

            ' Picks the entry whose value equals the filter's current exclusion type. Assigning
            ' through the property also pushes that value back to the filter.
            SelectedExclusionType = ExclusionList.SingleOrDefault(Function(item As ListItem(Of ExclusionTypeValue)) item.Value = SelectedFilter.ExclusionType.GetValue)
        End If
    End Sub

    ''' <summary>
    ''' Reconciles AlignmentFileList with the project in place. It drops entries whose key the
    ''' project no longer holds, then appends qualifying files not yet listed. Existing entries keep
    ''' their position and label, and a listed file that loses all its regions stays listed.
    ''' </summary>
    Private Sub LoadAlignmentFiles()
        ' Add/remove any alignment files from the list
        Dim oExistingItem As ListItem(Of String)
        Dim oItem As ListItem(Of String)
        For Each oItem In New CollectionReverseEnumerator(Of ListItem(Of String))(AlignmentFileList)
            If Not CurrentProject.AlignmentFiles.Contains(oItem.Value) Then
                AlignmentFileList.Remove(oItem)
            End If
        Next
        ' Only files with at least one alignment carrying station regions are added.
        For Each oFile In CurrentProject.AlignmentFiles.Where(Function(item) item.Alignments.Any(Function(item2) item2.StationRegions.Count > 0))
            oExistingItem = AlignmentFileList.SingleOrDefault(Function(item As ListItem(Of String)) item.Value = oFile.Key)
            If oExistingItem Is Nothing Then
                AlignmentFileList.Add(New ListItem(Of String)(oFile.Name.GetValue(), oFile.Key))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a new list of the selected file's alignments. With no file selected, or a key the
    ''' project no longer holds, the list becomes empty.
    ''' </summary>
    Private Sub LoadAlignments()
        Dim oTargetFile As AlignmentFile = Nothing
        Dim alignments As New Collection(Of ListItem(Of String))
        If StationFileListItem IsNot Nothing Then
            If CurrentProject.AlignmentFiles.TryGetValue(StationFileListItem.Value, oTargetFile) Then
                For Each oAlignment In oTargetFile.Alignments
                    alignments.Add(New ListItem(Of String)(oAlignment.Name.GetValue(), oAlignment.Key))
                Next
            End If
        End If
        AlignmentList = alignments
    End Sub

    ''' <summary>
    ''' Builds the region list from the selected file and alignment; it stays empty unless both keys
    ''' resolve in the project. StationFileListItem is read without a null test, so an alignment
    ''' selection presumes a file selection.
    ''' </summary>
    Private Sub LoadRegions()
        Dim oRegions As New Collection(Of ListItem(Of String))
        Dim oTargetFile As AlignmentFile = Nothing
        Dim oTargetAlignment As Alignment = Nothing
        If StationAlignmentListItem IsNot Nothing Then
            ' Repopulate Station Regions list
            If CurrentProject.AlignmentFiles.TryGetValue(StationFileListItem.Value, oTargetFile) Then
                ' Find the selected alignment 
                If oTargetFile.Alignments.TryGetValue(StationAlignmentListItem.Value, oTargetAlignment) Then
                    For Each oRegion In oTargetAlignment.StationRegions
                        oRegions.Add(New ListItem(Of String)(oRegion.Name.GetValue(), oRegion.Key))
                    Next
                End If
            End If
        End If
        RegionList = oRegions
    End Sub

    ''' <summary>
    ''' Copies the whole filter into the bindable properties: captions with unit suffixes, offsets,
    ''' station selections, start and stop coordinates, and centerline flags. Ready stays cleared
    ''' meanwhile, so none of the Value setters validate or write back while they are being filled.
    ''' </summary>
    Private Sub UpdateViewModel()
        Dim oFormatter As NumberFormatInfo
        Dim sFormat As String
        Dim converted As New ArrayResult
        UseStationingText = Languages.Strings.UseStations
        UseCoordinatesText = Languages.Strings.UseCoordinates
        StationInterval = Convert.ToInt32(CurrentProject.StationInterval.GetValue())

        If SelectedFilter IsNot Nothing Then
            Ready = False
            ' Offset captions carry the full unit name, and the numeric text comes from the filter
            ' property's own ToString.
            StartOffsetText = String.Format(CultureInfo.CurrentCulture, Languages.Strings.OffsetFilterStartOffset, SelectedFilter.OffsetStart.NumericInfo.Unit.ToString(UnitFormat.Full))
            StartOffsetValue = SelectedFilter.OffsetStart.ToString()
            StopOffsetText = String.Format(CultureInfo.CurrentCulture, Languages.Strings.OffsetFilterStopOffset, SelectedFilter.OffsetStop.NumericInfo.Unit.ToString(UnitFormat.Full))
            StopOffsetValue = SelectedFilter.OffsetStop.ToString()
            StartRegionText = Languages.Strings.StationStartRegion
            StartStationText = Languages.Strings.StartStation + SelectedFilter.OffsetStartStation.NumericInfo.Unit.ToString(UnitFormat.Compact)
            StopRegionText = Languages.Strings.StopRegion
            StopStationText = Languages.Strings.StopStation + SelectedFilter.OffsetStopStation.NumericInfo.Unit.ToString(UnitFormat.Compact)

            Dim unitType As String
            ' Geographic systems show degrees; projected ones show the compact symbol of the
            ' project's location unit.
            If CurrentProject.DisplaySRS.PrimarySRS.IsGeographic Then
                unitType = " (°)"
            Else
                unitType = UnitConversion.Units(CurrentProject.CurrentUnits.LocationUnit).ToString(UnitFormat.Compact)
            End If
            StartNorthingText = Languages.Strings.StartNorthing & unitType
            StartEastingText = Languages.Strings.StartEasting & unitType
            StopNorthingText = Languages.Strings.StopNorthing & unitType
            StopEastingText = Languages.Strings.StopEasting & unitType

            ' UseCoordinates is mirrored first, and UseStationing only after the station lists are
            ' loaded and selected.
            UseCoordinates = SelectedFilter.OffsetUseCoordinates.GetValue

            ' The file list is reconciled first. UpdateStationSelections then assigns file,
            ' alignment and regions in turn, each setter rebuilding the list the next lookup
            ' searches.
            LoadAlignmentFiles()
            LoadRegions()
            UpdateStationSelections()

            UseStationing = SelectedFilter.OffsetUseStationing.GetValue

            oFormatter = CultureInfo.CurrentCulture.NumberFormat

            ' Six decimals for degrees, three for projected units. With a point decimal separator,
            ' 45.1234567 shows as 45.123457 and 512345.6789 as 512345.679.
            sFormat = If(CurrentProject.DisplaySRS.PrimarySRS.IsGeographic, "f6", "f3")
            StartStationValue = ReportUtils.ToStationString(SelectedFilter.OffsetStartStation.GetValue(), StationInterval)
            StopStationValue = ReportUtils.ToStationString(SelectedFilter.OffsetStopStation.GetValue(), StationInterval)

            ' Conversion runs only when both definition arrays have values; otherwise converted
            ' keeps its freshly constructed state.
            If SelectedFilter.DefinitionEastings.Length > 0 AndAlso SelectedFilter.DefinitionNorthings.Length > 0 Then
                converted = Utils.ConvertLocations(SelectedFilter.DefinitionEastings.GetValues, SelectedFilter.DefinitionNorthings.GetValues, SelectedFilter.SpatialReference, CurrentProject.DisplaySRS.PrimarySRS)
            End If
            ' The first converted point fills the start fields. The stop fields are filled only
            ' when there are exactly two points, so with one point, or three or more, they keep
            ' their previous text.
            If converted.Result = eConversionResult.Success Then
                If converted.Length > 0 Then
                    StartNorthingValue = converted.Y(0).ToString(sFormat, oFormatter)
                    StartEastingValue = converted.X(0).ToString(sFormat, oFormatter)
                End If
                If converted.Length = 2 Then
                    StopNorthingValue = converted.Y(1).ToString(sFormat, oFormatter)
                    StopEastingValue = converted.X(1).ToString(sFormat, oFormatter)
                End If
            End If

            UseCustomCenterlineEndpoints = SelectedFilter.UseCustomCenterlineEndpoints.GetValue
            UseEstimatedCenterlineEndpoints = SelectedFilter.UseEstimatedCenterlineEndpoints.GetValue

            Ready = True
        End If
    End Sub

    ''' <summary>
    ''' Points the four station selections at the filter's stored keys. When the override switch is
    ''' shown but off, the selections are left untouched.
    ''' </summary>
    Private Sub UpdateStationSelections()
        If OverrideVisibility = Visibility.Visible And Override = False Then
            Return
        End If
        ' SingleOrDefault clears a selection whose key has no match. The order is file, alignment,
        ' start region, stop region, because each earlier setter rebuilds the list the next one
        ' searches. Outside a fill, a cleared selection writes an empty key back.
        StationFileListItem = AlignmentFileList.SingleOrDefault(Function(item As ListItem(Of String)) item.Value = SelectedFilter.StationAlignmentFileKey.GetValue)
        StationAlignmentListItem = AlignmentList.SingleOrDefault(Function(item As ListItem(Of String)) item.Value = SelectedFilter.StationAlignmentKey.GetValue)
        StartRegionListItem = RegionList.SingleOrDefault(Function(item As ListItem(Of String)) item.Value = SelectedFilter.OffsetStartRegionKey.GetValue)
        StopRegionListItem = RegionList.SingleOrDefault(Function(item As ListItem(Of String)) item.Value = SelectedFilter.OffsetStopRegionKey.GetValue)
    End Sub

    ''' <summary>
    ''' Derives editability and panel visibility from the filter. The first step looks at whether it
    ''' is an exclusion and whether a machine is involved, and the second looks at its source.
    ''' </summary>
    Private Sub UpdateSourceState()
        If SelectedFilter.IsExclusion.GetValue Then
            CenterlineVisibility = Visibility.Collapsed
            OverrideVisibility = Visibility.Collapsed
            CanEdit = True
        Else
            If CurrentMachine Is Nothing Then
                OverrideVisibility = Visibility.Collapsed
                CanEdit = True
                CenterlineVisibility = Visibility.Visible
            Else
                OverrideVisibility = Visibility.Visible
                ' Mirrors the filter's override flag; on a machine filter, editing and the
                ' centerline panel both follow it.
                Override = SelectedFilter.Override.GetValue
                CanEdit = Override
                If Override Then
                    CenterlineVisibility = Visibility.Visible
                Else
                    CenterlineVisibility = Visibility.Collapsed
                End If
            End If
        End If
        ' A full alignment copy shows a read-only table, and partial alignment and custom sources
        ' show an editable one. No source hides every panel. An offset shows the offset panel,
        ' with station and coordinate sections that follow the filter's two flags.
        Select Case SelectedFilter.Source.GetValue
            Case eLocationFilterSource.AlignmentDrawingCopy
                SourceStatus = Languages.Strings.LocationFilterFullLinkHint
                OffsetVisibility = Visibility.Collapsed
                OffsetCoordinatesVisibility = Visibility.Collapsed
                OffsetStationsVisibility = Visibility.Collapsed
                TableVisibility = Visibility.Visible
                TableReadOnly = True
            Case eLocationFilterSource.AlignmentDrawingPortion
                SourceStatus = Languages.Strings.LocationFilterPartialLinkHint
                OffsetVisibility = Visibility.Collapsed
                OffsetCoordinatesVisibility = Visibility.Collapsed
                OffsetStationsVisibility = Visibility.Collapsed
                TableVisibility = Visibility.Visible
                TableReadOnly = False
            Case eLocationFilterSource.Custom
                SourceStatus = Languages.Strings.LocationFilterCustomHint
                OffsetVisibility = Visibility.Collapsed
                OffsetCoordinatesVisibility = Visibility.Collapsed
                OffsetStationsVisibility = Visibility.Collapsed
                TableVisibility = Visibility.Visible
                TableReadOnly = False
            Case eLocationFilterSource.None
                SourceStatus = Languages.Strings.LocationFilterNoneHint
                OffsetVisibility = Visibility.Collapsed
                OffsetCoordinatesVisibility = Visibility.Collapsed
                OffsetStationsVisibility = Visibility.Collapsed
                TableVisibility = Visibility.Collapsed
                TableReadOnly = True
            Case eLocationFilterSource.Offset
                SourceStatus = Languages.Strings.LocationFilterOffsetHint
                OffsetVisibility = Visibility.Visible
                ' The two offset sections are independent, so both, either or neither can be
                ' visible.
                OffsetCoordinatesVisibility = If(SelectedFilter.OffsetUseCoordinates.GetValue, Visibility.Visible, Visibility.Collapsed)
                OffsetStationsVisibility = If(SelectedFilter.OffsetUseStationing.GetValue, Visibility.Visible, Visibility.Collapsed)
                TableVisibility = Visibility.Collapsed
                TableReadOnly = True
        End Select
    End Sub

    ''' <summary>
    ''' Refreshes everything derived from the filter's positions: centerline endpoint text, the
    ''' coordinate table and the map shapes. Ready is cleared so the centerline setters do not parse
    ''' the freshly formatted text and write it back.
    ''' </summary>
    Private Sub UpdatePositions()
        Dim sFormat As String
        Dim oFormatter As NumberFormatInfo = CultureInfo.CurrentCulture.NumberFormat
        ' One decimal for projected units here, against three in UpdateViewModel. So 512345.67
        ' shows as 512345.7, and a later edit parses that rounded text.
        sFormat = If(CurrentProject.DisplaySRS.PrimarySRS.IsGeographic, "f6", "f1")

        Ready = False

        Dim oCoordinates As ScalarResult

        ' Endpoints are stored in the filter's spatial reference and shown in the display one; a
        ' failed conversion leaves the previous text.
        oCoordinates = Utils.ConvertLocation(SelectedFilter.CenterlineStartEasting.GetValue(), SelectedFilter.CenterlineStartNorthing.GetValue(), SelectedFilter.SpatialReference, CurrentProject.DisplaySRS.PrimarySRS)
        If oCoordinates.Result = eConversionResult.Success Then
            CenterlineStartEastingValue = oCoordinates.X.ToString(sFormat, oFormatter)
            CenterlineStartNorthingValue = oCoordinates.Y.ToString(sFormat, oFormatter)
        End If

        oCoordinates = Utils.ConvertLocation(SelectedFilter.CenterlineStopEasting.GetValue(), SelectedFilter.CenterlineStopNorthing.GetValue(), SelectedFilter.SpatialReference, CurrentProject.DisplaySRS.PrimarySRS)
        If oCoordinates.Result = eConversionResult.Success Then
            CenterlineStopEastingValue = oCoordinates.X.ToString(sFormat, oFormatter)
            CenterlineStopNorthingValue = oCoordinates.Y.ToString(sFormat, oFormatter)
        End If

        ' The table is refreshed before the map, and both read the filter's current positions.
        TableVM.Update(SelectedFilter, SelectedFilter.SpatialReference, CurrentProject.DisplaySRS.PrimarySRS)
        CreateMapShapes()
        Ready = True
    End Sub

    ''' <summary>
    ''' Sets both halves of the centerline start at once; note that northing comes first. With Ready
    ''' off, neither setter processes a pair that has one stale half, and the single call at the end
    ''' parses both halves even when the text did not change. On a projected display 5012345.678 is
    ''' formatted and stored as 5012345.7.
    ''' </summary>
    Friend Sub SetCenterlineStart(afNorthing As Double, afEasting As Double)
        Dim sFormat As String = If(CurrentProject.DisplaySRS.PrimarySRS.IsGeographic, "f6", "f1")
        Ready = False
        CenterlineStartNorthingValue = afNorthing.ToString(sFormat, CultureInfo.CurrentCulture)
        CenterlineStartEastingValue = afEasting.ToString(sFormat, CultureInfo.CurrentCulture)
        Ready = True
        ProcessCenterlineStart()
    End Sub

    ''' <summary>
    ''' Same as SetCenterlineStart for the stop endpoint, with northing as the first argument.
    ''' </summary>
    Friend Sub SetCenterlineStop(afNorthing As Double, afEasting As Double)
        Dim sFormat As String = If(CurrentProject.DisplaySRS.PrimarySRS.IsGeographic, "f6", "f1")
        Ready = False
        CenterlineStopNorthingValue = afNorthing.ToString(sFormat, CultureInfo.CurrentCulture)
        CenterlineStopEastingValue = afEasting.ToString(sFormat, CultureInfo.CurrentCulture)
        Ready = True
        ProcessCenterlineStop()
    End Sub

    ''' <summary>
    ''' Parses the centerline start pair and, when both halves are numbers, converts it from the
    ''' display spatial reference to the filter's and stores it in meters. Both fields are checked
    ''' before bailing, so each bad field gets its own error at once. The messages reuse the
    ''' StartNorthingText and StartEastingText captions.
    ''' </summary>
    Private Sub ProcessCenterlineStart()
        Dim dNorthing As Double
        Dim dEasting As Double
        Dim sError As String = String.Format(CultureInfo.CurrentCulture, Languages.Strings.ValidationNumber, StartNorthingText)
        Dim bError As Boolean

        ' Verify we can parse these values. Otherwise add error and bail.
        If Double.TryParse(CenterlineStartNorthingValue, dNorthing) Then
            RemoveError(sError, NameOf(CenterlineStartNorthingValue))
        Else
            bError = True
            AddError(sError, NameOf(CenterlineStartNorthingValue))
        End If
        sError = String.Format(CultureInfo.CurrentCulture, Languages.Strings.ValidationNumber, StartEastingText)
        If Double.TryParse(CenterlineStartEastingValue, dEasting) Then
            RemoveError(sError, NameOf(CenterlineStartEastingValue))
        Else
            bError = True
            AddError(sError, NameOf(CenterlineStartEastingValue))
        End If

        ' Bail if the input is not valid.
        If bError = True Then
            Return
        End If

        ' A filter with no spatial reference yet adopts the display one, so the conversion below
        ' has a target system.
        If SelectedFilter.SpatialReference Is Nothing Then
            SelectedFilter.UpdateSpatialReference(CurrentProject.DisplaySRS.PrimarySRS)
        End If
        Dim oNewLocation As ScalarResult = Utils.ConvertLocation(dEasting, dNorthing, CurrentProject.DisplaySRS.PrimarySRS, SelectedFilter.SpatialReference)
        ' A failed conversion is silent: no error is added and the filter keeps its old endpoint.
        If oNewLocation.Result = eConversionResult.Success Then
            SelectedFilter.BeginUpdate()
            SelectedFilter.CenterlineStartEasting.SetValue(oNewLocation.X, eUnit.Meter)
            SelectedFilter.CenterlineStartNorthing.SetValue(oNewLocation.Y, eUnit.Meter)
            SelectedFilter.EndUpdate()
        End If
    End Sub

    ''' <summary>
    ''' Same steps as ProcessCenterlineStart for the stop endpoint, with messages built from the
    ''' stop captions.
    ''' </summary>
    Private Sub ProcessCenterlineStop()
        Dim dNorthing As Double
        Dim dEasting As Double
        Dim sError As String = String.Format(CultureInfo.CurrentCulture, Languages.Strings.ValidationNumber, StopNorthingText)
        Dim bError As Boolean

        ' Verify we can parse these values. Otherwise add error and bail.
        If Double.TryParse(CenterlineStopNorthingValue, dNorthing) Then
            RemoveError(sError, NameOf(CenterlineStopNorthingValue))
        Else
            bError = True
            AddError(sError, NameOf(CenterlineStopNorthingValue))
        End If
        sError = String.Format(CultureInfo.CurrentCulture, Languages.Strings.ValidationNumber, StopEastingText)
        If Double.TryParse(CenterlineStopEastingValue, dEasting) Then
            RemoveError(sError, NameOf(CenterlineStopEastingValue))
        Else
            bError = True
            AddError(sError, NameOf(CenterlineStopEastingValue))
        End If

        ' Bail if the input is not valid.
        If bError = True Then
            Return
        End If

        If SelectedFilter.SpatialReference Is Nothing Then
            SelectedFilter.UpdateSpatialReference(CurrentProject.DisplaySRS.PrimarySRS)
        End If

        Dim oNewLocation As ScalarResult = Utils.ConvertLocation(dEasting, dNorthing, CurrentProject.DisplaySRS.PrimarySRS, SelectedFilter.SpatialReference)
        If oNewLocation.Result = eConversionResult.Success Then
            SelectedFilter.BeginUpdate()
            SelectedFilter.CenterlineStopEasting.SetValue(oNewLocation.X, eUnit.Meter)
            SelectedFilter.CenterlineStopNorthing.SetValue(oNewLocation.Y, eUnit.Meter)
            SelectedFilter.EndUpdate()
        End If
    End Sub

    ''' <summary>
    ''' Validates the start pair the same way, then hands the numbers to SetLocation as point 0 in
    ''' the display spatial reference without converting them here.
    ''' </summary>
    Private Sub ProcessStartCoordinates()
        Dim dNorthing As Double
        Dim dEasting As Double
        Dim sError As String = String.Format(CultureInfo.CurrentCulture, Languages.Strings.ValidationNumber, StartNorthingText)
        Dim bError As Boolean

        ' Verify we can parse these values. Otherwise add error and bail.
        If Double.TryParse(StartNorthingValue, dNorthing) Then
            RemoveError(sError, NameOf(StartNorthingValue))
        Else
            bError = True
            AddError(sError, NameOf(StartNorthingValue))
        End If
        sError = String.Format(CultureInfo.CurrentCulture, Languages.Strings.ValidationNumber, StartEastingText)
        If Double.TryParse(StartEastingValue, dEasting) Then
            RemoveError(sError, NameOf(StartEastingValue))
        Else
            bError = True
            AddError(sError, NameOf(StartEastingValue))
        End If
        ' Bail if the input is not valid.
        If bError = True Then
            Return
        End If

        SelectedFilter.SetLocation(dEasting, dNorthing, 0, CurrentProject.DisplaySRS.PrimarySRS)
    End Sub

    ''' <summary>
    ''' Same as ProcessStartCoordinates, for point index 1.
    ''' </summary>
    Private Sub ProcessStopCoordinates()
        Dim dNorthing As Double
        Dim dEasting As Double
        Dim sError As String = String.Format(CultureInfo.CurrentCulture, Languages.Strings.ValidationNumber, StopNorthingText)
        Dim bError As Boolean

        ' Verify we can parse these values. Otherwise add error and bail.
        If Double.TryParse(StopNorthingValue, dNorthing) Then
            RemoveError(sError, NameOf(StopNorthingValue))
        Else
            bError = True
            AddError(sError, NameOf(StopNorthingValue))
        End If
        sError = String.Format(CultureInfo.CurrentCulture, Languages.Strings.ValidationNumber, StopEastingText)
        If Double.TryParse(StopEastingValue, dEasting) Then
            RemoveError(sError, NameOf(StopEastingValue))
        Else
            bError = True
            AddError(sError, NameOf(StopEastingValue))
        End If
        ' Bail if the input is not valid.
        If bError = True Then
            Return
        End If

        SelectedFilter.SetLocation(dEasting, dNorthing, 1, CurrentProject.DisplaySRS.PrimarySRS)
    End Sub

    ''' <summary>
    ''' Reloads the view from the filter: text and selections first, then positions, table and map.
    ''' </summary>
    Public Overrides Sub Refresh()
        UpdateViewModel()
        UpdatePositions()
    End Sub

    ''' <summary>
    ''' Detaches the filter and alignment-file handlers the constructor attached.
    ''' </summary>
    Public Overrides Sub Clear()
        If SelectedFilter IsNot Nothing Then
            RemoveHandler SelectedFilter.PropertyChanged, AddressOf Me.SelectedFilter_PropertyChanged
        End If
        If CurrentProject IsNot Nothing Then
            RemoveHandler CurrentProject.AlignmentFiles.CollectionChanged, AddressOf AlignmentFiles_CollectionChanged
        End If
    End Sub

#End Region

#Region "           Methods           "

    ''' <summary>
    ''' Writes the table as tab-separated text, northing before easting, in the current culture, so
    ''' a row of 5012345.7 and 512345.7 becomes those two numbers separated by a tab. The optional
    ''' header uses the table's captions in the same order.
    ''' </summary>
    Private Sub CopyGridToClipboard(abIncludeHeaders As Boolean)
        Dim sb As New StringBuilder
        If abIncludeHeaders Then
            Dim headers As New List(Of String)(2)
            headers.Add(TableVM.NorthingCaption)
            headers.Add(TableVM.EastingCaption)
            sb.AppendLine(String.Join(vbTab, headers.ToArray))
        End If
        For Each coordinate In TableVM.Items
            sb.Append(coordinate.Northing.ToString(CultureInfo.CurrentCulture))
            sb.Append(ControlChars.Tab)
            sb.Append(coordinate.Easting.ToString(CultureInfo.CurrentCulture))
            sb.AppendLine()
        Next
        Try
            ' The second argument keeps the text on the clipboard after the application exits. Any
            ' clipboard failure is swallowed, so a failed copy gives no feedback.
            Clipboard.SetDataObject(sb.ToString, True)
        Catch
            'Quietly eat this error. I've had a handful of crash reports for this that always broke in clipboard mode. Perhaps something odd with certain 
            'versions of Windows that needs to be resolved. We aren't sure so let's clean it up by eating the error for now.
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the filter's points with coordinate rows from the clipboard. The first line must be
    ''' a header naming each column, and later lines are read by those names. Rows lacking a number
    ''' for either X or Y are dropped, and values are taken in the display spatial reference.
    ''' </summary>
    Friend Sub PasteFromClipboard()
        Dim sLine As String
        Dim sItems() As String
        ' Instance of StringReader used to iterate over the text on the clipboard.
        Dim oReader As IO.StringReader = Nothing
        Try
            Dim oItems As List(Of ePasteItem)
            Dim oXValues As New List(Of Double)
            Dim oYValues As New List(Of Double)

            ' Outer update scope; the Finally block closes it.
            SelectedFilter.BeginUpdate()
            oItems = New List(Of ePasteItem)
            ' Text comes from the Windows Forms clipboard, while TablePaste_CanExecute checks the
            ' WPF one.
            oReader = New IO.StringReader(Forms.Clipboard.GetText)

            'Expect the first read to be the coordinate labels.
            sLine = oReader.ReadLine
            ' Empty clipboard text makes this first ReadLine return Nothing. Split then throws
            ' into the silent Catch, and the filter keeps its points.
            sItems = sLine.Split(ControlChars.Tab)
            ' An exact Latitude or Longitude caption, or any caption starting with the Northing or
            ' Easting word in any case, maps to Y or X, and other columns are ignored. If two
            ' columns map to one axis, the later cell wins in each row.
            For Each sItem In sItems
                If sItem = Languages.Strings.Latitude Then
                    oItems.Add(ePasteItem.Y)
                ElseIf sItem = Languages.Strings.Longitude Then
                    oItems.Add(ePasteItem.X)
                ElseIf sItem.StartsWith(Languages.Strings.Northing, StringComparison.CurrentCultureIgnoreCase) Then
                    oItems.Add(ePasteItem.Y)
                ElseIf sItem.StartsWith(Languages.Strings.Easting, StringComparison.CurrentCultureIgnoreCase) Then
                    oItems.Add(ePasteItem.X)
                Else
                    oItems.Add(ePasteItem.Unknown)
                End If
            Next

            Dim dThisX As Double
            Dim dThisY As Double

            'Process the coordinate values.
            ' The invalid vs unparsable distinction may be a bit esoteric but there are certain scenarios
            ' where paste input would probably be unparsable but not invalid. I.e. we shouldn't just delete
            ' the point instead we shouldn't pass a valid coordinate along with a bad coordinate.
            sLine = oReader.ReadLine
            Do Until sLine Is Nothing
                sItems = sLine.Split(ControlChars.Tab)
                ' Split always returns at least one element, so blank lines pass this test but
                ' parse nothing and are dropped below.
                If sItems.Length <> 0 Then
                    dThisX = Double.NaN
                    dThisY = Double.NaN

                    ' Examine each row. Figure out which coordinates comprise the row
                    ' and decide what to do with it.
                    For iItem As Integer = 0 To Math.Min(oItems.Count, sItems.Length) - 1
                        Select Case oItems(iItem)
                            Case ePasteItem.X
                                ' Float with AllowThousands accepts group separators and exponents
                                ' in the current culture, so "1,234.5" reads as 1234.5 under an
                                ' English culture. A failure resets the axis to NaN.
                                If Double.TryParse(sItems(iItem), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, dThisX) = False Then
                                    dThisX = Double.NaN
                                End If
                            Case ePasteItem.Y
                                If Double.TryParse(sItems(iItem), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, dThisY) = False Then
                                    dThisY = Double.NaN
                                End If
                        End Select
                    Next
                    ' A row is kept only when both axes parsed, which keeps the X and Y lists the
                    ' same length.
                    If Not Double.IsNaN(dThisX) Then
                        If Not Double.IsNaN(dThisY) Then
                            oXValues.Add(dThisX)
                            oYValues.Add(dThisY)
                        End If
                    End If
                End If
                sLine = oReader.ReadLine
            Loop

            'Applies the coordinates via a BeginUpdate/EndUpdate scope.
            If oXValues.Count > 0 Then
                SelectedFilter.BeginUpdate()
                SelectedFilter.RemoveAll()
                For iItem As Integer = 0 To oXValues.Count - 1
                    ' Each point goes in at index iItem - 1, so the first call passes -1. The loop
                    ' stops at the first insertion the filter rejects and keeps the points already
                    ' inserted.
                    If SelectedFilter.InsertLocation(iItem - 1, oXValues(iItem), oYValues(iItem), CurrentProject.DisplaySRS.PrimarySRS) = False Then
                        Exit For
                    End If
                Next
                SelectedFilter.EndUpdate()
            End If
        Catch
            'quietly eat the exception
        Finally
            oReader?.Dispose()
            ' Closes the outer BeginUpdate opened at the top; the inner scope around the
            ' replacement is closed above.
            SelectedFilter.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the map overlay. It draws centerline markers, the operation's inclusion area behind
    ''' an exclusion, the filter's own area, and draggable vertices for editable sources. Positions
    ''' are converted to Web Mercator when the display system matches it and to GRS80 otherwise.
    ''' </summary>
    Friend Sub CreateMapShapes()
        Dim oMap As SpatialReferenceSystem
        Dim oCoordinates As ScalarResult
        Dim oArrayCoordinates As ArrayResult
        Dim oPoly As PolygonVM
        Dim oPoint As MapPoint
        Dim oLF As LocationFilter = Nothing


        ' Both item lists are emptied first, so each call fully replaces the earlier shapes.
        MapVM.DynamicItems.Clear()
        MapVM.StaticItems.Clear()
        If CurrentProject.DisplaySRS.PrimarySRS.Matches(KnownSpatialReferences.WebMercator, False) Then
            oMap = KnownSpatialReferences.WebMercator
        Else
            oMap = KnownSpatialReferences.GRS80
        End If
        Dim start As MapImage
        ' A zero easting or northing counts as no endpoint, so an endpoint of (0, 4500000) draws
        ' no marker.
        If SelectedFilter.CenterlineStartEasting.GetValue <> 0.0 AndAlso SelectedFilter.CenterlineStartNorthing.GetValue <> 0.0 Then
            oCoordinates = Projection.ScalarConversion(SelectedFilter.CenterlineStartEasting.GetValue, SelectedFilter.CenterlineStartNorthing.GetValue, SelectedFilter.SpatialReference, oMap)
            If oCoordinates.Result = eConversionResult.Success Then
                start = New MapImage()
                start.Image = New Media.Imaging.BitmapImage(WpfResources.CreateResourceURI("Start_16.png"))
                start.HorizontalAlignment = HorizontalAlignment.Right
                ' Location takes latitude then longitude, hence Y before X.
                start.Location = New Location(oCoordinates.Y, oCoordinates.X)
                MapVM.StaticItems.Add(start)
            End If
        End If

        If SelectedFilter.CenterlineStopEasting.GetValue <> 0.0 AndAlso SelectedFilter.CenterlineStopNorthing.GetValue <> 0.0 Then
            oCoordinates = Projection.ScalarConversion(SelectedFilter.CenterlineStopEasting.GetValue, SelectedFilter.CenterlineStopNorthing.GetValue, SelectedFilter.SpatialReference, oMap)
            If oCoordinates.Result = eConversionResult.Success Then
                start = New MapImage()
                start.Image = New Media.Imaging.BitmapImage(WpfResources.CreateResourceURI("Stop_16.png"))
                start.HorizontalAlignment = HorizontalAlignment.Right
                start.Location = New Location(oCoordinates.Y, oCoordinates.X)
                MapVM.StaticItems.Add(start)
            End If
        End If

        ' A filter without a source draws only the centerline markers.
        If SelectedFilter.Source.GetValue <> eLocationFilterSource.None Then
            ' For an exclusion with an operation key, that operation's inclusion area is drawn for
            ' context. The machine's inclusion is used only when it overrides; otherwise the
            ' project's is used.
            If SelectedFilter.IsExclusion.GetValue AndAlso Not String.IsNullOrEmpty(OperationFilterKey) Then

                If CurrentMachine IsNot Nothing Then
                    ' OperationFilters is indexed directly by the key, so the key is expected to
                    ' exist in the library.
                    oLF = CurrentMachine.FilterLibrary.OperationFilters(OperationFilterKey).LocationFilters.Inclusion()
                    If oLF.Override.GetValue = False Then
                        oLF = Nothing
                    End If
                End If
                If oLF Is Nothing Then
                    oLF = CurrentProject.FilterLibrary.OperationFilters(OperationFilterKey).LocationFilters.Inclusion()
                End If
            End If
            If oLF IsNot Nothing Then
                oArrayCoordinates = Projection.ArrayConversion(oLF.ActualEastings.GetValues, oLF.ActualNorthings.GetValues, oLF.SpatialReference, oMap)

                If oArrayCoordinates.Result = eConversionResult.Success Then
                    oPoly = New PolygonVM(WpfUtils.CreateMapLocations(oArrayCoordinates.X, oArrayCoordinates.Y))
                    oPoly.ShapeFill = InclusionStyle
                    MapVM.StaticItems.Add(oPoly)
                End If
            End If

            ' The filter's own actual outline is added after the context area: orange-red for
            ' exclusions, blue for inclusions.
            oArrayCoordinates = Projection.ArrayConversion(SelectedFilter.ActualEastings.GetValues, SelectedFilter.ActualNorthings.GetValues, SelectedFilter.SpatialReference, oMap)

            If oArrayCoordinates.Result = eConversionResult.Success Then
                oPoly = New PolygonVM(WpfUtils.CreateMapLocations(oArrayCoordinates.X, oArrayCoordinates.Y))
                If SelectedFilter.IsExclusion.GetValue Then
                    oPoly.ShapeFill = ExclusionStyle
                Else
                    oPoly.ShapeFill = InclusionStyle
                End If
                MapVM.StaticItems.Add(oPoly)
            End If

            ' Only partial alignment and custom sources get editable vertices, placed at the
            ' definition points. Each MapPoint carries its index so that a drag updates the
            ' matching point.
            If SelectedFilter.Source.GetValue = eLocationFilterSource.AlignmentDrawingPortion OrElse SelectedFilter.Source.GetValue = eLocationFilterSource.Custom Then
                ' Add the vertices as editable points
                oArrayCoordinates = Projection.ArrayConversion(SelectedFilter.DefinitionEastings.GetValues, SelectedFilter.DefinitionNorthings.GetValues, SelectedFilter.SpatialReference, oMap)
                If oArrayCoordinates.Result = eConversionResult.Success Then
                    For iIndex As Integer = 0 To oArrayCoordinates.X.Length - 1
                        oPoint = New MapPoint(iIndex, New Location(oArrayCoordinates.Y(iIndex), oArrayCoordinates.X(iIndex)))
                        ' MapPoint_PropertyChanged writes a moved point back through its
                        ' DataIndex.
                        AddHandler oPoint.PropertyChanged, AddressOf MapPoint_PropertyChanged
                        MapVM.DynamicItems.Add(oPoint)
                    Next
                End If
            End If
        End If
    End Sub

#End Region

#Region "           EventHandlers           "

    ''' <summary>
    ''' Only removals are handled here; newly added files appear after the next Refresh, when
    ''' LoadAlignmentFiles reconciles the list.
    ''' </summary>
    Private Sub AlignmentFiles_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If e.Action = NotifyCollectionChangedAction.Remove Then
            LoadAlignmentFiles()
        End If
    End Sub

    ''' <summary>
    ''' Routes filter change notifications by property name. The tests are substring matches taken
    ''' in order, so a name matching several branches is handled only by the first, and Name and
    ''' IsValid changes are ignored.
    ''' </summary>
    Private Sub SelectedFilter_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Dim ofilter As LocationFilter = CType(sender, LocationFilter)
        If e.PropertyName = ofilter.Name.Name Then

        ElseIf e.PropertyName = "IsValid" Then

        ElseIf e.PropertyName.Contains(ofilter.Source.Name) Then
            ' A source change refreshes panel state, recomputes the actual positions against the
            ' project's alignments, then redraws.
            UpdateSourceState()
            SelectedFilter.CalculatePositions(CurrentProject.AlignmentFiles)
            UpdatePositions()
        ElseIf e.PropertyName.Contains(ofilter.StationAlignmentFileKey.Name) Then
            ' A new file or alignment key rebuilds the dependent list before positions are
            ' recomputed and redrawn.
            LoadAlignments()
            SelectedFilter.CalculatePositions(CurrentProject.AlignmentFiles)
            UpdatePositions()
        ElseIf e.PropertyName.Contains(ofilter.StationAlignmentKey.Name) Then
            LoadRegions()
            SelectedFilter.CalculatePositions(CurrentProject.AlignmentFiles)
            UpdatePositions()
        ElseIf e.PropertyName.Contains(ofilter.ActualEastings.Name) AndAlso e.PropertyName.Contains(ofilter.ActualNorthings.Name) Then
            UpdatePositions()
        ElseIf e.PropertyName.Contains(ofilter.DefinitionEastings.Name) AndAlso e.PropertyName.Contains(ofilter.DefinitionNorthings.Name) Then
            ' Definition edits only recompute positions; this branch does no redraw.
            SelectedFilter.CalculatePositions(CurrentProject.AlignmentFiles)
        ElseIf e.PropertyName.Contains("Override") Then
            ' An override change can enable editing and the centerline panel and can switch the
            ' station selections to the filter's keys, so all three refreshes run.
            UpdateSourceState()
            UpdateStationSelections()
            UpdatePositions()
        ElseIf e.PropertyName.Contains("CenterlineStart") OrElse e.PropertyName.Contains("CenterlineStop") Then
            UpdatePositions()
        Else
            ' Any other change recomputes the positions against the project's alignment files.
            SelectedFilter.CalculatePositions(CurrentProject.AlignmentFiles)
        End If
    End Sub

    ''' <summary>
    ''' Ignores updates while the point is being dragged and writes once it stops, as longitude and
    ''' latitude in the map's own system at the point's index.
    ''' </summary>
    Private Sub MapPoint_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Dim oPoint As MapPoint = CType(sender, MapPoint)
        If oPoint.IsMoving = False Then
            SelectedFilter.SetLocation(oPoint.Location.Longitude, oPoint.Location.Latitude, oPoint.DataIndex, MapVM.MapSRS)
        End If
    End Sub

    ''' <summary>
    ''' A table row edit is written back at the row's position in the table, in the display spatial
    ''' reference; senders that are not CoordinateVM are ignored.
    ''' </summary>
    Private Sub Coordinate_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim oCoordinate As CoordinateVM = TryCast(sender, CoordinateVM)
        If oCoordinate IsNot Nothing Then
            Dim oItem As Integer = TableVM.Items.IndexOf(oCoordinate)
            SelectedFilter.SetLocation(oCoordinate.Easting, oCoordinate.Northing, oItem, CurrentProject.DisplaySRS.PrimarySRS)
        End If
    End Sub

#End Region

#Region " Nested Types "

    ''' <summary>
    ''' Column roles read from the paste header; Unknown columns are skipped when rows are parsed.
    ''' </summary>
    Private Enum ePasteItem
        Unknown = -1
        X = 1
        Y = 2
    End Enum

#End Region

End Class
