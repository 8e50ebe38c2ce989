' Combines the point records of several machine data files into one view that indexes them by
' time, by location then time, and by pass count. It also computes derived arrays such as pass
' counts, percent changes between passes, path length and air voids, and applies filters to
' produce narrower derived views. A root view is built from the files and holds the unfiltered
' indexes and the reprojected coordinates; a derived view keeps a BaseView reference and falls
' back to it for any index or data array it does not hold itself. Every point index refers to the
' files concatenated in collection order, so a file's first point index is the sum of the earlier
' files' Timestamp lengths. Data lookups check this view's Calculations dictionary first, then the
' base chain, then the source files, and every public or friend constructor except the protected
' one ends in Process.
Imports System.IO
Imports System.Collections.ObjectModel
Imports LORDATIX
Imports LORDATIX.GeoFramework
Imports LORDATIX.Collections
Imports LORDATIX.Units
Imports LORDATIX.Arrays
Imports LORDATIX.Utility
Imports LORDATIX.Geometry
Imports LORDATIX.Properties

Imports Norrilia.Readers

Public Class MachineDataView
    Implements IDisposable

#Region "Constructors"

    ''' <summary>
    ''' Create a new instance of a DataView from a combined collection of data files
    ''' </summary>
    ''' <remarks>
    ''' aoFiles must be sorted by <see cref="DataFile.StartDateTime"/>.
    ''' </remarks>
    Friend Sub New(ByVal aoFiles As ProcessedFileCollection, _
            ByVal aImportedFiles As ImportedFileCollection, _
            ByVal aFileLUT As DynamicTable)

        ' The root needs at least one file because coverage type, machine category, footprint and
        ' the starting spatial reference are all read from the first file.
        If aoFiles Is Nothing Then Throw New ArgumentNullException("aoFiles")
        If aoFiles.Count = 0 Then Throw New ArgumentException("aoFiles must not be empty.", "aoFiles")

        'Set input and class-level references
        _Inputs = New FilterInputs(aImportedFiles, aFileLUT)
        ' Each index array is backed by storage under Workspace.TempPath. Only this constructor
        ' creates TimeSort, IndexLocationTime, LocationTimeIndexMapped and the row-ID storage, so
        ' derived views always reach those through BaseView.
        _IndexMapped = New TGInt32Array(Workspace.TempPath)
        _TimeSort = New TGInt32Array(Workspace.TempPath)
        _IndexLocationTime = New TGInt32Array(Workspace.TempPath)
        _LocationTimeIndexMapped = New TGInt32Array(Workspace.TempPath)
        RowIdStorage = New TGInt32Array(Workspace.TempPath)
        _SourceFiles = aoFiles

        _CombinedGroup = New CombinedFilterGroup
        ' Coverage type, category and footprint come from the first file alone, while
        ' MaxSensorCount is the largest value over all files.
        _CoverageType = SourceFiles.First.CoverageType.GetValue
        _MachineCategory = SourceFiles.First.MachineCategory.GetValue
        _MaxSensorCount = SourceFiles.Max(Function(item) item.MaxSensorCount.GetValue)
        _FootprintMeters = Utils.GetMeshSize(SourceFiles.First)

        'First generate unfiltered data
        _SpatialReference = FindMostCommonSRS(SourceFiles)
        ' CreateUnfilteredIndexes runs before InitializeCoordinates because it sets
        ' UnfilteredRowCount, which sizes the row coordinate arrays. Since no coordinates are in
        ' Calculations yet at that point, its location grouping reads each file's own coordinates.
        ' After both steps, Process runs over every point with full calculations.
        CreateUnfilteredIndexes()
        InitializeCoordinates(SourceFiles)

        'Process the data
        Process(Nothing, False)

    End Sub

    ''' <summary>
    ''' Initialize a view level
    ''' </summary>
    ''' <remarks>At this point, the datasources have not been populated, only unfiltered indexes</remarks>
    Protected Sub New(ByVal aoView As MachineDataView, ByVal aiViewType As eCoverageType)

        ' Builds a view that shares the base's files, spatial reference, footprint and category
        ' but runs no filtering. Its IndexMapped, row IDs and location-time arrays stay unset, so
        ' lookups for them pass to the base. DeepCopy is the caller and fills IndexSorted
        ' afterwards.
        If aoView Is Nothing Then Throw New ArgumentNullException("aoView")
        ' None is the undefined coverage type.
        If aiViewType = eCoverageType.None Then Throw New ArgumentException("aiViewType undefined.")

        _Inputs = aoView.Inputs.ShallowCopy
        _CoverageType = aiViewType
        _BaseView = aoView
        _SourceFiles = aoView.SourceFiles
        ' The view works on a DeepCopy of the base's filter group, so filter changes made through
        ' this view act on that copy.
        _CombinedGroup = aoView.CombinedGroup.DeepCopy
        _MachineCategory = aoView.MachineCategory
        _SpatialReference = aoView.SpatialReference
        _FootprintMeters = aoView.FootprintMeters
        _MaxSensorCount = SourceFiles.Max(Function(item) item.MaxSensorCount.GetValue)

    End Sub

    Public Sub New(ByVal aoView As MachineDataView, _
                   ByVal aoFilters As CombinedFilterGroup, _
                   ByVal abFilterOnly As Boolean)

        ' Creates a filtered view on top of aoView: the inherited filter group is merged with
        ' aoFilters, and Process then narrows the base view's current matches.
        If aoView Is Nothing Then Throw New ArgumentNullException("aoView")
        If aoFilters Is Nothing Then Throw New ArgumentNullException("aoFilters")

        _Inputs = aoView.Inputs.ShallowCopy
        _IndexMapped = New TGInt32Array(Workspace.TempPath)
        _SourceFiles = aoView.SourceFiles
        _CoverageType = aoView.CoverageType
        _MachineCategory = aoView.MachineCategory
        _BaseView = aoView
        _SpatialReference = aoView.SpatialReference
        _FootprintMeters = aoView.FootprintMeters
        _MaxSensorCount = SourceFiles.Max(Function(item) item.MaxSensorCount.GetValue)
        _CombinedGroup = aoView.CombinedGroup.DeepCopy

        'Set the operation filters
        If aoFilters.OperationFilters.Count > 0 Then
            ' Passed operation filters replace the inherited ones only when at least one is given;
            ' an empty set keeps the base view's operation filters.
            CombinedGroup.OperationFilters.Clear()
            For Each loOperation As CombinedOperationFilter In aoFilters.OperationFilters
                CombinedGroup.OperationFilters.Add(loOperation)
            Next

        End If

        'Set the shared data filters
        For Each loFilter In aoFilters.DataFilter.ApplicableItems.Where(Function(aoItem) aoItem.IsConfigured)
            ' Each configured filter's settings are copied into every operation filter that has a
            ' parameter for its variable. Only if none does are they copied into the shared
            ' filter's parameter. Only if that is missing too is the passed filter object itself
            ' added to the shared group.
            Dim lbAssigned As Boolean = False

            'Check all operation filters in a combined group first
            For Each loOperation As CombinedOperationFilter In CombinedGroup.OperationFilters
                Dim loParam As FilterBase = loOperation.DataFilter.Parameter(loFilter.Variable.GetValue)
                If loParam IsNot Nothing Then
                    loFilter.CopyTo(loParam, True)
                    lbAssigned = True

                End If

            Next

            'If param hasn't been assigned in shared filters, set it in the shared filters
            If Not lbAssigned Then
                Dim loParam As FilterBase = CombinedGroup.DataFilter.Parameter(loFilter.Variable.GetValue)
                If loParam IsNot Nothing Then
                    loFilter.CopyTo(loParam, True)
                    lbAssigned = True

                End If

            End If

            'Else, add the filter to the group
            If Not lbAssigned Then CombinedGroup.DataFilter.Add(loFilter.Variable.GetValue, loFilter)

        Next

        'Set the shared distance filters
        CombinedGroup.DistanceFilters.Clear()

        ' Distance filters are always replaced: the inherited ones are cleared above, and each
        ' passed filter is copied into a new DistanceFilter.
        For Each loFilter In aoFilters.DistanceFilters
            Dim loSharedFilter As New DistanceFilter
            loFilter.CopyTo(loSharedFilter, True)
            CombinedGroup.DistanceFilters.Add(loSharedFilter)

        Next

        ' Filtering starts from the base view's own sorted index, so a derived view can only
        ' narrow the base's result. abFilterOnly lets Process skip the calculations.
        Dim aoMatches As FixedList(Of Integer) = New FixedList(Of Integer)(CType(BaseView.GetIndex(DataViewIndex.Filtered), ICollection(Of Integer)))

        'Process this filtered view
        Process(aoMatches, abFilterOnly)

    End Sub

#End Region

#Region "IDisposable"

    Private disposedValue As Boolean

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub

    ''' <summary>
    ''' Disposes every calculated array and then the index arrays. The null-conditional calls cover
    ''' derived views, which never create row IDs, TimeSort or the location-time arrays. IndexSorted
    ''' is disposed in every view because each view creates its own. disposedValue is set even when
    ''' disposing is False, so a later call does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                For Each loProperty As ArrayPropertyBase In Calculations.Values
                    loProperty.Dispose()
                Next
                Calculations.Clear()

                RowIdStorage?.Dispose()
                TimeSort?.Dispose()
                IndexLocationTime?.Dispose()
                IndexSorted?.Dispose()
                IndexMapped?.Dispose()
                LocationTimeIndexMapped?.Dispose()

            End If

        End If
        disposedValue = True

    End Sub

#End Region

#Region "Initialization"

    ''' <summary>
    ''' Load the coordinates of all files, converted to the spatial reference of the view
    ''' </summary>
    Private Sub InitializeCoordinates(ByVal aFiles As IEnumerable(Of DataFile))
        Dim loCoordinates As TGDoubleArray
        Dim loData As ArrayPropertyBase
        Dim liLength As Integer
        Dim liCopyIndex As Integer
        Dim liEndIndex As Integer

        'Row coordinates
        If UnfilteredRowCount > 0 Then
            ' Row coordinates are concatenated file by file at a running offset that advances by
            ' each file's RowCoordinateX length. CreateUnfilteredIndexes adds the same offset to
            ' row IDs, so a combined row ID indexes these arrays directly. Files with no row
            ' coordinates add nothing.
            Dim laEasting As Double() = New Double(UnfilteredRowCount - 1) {}
            Dim laNorthing As Double() = New Double(UnfilteredRowCount - 1) {}

            For Each loFile In aFiles
                loData = loFile.DataSource(eDataSource.RowCoordinateX)
                liLength = loData.Length

                If liLength <> 0 Then
                    Using loStream = loData.OpenReadStream
                        CopyFrom(loStream, CInt(loStream.Length), laEasting, liCopyIndex)
                    End Using

                    loData = loFile.DataSource(eDataSource.RowCoordinateY)
                    Using loStream = loData.OpenReadStream
                        CopyFrom(loStream, CInt(loStream.Length), laNorthing, liCopyIndex)
                    End Using

                    ' Only the slice just copied is reprojected, from liCopyIndex to liCopyIndex +
                    ' liLength - 1. For example, a second file of 40 rows starting at offset 60
                    ' converts entries 60 to 99. A failed conversion aborts construction.
                    If Not loFile.SpatialReference.Equals(SpatialReference) Then
                        liEndIndex = liCopyIndex + liLength - 1
                        If Not Projection.ConvertArray(loFile.SpatialReference, SpatialReference, liCopyIndex, liEndIndex, laEasting, laNorthing) Then
                            Throw New InvalidOperationException()
                        End If

                    End If

                    liCopyIndex += liLength

                End If

            Next

            ' Storing the arrays in Calculations makes every later GetData call for these sources
            ' return the reprojected values instead of the files' own coordinates.
            loCoordinates = New TGDoubleArray(Workspace.TempPath)
            loCoordinates.SetUnit(eUnit.MeterDistance, False)
            loCoordinates.SetValues(laEasting)
            Calculations.Add(eDataSource.RowCoordinateX, loCoordinates)

            loCoordinates = New TGDoubleArray(Workspace.TempPath)
            loCoordinates.SetUnit(eUnit.MeterDistance, False)
            loCoordinates.SetValues(laNorthing)
            Calculations.Add(eDataSource.RowCoordinateY, loCoordinates)

        End If

        'Point coordinates
        Dim liPointCopyIndex As Integer

        If UnfilteredDataCount > 0 Then
            ' Point coordinates follow the same pattern, offset by each file's CoordinateX length
            ' and reprojected per slice. They then replace the file values for CoordinateX and
            ' CoordinateY through Calculations.
            Dim laPointEasting As Double() = New Double(UnfilteredDataCount - 1) {}
            Dim laPointNorthing As Double() = New Double(UnfilteredDataCount - 1) {}

            For Each loFile In aFiles
                loData = loFile.DataSource(eDataSource.CoordinateX)
                Dim liPointLength As Integer = loData.Length

                If liPointLength <> 0 Then
                    Using loStream = loData.OpenReadStream
                        CopyFrom(loStream, CInt(loStream.Length), laPointEasting, liPointCopyIndex)
                    End Using

                    loData = loFile.DataSource(eDataSource.CoordinateY)
                    Using loStream = loData.OpenReadStream
                        CopyFrom(loStream, CInt(loStream.Length), laPointNorthing, liPointCopyIndex)
                    End Using

                    If Not loFile.SpatialReference.Equals(SpatialReference) Then
                        Dim liPointEndIndex As Integer = liPointCopyIndex + liPointLength - 1
                        If Not Projection.ConvertArray(loFile.SpatialReference, SpatialReference, liPointCopyIndex, liPointEndIndex, laPointEasting, laPointNorthing) Then
                            Throw New InvalidOperationException()
                        End If

                    End If

                    liPointCopyIndex += liPointLength

                End If

            Next

            loCoordinates = New TGDoubleArray(Workspace.TempPath)
            loCoordinates.SetUnit(eUnit.MeterDistance, False)
            loCoordinates.SetValues(laPointEasting)
            Calculations.Add(eDataSource.CoordinateX, loCoordinates)

            loCoordinates = New TGDoubleArray(Workspace.TempPath)
            loCoordinates.SetUnit(eUnit.MeterDistance, False)
            loCoordinates.SetValues(laPointNorthing)
            Calculations.Add(eDataSource.CoordinateY, loCoordinates)

        End If

    End Sub

#End Region

#Region "Properties"

    Friend ReadOnly Property Inputs As FilterInputs

    Private ReadOnly Property SourceFiles As ProcessedFileCollection

    Friend ReadOnly Property SpatialReference As SpatialReferenceSystem

    Public ReadOnly Property CombinedGroup As CombinedFilterGroup

    ''' <summary>
    ''' Holds the arrays this view computed or reprojected, keyed by data source. GetData,
    ''' GetDataSingle and HasData look here before the base view or the files, and Dispose releases
    ''' them. Dictionary.Add throws on an existing key, so each calculation adds its key only once
    ''' per view.
    ''' </summary>
    Protected ReadOnly Property Calculations As New Dictionary(Of eDataSource, ArrayPropertyBase)

    ''' <summary>
    ''' Each instance gets its own key. BaseViewKey walks up the chain and returns the root's key.
    ''' </summary>
    Friend ReadOnly Property Key As String = ReaderUtils.CreateKey

    Public ReadOnly Property CoverageType As eCoverageType

    Public ReadOnly Property MachineCategory As eMachineCategory

    ''' <summary>
    ''' Nothing only for the root. Every lookup this view cannot answer itself walks up through it.
    ''' </summary>
    Protected ReadOnly Property BaseView As MachineDataView

    Private mUnfilteredDataCount As Integer

    ''' <summary>
    ''' The total is computed once as the sum of all files' Timestamp lengths and then cached. A
    ''' total of zero is indistinguishable from not computed, so an empty collection is summed again
    ''' on every read.
    ''' </summary>
    Private ReadOnly Property UnfilteredDataCount As Integer
        Get
            'Return the number of point elevation measurements in the collection of data files
            If mUnfilteredDataCount = 0 Then mUnfilteredDataCount = SourceFiles.Sum(Function(item) item.Timestamp.Length)
            Return mUnfilteredDataCount

        End Get
    End Property

    Private mUnfilteredRowCount As Integer

    ''' <summary>
    ''' Only the root stores a row count; derived views always read it through the base chain. It
    ''' stays zero unless the machine category produces row IDs.
    ''' </summary>
    Private Property UnfilteredRowCount As Integer
        Get
            If BaseView Is Nothing Then
                Return mUnfilteredRowCount

            Else
                Return BaseView.UnfilteredRowCount

            End If
        End Get
        Set(value As Integer)
            mUnfilteredRowCount = value
        End Set
    End Property

    ''' <summary>
    ''' The index into the data sources, sorted in index order
    ''' </summary>
    Protected ReadOnly Property IndexSorted As New TGInt32Array(Workspace.TempPath)
    ''' <summary>
    ''' The inverse of <see cref="IndexSorted"></see>.  Pass this through <see cref="IndexSorted"></see> to get the full index.
    ''' </summary>
    ''' <remarks>IndexSorted(IndexMapped(x)) = x</remarks>
    Protected ReadOnly Property IndexMapped As TGInt32Array

    ''' <summary>
    ''' The inverse of <see cref="IndexLocationTime"></see>.  Pass this through <see cref="IndexLocationTime"></see> to get the full index.
    ''' </summary>
    Private ReadOnly Property LocationTimeIndexMapped As TGInt32Array

    ''' <summary>
    ''' Both are root-only. IndexLocationTime orders all points by easting, northing, then time;
    ''' TimeSort orders them by time, with the point index breaking ties.
    ''' </summary>
    Private ReadOnly Property IndexLocationTime As TGInt32Array
    Private ReadOnly Property TimeSort As TGInt32Array

    Private ReadOnly RowIdStorage As TGInt32Array
    ''' <summary>
    ''' Falls back to the base view when this view has no storage of its own, which is true for
    ''' every view except the root.
    ''' </summary>
    Friend ReadOnly Property RowIDs As TGInt32Array
        Get
            If RowIdStorage Is Nothing Then
                Return BaseView.RowIDs

            Else
                Return RowIdStorage

            End If
        End Get
    End Property

    Friend ReadOnly Property BaseViewKey As String
        Get
            If BaseView Is Nothing Then
                Return Key
            Else
                Return BaseView.BaseViewKey
            End If
        End Get
    End Property

    ''' <summary>
    ''' The number of points in this view, taken from the length of its sorted index.
    ''' </summary>
    Public ReadOnly Property DataLength As Integer
        Get
            Return IndexSorted.Length
        End Get
    End Property

    Private mMaxPass As Integer

    ''' <summary>
    ''' The highest pass count at any location. It is set by CountPasses, by filter-only processing
    ''' and by DeepCopy, and it cannot exceed 20 because pass counting stops there.
    ''' </summary>
    Public Property MaxPass As Integer
        Get
            Return mMaxPass
        End Get
        Protected Set(value As Integer)
            mMaxPass = value
        End Set
    End Property

    Public ReadOnly Property MaxSensorCount As Integer

    ''' <summary>
    ''' The meters spacing between the center of adjacent estimates
    ''' </summary>
    Friend ReadOnly Property FootprintMeters As Drawing.SizeF

    ''' <summary>
    ''' Point indexes of the earliest and latest timestamps among the view's matches, set at the end
    ''' of Process.
    ''' </summary>
    Friend ReadOnly Property EarliestIndex As New ReadOnlyValueProperty(Of Integer)

    Friend ReadOnly Property LatestIndex As New ReadOnlyValueProperty(Of Integer)

#End Region

#Region " Data Access "

#Region "Unfiltered Data Access"

    ''' <summary>
    ''' Create a set of indexes into the unfiltered data set.
    ''' </summary>
    ''' <remarks>
    ''' Normally unfiltered data should be accessed by a filtered index
    ''' obtained from one of the GetIndex functions.
    ''' </remarks>
    Private Sub CreateUnfilteredIndexes()

        'Locate passes to identify machine data points in the same location
        Dim lxTickData As Int64() = GetDataDateTimeTicks()

        'Create an index sorted by time
        Dim laIndexSorted As Integer() = CreateSequentialArrayInt32(0, lxTickData.Length)
        ' Sorting by ticks, with the point index as tie-breaker, gives a fully determined order
        ' even though Array.Sort is not stable. For example, points 4 and 9 with equal ticks
        ' always come out as 4 then 9.
        Array.Sort(laIndexSorted, _
                   Function(a As Int32, b As Int32) As Int32
                       If lxTickData(a) < lxTickData(b) Then
                           Return -1
                       ElseIf lxTickData(a) > lxTickData(b) Then
                           Return 1
                       ElseIf a < b Then
                           Return -1
                       ElseIf a > b Then
                           Return 1
                       Else
                           Return 0
                       End If
                   End Function)
        ' Kept for later ranking: GetTimeSort and Process both turn this order into a time rank
        ' per point.
        TimeSort.SetValues(laIndexSorted)

        'Process coverages
        Dim laIndexMapped As Integer() = New Integer(UnfilteredDataCount - 1) {}
        ' Row IDs serve the compactor's path length and the multi-sensor paver's rows (stops,
        ' cold edges, transverse semivariograms, sublot endpoints).
        If MachineCategory = eMachineCategory.Compactor OrElse MachineCategory = eMachineCategory.MultiSensor Then
            ' Each file's raw row IDs are offset by the total RowCoordinateX length of the earlier
            ' files, so IDs stay unique across files. If the first file has 50 row coordinates, a
            ' raw ID of 3 in the second file becomes 53. Points are walked in file order, one per
            ' Timestamp entry.
            Dim laRawRowId As Int32() = GetDataInt32(eDataSource.RowId)
            Dim laRowId As Integer() = New Integer(laIndexSorted.Length - 1) {}
            Dim liRowOffset As Integer = 0
            Dim liMaxValue As Integer = 0
            Dim liDataIndex As Integer = 0

            For Each loFile As DataFile In SourceFiles
                For liIndex = 0 To loFile.Timestamp.UpperBound
                    laRowId(liDataIndex) = liRowOffset + laRawRowId(liDataIndex)
                    If liMaxValue < laRowId(liDataIndex) Then liMaxValue = laRowId(liDataIndex)
                    liDataIndex += 1

                Next

                liRowOffset += loFile.DataSource(eDataSource.RowCoordinateX).Length

            Next

            RowIDs.SetValues(laRowId)
            ' The row count is the highest combined ID + 1. Only row machines set it, and
            ' InitializeCoordinates sizes the row arrays from it.
            UnfilteredRowCount = liMaxValue + 1

        End If


        'For coverage cases, group points at the same location together
        If CoverageType = eCoverageType.ExistingDataCoverage Then

            Dim locX As Double()
            Dim locY As Double()

            ' These are the files' own coordinates, concatenated in file order, because
            ' InitializeCoordinates has not yet put reprojected values into Calculations.
            With GetLocations()
                locX = .X
                locY = .Y
            End With


            For liIndex = 0 To laIndexSorted.Length - 1
                laIndexSorted(liIndex) = liIndex

            Next

            ' Points are grouped by exact easting and northing, ordered by time within each
            ' location. There is no index tie-breaker, so points that share all three keys may
            ' come out in either order.
            Array.Sort(laIndexSorted, _
              Function(a As Integer, b As Integer) As Integer
                  If locX(a) < locX(b) Then
                      Return -1

                  ElseIf locX(a) > locX(b) Then
                      Return 1

                  ElseIf locY(a) < locY(b) Then
                      Return -1

                  ElseIf locY(a) > locY(b) Then
                      Return 1

                  ElseIf lxTickData(a) < lxTickData(b) Then
                      Return -1

                  ElseIf lxTickData(a) > lxTickData(b) Then
                      Return 1

                  Else
                      Return 0

                  End If
              End Function)

            Me.IndexLocationTime.SetValues(laIndexSorted)

            ' laIndexMapped becomes the inverse of the location-time order: each point's position
            ' in that order, which GetLocationTimeIndexMap uses to sort subsets.
            For i = 0 To laIndexSorted.Length - 1
                laIndexMapped(laIndexSorted(i)) = i

            Next

            Me.LocationTimeIndexMapped.SetValues(laIndexMapped)

            ' Counting over the full location-time order also stores PassCount in Calculations and
            ' sets MaxPass. laIndexMapped is then reused to hold each point's rank in time order.
            Dim lxPassCount As Integer() = CountPasses(laIndexSorted, locX, locY)
            laIndexSorted = TimeSort.GetValues

            For i = 0 To laIndexSorted.Length - 1
                laIndexMapped(laIndexSorted(i)) = i
            Next

            'Reset the index sort
            For i = 0 To laIndexSorted.Length - 1
                laIndexSorted(i) = i
            Next

            ' Each point gets a composite key of pass count times 100000000 plus its time rank, so
            ' sorting orders by pass first and time second; pass 2 at time rank 5 gives 200000005.
            ' Pass counts stop at 20, so with fewer than 100000000 points the largest key stays
            ' below Int32.MaxValue. Larger sets switch to Int64 keys with a 10000000000
            ' multiplier.
            If lxPassCount.Length < 100000000 Then
                For i = 0 To lxPassCount.Length - 1
                    lxPassCount(i) = (100000000 * lxPassCount(i)) + laIndexMapped(i)
                Next
                ' Sorting the keys carries the identity array along, leaving point indexes in
                ' pass-then-time order. The pass-count array is overwritten by the keys.
                Array.Sort(lxPassCount, laIndexSorted)

            Else
                Dim larrMapped As Long() = New Long(lxPassCount.Length - 1) {}
                For i = 0 To larrMapped.Length - 1
                    larrMapped(i) = (10000000000L * lxPassCount(i)) + laIndexMapped(i)
                Next
                Array.Sort(larrMapped, laIndexSorted)

            End If

        End If

        ' IndexSorted is the pass-then-time order for existing-data coverage and the time order
        ' otherwise. IndexMapped is rebuilt as its inverse.
        IndexSorted.SetValues(laIndexSorted)

        For i = 0 To laIndexSorted.Length - 1
            laIndexMapped(laIndexSorted(i)) = i

        Next

        IndexMapped.SetValues(laIndexMapped)

    End Sub

    ''' <summary>
    ''' All and LocationTime always come from the root view's arrays, while Filtered returns this
    ''' view's own sorted index. Any other value yields a default segment with no array.
    ''' </summary>
    Public Function GetIndex(ByVal aiSort As DataViewIndex) As ArraySegment(Of Integer)
        Select Case aiSort
            Case DataViewIndex.All
                If BaseView Is Nothing Then
                    Return New ArraySegment(Of Integer)(IndexSorted.GetValues)
                Else
                    Return BaseView.GetIndex(aiSort)
                End If

            Case DataViewIndex.Filtered
                Return New ArraySegment(Of Integer)(IndexSorted.GetValues)

            Case DataViewIndex.LocationTime
                If BaseView Is Nothing Then
                    Return New ArraySegment(Of Integer)(IndexLocationTime.GetValues)
                Else
                    Return BaseView.GetIndex(aiSort)
                End If

            Case Else
                Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' Reorders an arbitrary set of point indexes into the root's sorted order by sorting them on
    ''' their root rank. If point 7 has rank 2 and point 3 has rank 5, then [3, 7] becomes [7, 3].
    ''' The input is copied with ToArray and left unchanged.
    ''' </summary>
    Friend Function GetIndex(ByVal aoIndexes As ArraySegment(Of Integer)) As ArraySegment(Of Integer)
        Dim laKey As Integer() = GetMappedIndex.GetValues(aoIndexes)
        Dim laIndexSorted As Integer() = aoIndexes.ToArray
        Array.Sort(laKey, laIndexSorted)

        Return New ArraySegment(Of Integer)(laIndexSorted)

    End Function

    ''' <summary>
    ''' Always resolves to the root's IndexMapped, which covers every point.
    ''' </summary>
    Private Function GetMappedIndex() As Integer()
        If BaseView Is Nothing Then
            Return IndexMapped.GetValues
        Else
            Return BaseView.GetMappedIndex

        End If
    End Function

    ''' <summary>
    ''' Always resolves to the root's time order.
    ''' </summary>
    Private Function GetTimeSort() As Integer()
        If BaseView Is Nothing Then
            Return TimeSort.GetValues
        Else
            Return BaseView.GetTimeSort

        End If
    End Function

    ''' <summary>
    ''' Orders a subset of points by location then time, using the nearest LocationTimeIndexMapped
    ''' up the chain. Only the root creates one, so this is always the root's.
    ''' </summary>
    Protected Function GetLocationTimeIndexMap(ByVal aoFilteredIndexes As ArraySegment(Of Integer)) As Integer()
        If LocationTimeIndexMapped Is Nothing Then
            Return BaseView.GetLocationTimeIndexMap(aoFilteredIndexes)
        Else
            Dim liSorted As Integer() = LocationTimeIndexMapped.GetValues(aoFilteredIndexes)

            Dim laIndexSorted As Integer() = aoFilteredIndexes.ToArray

            Array.Sort(liSorted, laIndexSorted)
            Return laIndexSorted

        End If
    End Function

    ''' <summary>
    ''' Get a location from the view
    ''' </summary>
    ''' <param name="aiIndex">Point index, not viewpoint index</param>
    ''' <returns>ScalarResult for the location at the specified index</returns>
    Friend Function GetLocation(ByVal aiIndex As Integer) As ScalarResult
        ' Finds the file that holds the point by walking the files from last to first, subtracting
        ' each Timestamp length from the total until the running start offset is at or below the
        ' index. With files of 100 and 50 points, index 120 lands in the second file at local
        ' index 20. The coordinates are the file's own, tagged with its SRS. A negative index
        ' leaves the result at its default.
        Dim loResult As New ScalarResult
        Dim ldValue As TGDoubleArray
        Dim liEndIndex As Integer = UnfilteredDataCount

        For Each loFile In SourceFiles.Reverse
            liEndIndex -= loFile.Timestamp.Length

            If liEndIndex <= aiIndex Then
                ldValue = CType(loFile.DataSource(eDataSource.CoordinateX), TGDoubleArray)
                loResult.X = ldValue.GetValue(aiIndex - liEndIndex)

                ldValue = CType(loFile.DataSource(eDataSource.CoordinateY), TGDoubleArray)
                loResult.Y = ldValue.GetValue(aiIndex - liEndIndex)
                loResult.SpatialReference = loFile.SpatialReference
                loResult.Result = eConversionResult.Success
                Exit For

            End If

        Next

        Return loResult

    End Function

    ''' <summary>
    ''' Get a location from the view, converting it to another coordinate system
    ''' </summary>
    ''' <param name="aiIndex">Point index, not viewpoint index</param>
    ''' <param name="aoTargetSRS">Coordinate system to convert to</param>
    ''' <returns>ScalarResult for the location at the specified index</returns>
    Friend Function GetLocation(ByVal aiIndex As Integer, ByVal aoTargetSRS As SpatialReferenceSystem) As ScalarResult
        ' Uses the same file lookup as the other overload, but passes the point through
        ' Utils.ConvertLocation into aoTargetSRS.
        Dim loResult As New ScalarResult
        Dim ldY As Double
        Dim liEndIndex As Integer = UnfilteredDataCount

        For Each loFile In SourceFiles.Reverse
            liEndIndex -= loFile.Timestamp.Length

            If liEndIndex <= aiIndex Then
                Dim ldX As Double = CType(loFile.DataSource(eDataSource.CoordinateX), TGDoubleArray).GetValue(aiIndex - liEndIndex)
                ldY = CType(loFile.DataSource(eDataSource.CoordinateY), TGDoubleArray).GetValue(aiIndex - liEndIndex)

                loResult = Utils.ConvertLocation(ldX, ldY, loFile.SpatialReference, aoTargetSRS)
                Exit For

            End If

        Next

        Return loResult

    End Function

    ''' <summary>
    ''' Returns full coordinate arrays for every point. After construction these come from
    ''' Calculations, so they are in the view's spatial reference.
    ''' </summary>
    Friend Function GetLocations() As ArrayResult
        Return New ArrayResult(GetDataDoubles(eDataSource.CoordinateX), GetDataDoubles(eDataSource.CoordinateY)) With {.SpatialReference = SpatialReference}
    End Function

    Public Function GetLocations(ByVal aoIndexes As ArraySegment(Of Integer), _
                                 ByVal aoTargetSRS As SpatialReferenceSystem) As ArrayResult

        ' Loads the full coordinate arrays, keeps only the requested points in the order given,
        ' and converts them when a target SRS is given; Nothing keeps the view's SRS.
        Dim aldCoordX As Double() = New Double(UnfilteredDataCount - 1) {}
        GetData(eDataSource.CoordinateX, aldCoordX)
        Dim loFilteredX As Double() = aldCoordX.GetValues(aoIndexes)

        Dim loFilteredY As Double()
        Dim aldCoordY As Double() = New Double(UnfilteredDataCount - 1) {}
        GetData(eDataSource.CoordinateY, aldCoordY)
        loFilteredY = aldCoordY.GetValues(aoIndexes)

        If aoTargetSRS Is Nothing Then
            Return New ArrayResult(loFilteredX, loFilteredY) With {.SpatialReference = SpatialReference}
        Else
            Return Utils.ConvertLocations(loFilteredX, loFilteredY, SpatialReference, aoTargetSRS)

        End If
    End Function

    ''' <summary>
    ''' Fills aoTarget from the first place that holds the source: this view's Calculations, then
    ''' the base chain, then the files. A calculated array is copied from offset zero. File data is
    ''' concatenated, each source advancing the offset by its own length, and files with no data for
    ''' the source are skipped without moving the offset. Elements with no data keep whatever
    ''' aoTarget already held.
    ''' </summary>
    Private Sub GetData(ByVal aiItem As eDataSource, ByVal aoTarget As Array)
        Dim liCopyIndex As Integer
        Dim ldData As ArrayPropertyBase = Nothing

        If Me.Calculations.TryGetValue(aiItem, ldData) Then
            ' An entry present in Calculations but empty ends the search here, leaving aoTarget
            ' untouched instead of falling back to the base or the files.
            If ldData?.Length > 0 Then
                Using loDataStream = ldData.OpenReadStream
                    CopyFrom(loDataStream, CInt(loDataStream.Length), aoTarget, liCopyIndex)
                End Using

            End If
        Else
            If BaseView IsNot Nothing Then
                BaseView.GetData(aiItem, aoTarget)
            Else
                For Each oFile In SourceFiles
                    ldData = oFile.DataSource(aiItem)
                    If ldData Is Nothing OrElse ldData.Length <= 0 Then Continue For
                    Using loDataStream = ldData.OpenReadStream
                        CopyFrom(loDataStream, CInt(loDataStream.Length), aoTarget, liCopyIndex)

                    End Using
                    liCopyIndex += ldData.Length
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' These helpers always size their arrays to the full point count, whatever the source's own
    ''' length, and unfilled entries stay zero.
    ''' </summary>
    Public Function GetDataBytes(ByVal aiItem As eDataSource) As Byte()
        Dim lArray As Byte() = New Byte(UnfilteredDataCount - 1) {}

        GetData(aiItem, lArray)

        Return lArray

    End Function

    Protected Function GetDataDoubles(ByVal aiItem As eDataSource) As Double()
        Dim laArray As Double() = New Double(UnfilteredDataCount - 1) {}

        GetData(aiItem, laArray)

        Return laArray

    End Function

    Public Function GetDataInt32(ByVal aiItem As eDataSource) As Integer()
        Dim laInteger As Integer() = New Integer(UnfilteredDataCount - 1) {}

        GetData(aiItem, laInteger)

        Return laInteger

    End Function

    Public Function GetDataDateTimeTicks() As Int64()
        Dim larrValue As Int64() = New Int64(UnfilteredDataCount - 1) {}

        GetData(eDataSource.TimestampTicks, larrValue)

        Return larrValue

    End Function

    ''' <summary>
    ''' Returns the source as Single values together with the unit of its array. A Calculations
    ''' entry counts only when it is a TGSingleArray; otherwise the search goes on to the base view
    ''' and then the files. Unlike GetData, file values are placed at each file's Timestamp offset,
    ''' so a file lacking the source leaves its span at zero, and the unit comes from the first file
    ''' that has one. With no data anywhere, the result is an empty array with eUnit.None.
    ''' </summary>
    Public Function GetDataSingle(ByVal aiItem As eDataSource) As (Values As Single(), Unit As eUnit)
        Dim liCopyIndex As Int32
        Dim lUnits As eUnit = eUnit.None
        Dim ldData As ArrayPropertyBase = Nothing
        Dim larrData As TGSingleArray = Nothing
        Dim lfValues As Single() = Array.Empty(Of Single)
        If Me.Calculations.TryGetValue(aiItem, ldData) AndAlso Utility.TryCast(Of TGSingleArray)(ldData, larrData) Then
            If larrData.Length > 0 Then
                lfValues = New Single(UnfilteredDataCount - 1) {}
                Using larrDataStream = larrData.OpenReadStream
                    CopyFrom(larrDataStream, CInt(larrDataStream.Length), lfValues, 0)
                End Using
            End If
            If larrData.NumericInfo.Unit IsNot Nothing Then
                lUnits = larrData.NumericInfo.Unit.ID
            End If
        Else
            If BaseView IsNot Nothing Then
                Return BaseView.GetDataSingle(aiItem)
            Else
                For Each oFile In SourceFiles

                    ldData = oFile.DataSource(aiItem)
                    If Utility.TryCast(Of TGSingleArray)(ldData, larrData) Then
                        If larrData.Length > 0 Then
                            If lfValues.Length = 0 Then lfValues = New Single(UnfilteredDataCount - 1) {}
                            Using larrDataStream = larrData.OpenReadStream
                                CopyFrom(larrDataStream, CInt(larrDataStream.Length), lfValues, liCopyIndex)
                            End Using
                        End If

                        If lUnits = eUnit.None AndAlso larrData.NumericInfo.Unit IsNot Nothing Then
                            lUnits = larrData.NumericInfo.Unit.ID
                        End If

                    End If

                    liCopyIndex += oFile.Timestamp.Length


                Next

            End If

        End If

        Return New ValueTuple(Of Single(), eUnit)(lfValues, lUnits)
    End Function

    Public Function GetDataSingle(ByVal aiItem As eDataSource, ByVal aiUnit As eUnit) As Single()
        Dim laDataValues As ValueTuple(Of Single(), eUnit) = GetDataSingle(aiItem)
        ' Converts the whole array into aiUnit in place and returns Nothing when
        ' UnitConversion.ConvertArray reports failure.
        If LORDATIX.Units.UnitConversion.ConvertArray(laDataValues.Item1, laDataValues.Item2, aiUnit) Then
            Return laDataValues.Item1

        Else
            Return Nothing

        End If

    End Function

    Friend Function GetDataSingle(ByVal aiItem As eDataSource, ByVal aoIndexes As ArraySegment(Of Integer), ByVal aiUnit As eUnit) As Single()
        Dim laDataValues As ValueTuple(Of Single(), eUnit) = GetDataSingle(aiItem)
        ' The requested points are picked first, so only they are converted, and the result
        ' follows the order of aoIndexes.
        Dim laFilteredData As Single() = laDataValues.Item1.GetValues(aoIndexes)

        If LORDATIX.Units.UnitConversion.ConvertArray(laFilteredData, laDataValues.Item2, aiUnit) Then
            Return laFilteredData

        Else
            Return Nothing

        End If

    End Function
#End Region

#Region "Calculations"

    ''' <summary>
    ''' Calculates path length.
    ''' </summary>
    ''' <param name="aoTargetMatches">An ArraySegment(Of Integer) containing the indexes of matched points.</param>
    Private Sub CalculateDistances(ByVal aoTargetMatches As ArraySegment(Of Integer))
        Dim lfDistance As Single

        Dim larrValues As TGSingleArray = Nothing
        ' Path length needs row data and at least two matched points. Matches are put in the
        ' root's sorted order. Each time the row ID changes, the straight-line distance between
        ' the previous and current row coordinates is added to a running total, and each point
        ' gets the total reached so far. Rows 0 and 1 at (0,0) and (3,4) give 5 m to the points in
        ' row 1. The first matched point and all unmatched points keep 0.
        If (MachineCategory = eMachineCategory.Compactor OrElse MachineCategory = eMachineCategory.MultiSensor) AndAlso aoTargetMatches.Count >= 2 Then

            ' Row coordinate arrays are sized from the root's row count, so any combined row ID
            ' indexes them.
            Dim laFullEasting As Double() = New Double(UnfilteredRowCount - 1) {}
            GetData(eDataSource.RowCoordinateX, laFullEasting)
            Dim laFullNorthing As Double() = New Double(UnfilteredRowCount - 1) {}
            GetData(eDataSource.RowCoordinateY, laFullNorthing)

            Dim liRowId As Integer() = Me.RowIDs.GetValues
            Dim laDistance As Single() = New Single(liRowId.Length - 1) {}

            Dim laIndexSorted As ArraySegment(Of Integer) = GetIndex(aoTargetMatches)

            Dim liPrevRowId As Integer = liRowId(laIndexSorted(0))
            For i As Integer = 1 To laIndexSorted.Count - 1
                Dim liCurrRowId As Integer = liRowId(laIndexSorted(i))

                If liPrevRowId <> liCurrRowId Then
                    lfDistance += GeometryUtils.LineLength(laFullEasting(liPrevRowId), laFullNorthing(liPrevRowId), _
                                                 laFullEasting(liCurrRowId), laFullNorthing(liCurrRowId))

                    liPrevRowId = liCurrRowId

                End If

                laDistance(laIndexSorted(i)) = lfDistance

            Next

            Dim oData As ArrayPropertyBase = Nothing
            ' An existing PathLength array is overwritten rather than added again, since
            ' Dictionary.Add would throw on the existing key.
            If (Me.Calculations.TryGetValue(eDataSource.PathLength, oData)) Then
                larrValues = DirectCast(oData, TGSingleArray)
            End If
            If larrValues Is Nothing Then
                larrValues = New TGSingleArray(Workspace.TempPath)
                larrValues.SetUnit(eUnit.MeterDistance, False)
                Me.Calculations.Add(eDataSource.PathLength, larrValues)

            End If

            larrValues.SetValues(laDistance, eUnit.MeterDistance)
        End If
    End Sub

    ''' <summary>
    ''' Calculates the change between passes.
    ''' </summary>
    ''' <param name="aiPassCount">Pass count of each point.</param>

    Private Sub CalculateChangesBetweenPasses(ByVal aiPassCount As Integer())


        ' Runs only when pass counts exist in this view or its chain and the given array is
        ' non-empty. It walks the root's location-time order, so a point's predecessor is the
        ' previous visit to the same place unless the location changes there, in which case the
        ' pass tests below fail.
        If HasData(eDataSource.PassCount) AndAlso aiPassCount.Length <> 0 Then
            'Find icmv, change (Vta), % change
            Dim liPrev As Integer
            Dim liCurr As Integer

            ' The location-time index covers every point, while aiPassCount may come from a
            ' filtered count in which unmatched points hold 0. Such points can never satisfy the
            ' pass test, whether they are the current point or the previous one.
            Dim laFilteredSortedIndex As ArraySegment(Of Integer) = GetIndex(DataViewIndex.LocationTime)
            Dim laSortedIndex As Integer() = laFilteredSortedIndex.Array
            For Each eItem As eDataSource In DataSourceType.IcmvSources
                Dim fProp As eDataSource
                If Me.HasData(eItem) Then
                    fProp = IcmvToIcmvPercentChange(eItem)

                Else
                    fProp = eDataSource.None
                End If

                ' Sources without a percent-change mapping come back as Nothing, which is zero,
                ' and fail this test.
                If fProp <> 0 Then
                    Dim lfValues As Single() = GetDataSingle(eItem).Item1
                    Dim larrChange As Single() = Repeat(Of Single)(aiPassCount.Length, Single.NaN)

                    For liIndex = 1 To laSortedIndex.Length - 1
                        liPrev = laSortedIndex(liIndex - 1)
                        liCurr = laSortedIndex(liIndex)

                        ' Gives the percent change from the previous pass; 40 followed by 50 gives
                        ' (50 - 40) / 40 * 100 = 25. A zero previous value, or a point without a
                        ' qualifying predecessor, leaves NaN.
                        If aiPassCount(liCurr) > 1 AndAlso aiPassCount(liCurr) - aiPassCount(liPrev) = 1 AndAlso lfValues(liPrev) <> 0 Then
                            larrChange(liCurr) = ((lfValues(liCurr) - lfValues(liPrev)) / lfValues(liPrev)) * 100
                        End If
                    Next

                    Dim larrIcmvPercentChange As New TGSingleArray(Workspace.TempPath)
                    larrIcmvPercentChange.NumericInfo.InitializeUnits(eUnit.Percent)
                    larrIcmvPercentChange.SetValues(larrChange)

                    Calculations.Add(fProp, larrIcmvPercentChange)

                End If

            Next

            ' Elevation change between successive passes is stored under IncrementalCmv; 102.0
            ' after 100.5 gives 1.5. A change unit is set when elevation is in millimetres or
            ' inches, and otherwise no units are initialized here.
            If HasData(eDataSource.Elevation) Then
                Dim ltProps As ValueTuple(Of Single(), eUnit) = Me.GetDataSingle(eDataSource.Elevation)
                Dim lfValues As Single() = ltProps.Item1


                Dim lrTemps As Single() = Repeat(Of Single)(aiPassCount.Length, Single.NaN)

                For liIndex = 1 To laSortedIndex.Length - 1
                    liPrev = laSortedIndex(liIndex - 1)
                    liCurr = laSortedIndex(liIndex)

                    If aiPassCount(liCurr) > 1 AndAlso aiPassCount(liCurr) - aiPassCount(liPrev) = 1 Then
                        lrTemps(liCurr) = lfValues(liCurr) - lfValues(liPrev)

                    End If

                Next

                Dim larrTemps As New TGSingleArray(Workspace.TempPath)
                If ltProps.Item2 = eUnit.Millimeter Then
                    larrTemps.NumericInfo.InitializeUnits(eUnit.MillimeterChange)

                ElseIf ltProps.Item2 = eUnit.Inch Then
                    larrTemps.NumericInfo.InitializeUnits(eUnit.InchChange)

                End If
                larrTemps.SetValues(lrTemps)

                Me.Calculations.Add(eDataSource.IncrementalCmv, larrTemps)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Calculates the air void percentage.
    ''' </summary>
    ''' <param name="aoMatches">The filtered matches.</param>
    Private Sub CalculateAirVoids(ByVal aoMatches As FixedList(Of Integer))
        Dim lfDensity As Single() = Nothing
        ' Only operation filters with exactly one calibration contribute. The first result becomes
        ' the density array, and each later result overwrites only the entries at the matched
        ' points, so where filters overlap the last one wins.
        If aoMatches.Count > 0 Then
            For Each loFilter As CombinedOperationFilter In (From item As CombinedOperationFilter In CombinedGroup.OperationFilters _
                                                             Where item.Calibrations.Count = 1)
                Dim lfSGMI As Single() = loFilter.Calibrations.First.Value.Calculate(Me, aoMatches)
                If lfDensity Is Nothing Then
                    lfDensity = lfSGMI
                Else
                    For np As Integer = 0 To aoMatches.Count - 1
                        Dim iActualIndex As Integer = aoMatches.SourceArray(np)
                        lfDensity(iActualIndex) = lfSGMI(iActualIndex)
                    Next
                End If
            Next
        End If
        ' Density is stored as a percent, and air voids as its complement; a density of 93 gives
        ' 7.
        If lfDensity IsNot Nothing Then
            Dim larrValues As New TGSingleArray(Workspace.TempPath)
            larrValues.SetUnit(eUnit.Percent, False)
            larrValues.SetValues(lfDensity)
            Calculations.Add(eDataSource.Density, larrValues)
            larrValues = New TGSingleArray(Workspace.TempPath)
            larrValues.SetUnit(eUnit.Percent, False)
            For i As Integer = 0 To lfDensity.Length - 1
                lfDensity(i) = 100 - lfDensity(i)
            Next
            larrValues.SetValues(lfDensity)
            Calculations.Add(eDataSource.AirVoids, larrValues)
        End If

    End Sub

    ''' <summary>
    ''' Calculates number of passes.
    ''' </summary>
    ''' <param name="aoFilteredIndexes">Filtered matches.</param>
    Private Function CountPasses(ByVal aoFilteredIndexes As FixedList(Of Integer)) As Integer()
        ' Counts passes over a filtered set by first ordering it by location then time. An empty
        ' set returns an empty array without storing anything or changing MaxPass.
        If aoFilteredIndexes Is Nothing Then Throw New ArgumentNullException("aoFilteredIndexes")
        If aoFilteredIndexes.Count = 0 Then Return Array.Empty(Of Integer)

        Dim lxLocations As ArrayResult = GetLocations()
        Dim laIndexSorted As Integer() = GetLocationTimeIndexMap(aoFilteredIndexes.AsSegment)
        Return CountPasses(laIndexSorted, lxLocations.X, lxLocations.Y)
    End Function

    Private Function CountPasses(ByVal aiSortedIndexes As Integer(), _
                                 ByVal afEastings As Double(), _
                                 ByVal afNorthings As Double()) As Integer()

        Dim lxCurrentEasting As Double
        Dim lxCurrentNorthing As Double
        Dim liCurrentCount As Integer
        Dim liMaxCount As Integer
        Dim liDataIndex As Integer
        Dim prop As TGInt32Array
        Dim laPassCount As Integer()

        ' Walks points in location-then-time order. Each point at exactly the same easting and
        ' northing as the one before gets the next pass number, up to 20; a new location restarts
        ' at 1. Three visits to (10, 20) followed by one to (10, 21) give 1, 2, 3, 1. Points not
        ' in the list keep 0.
        If aiSortedIndexes.Length = 0 Then
            'Empty
            laPassCount = Array.Empty(Of Integer)
        Else
            laPassCount = New Integer(afEastings.Length - 1) {}

            liCurrentCount = 0
            ' Every point is at least the first pass at its location.
            liMaxCount = 1
            ' Starting from NaN makes the first point always begin a new location, since NaN is
            ' never equal to any value.
            lxCurrentEasting = Double.NaN
            lxCurrentNorthing = Double.NaN

            For lbSortedIndex As Integer = 0 To aiSortedIndexes.Length - 1
                liDataIndex = aiSortedIndexes(lbSortedIndex)
                If lxCurrentEasting = afEastings(liDataIndex) AndAlso _
                   lxCurrentNorthing = afNorthings(liDataIndex) Then
                    If liCurrentCount < 20 Then
                        liCurrentCount += 1
                        ' liMaxCount rises by one only when the current count passes it, so it
                        ' tracks the highest count seen and also stops at 20.
                        If liMaxCount < liCurrentCount Then liMaxCount += 1

                    End If

                Else
                    lxCurrentEasting = afEastings(liDataIndex)
                    lxCurrentNorthing = afNorthings(liDataIndex)
                    liCurrentCount = 1

                End If

                laPassCount(liDataIndex) = liCurrentCount

            Next

        End If

        ' The result is stored under PassCount in Calculations, so this runs once per view. An
        ' empty sorted list still stores an empty array and sets MaxPass to 0.
        prop = New TGInt32Array(Workspace.TempPath)
        Calculations.Add(eDataSource.PassCount, prop)
        prop.SetValues(laPassCount)
        Me.MaxPass = liMaxCount

        Return laPassCount

    End Function

    ''' <summary>
    ''' Returns a copy of the DataView
    ''' </summary>
    Friend Function DeepCopy() As MachineDataView
        ' The copy shares this view's files and spatial reference and delegates index and data
        ' lookups to this view as its base. Only the sort order and MaxPass are copied, and its
        ' Calculations start empty.
        Dim loCopy As New MachineDataView(Me, Me.CoverageType)

        'Set the sort order
        loCopy.IndexSorted.SetValues(Me.IndexSorted)
        loCopy.MaxPass = MaxPass

        Return loCopy

    End Function

#End Region

#Region "Initialization"

#Region "Spatial Reference"

    ''' <summary>
    ''' Returns the most common spatial reference in the collection of files
    ''' </summary>
    ''' <param name="aFiles">The files to examine</param>
    Private Shared Function FindMostCommonSRS(ByVal aFiles As IEnumerable(Of DataFile)) As SpatialReferenceSystem
        ' When the systems differ, each one's total point count (Timestamp length) is tallied and
        ' the largest total wins. Files in A with 300 and 200 points and one file in B with 600
        ' give B. On a tie, the entry the dictionary enumerates first is kept.
        Dim loSrs As SpatialReferenceSystem = aFiles.First.SpatialReference

        'Return the most common SRS if not all the same
        If Not aFiles.All(Function(item) item.SpatialReference.Equals(loSrs)) Then

            Dim loLUT As New Dictionary(Of SpatialReferenceSystem, Integer)

            For Each file In aFiles
                If Not loLUT.ContainsKey(file.SpatialReference) Then
                    loLUT.Add(file.SpatialReference, 0)

                End If

                loLUT(file.SpatialReference) += file.Timestamp.Length

            Next

            Dim liMaxFiles As Integer = 0

            For Each loEntry In loLUT
                If loEntry.Value > liMaxFiles Then
                    liMaxFiles = loEntry.Value
                    loSrs = loEntry.Key

                End If

            Next

        End If

        Return loSrs

    End Function

#End Region

#End Region

#Region "Properties"

    ''' <summary>
    ''' An entry in Calculations decides the answer even when it is empty. Otherwise the base chain
    ''' answers, and at the root any file with a non-empty source gives True.
    ''' </summary>
    Public Function HasData(ByVal aiItem As eDataSource) As Boolean
        Dim ldData As ArrayPropertyBase = Nothing
        If Calculations.TryGetValue(aiItem, ldData) Then
            If ldData?.Length > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            If BaseView IsNot Nothing Then
                Return BaseView.HasData(aiItem)
            Else
                For Each oFile In SourceFiles
                    ldData = oFile.DataSource(aiItem)

                    If ldData?.Length > 0 Then Return True
                Next

                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' Reports sources that this class derives itself rather than reading from files: the four
    ''' listed, plus every percent-change source.
    ''' </summary>
    Friend Shared Function IsCalculation(ByVal aiData As eDataSource) As Boolean
        Select Case aiData
            Case eDataSource.PassCount, _
                 eDataSource.IncrementalCmv, _
                 eDataSource.AirVoids, _
                 eDataSource.Density

                Return True

            Case Else
                Return DataSourceType.IcmvPercentChangeSources.Contains(aiData)

        End Select

    End Function
#End Region

#Region "Process Data"

    ''' <summary>
    ''' Process the received set of passes/points and make sure everything's filtered and calculated.
    ''' </summary>
    Private Sub Process(ByVal aoMatches As FixedList(Of Integer), ByVal abFilterOnly As Boolean)
        ' Filters in stages: start from all points or the given matches, keep the union of the
        ' operation filters, apply the shared filters, run the calculations, run the range filters
        ' deferred until after them, and finally build this view's sorted index. Within a stage, a
        ' False return from a filter stops the remaining filters of that stage.
        Dim laPassCount As Integer() = Nothing
        Dim laPreviousIndex As Integer() = Nothing

        'Do filters.  Can't check if num filters=0 in case dates are set
        Dim llSharedDataFilterApplies As Boolean
        Dim lFilteredMatches As FixedList(Of Integer) = Nothing

        Dim loRangeFields As IEnumerable(Of IFilter)

        Dim laIndex As ArraySegment(Of Integer)
        ' With no matches, the starting set is every point index from 0 to UnfilteredDataCount -
        ' 1.
        If aoMatches Is Nothing Then
            'Create an array to store the index of all points
            laPreviousIndex = CreateSequentialArrayInt32(0, UnfilteredDataCount)
            laIndex = New ArraySegment(Of Integer)(laPreviousIndex)
        Else
            laIndex = aoMatches.AsSegment()
        End If

        ' With no operation filters, the starting set goes straight to the shared data filters
        ' below.
        If CombinedGroup.OperationFilters.Count = 0 Then
            llSharedDataFilterApplies = True
            lFilteredMatches = New FixedList(Of Integer)(laIndex)

        Else
            Dim loTempFilter As FilterBase = Nothing

            ' For compactors, a surface-temperature filter in the shared group runs before the
            ' operation filters and narrows their input. SingleOrDefault throws if more than one
            ' such filter exists.
            If MachineCategory = eMachineCategory.Compactor Then
                'Find surface temperature.
                loTempFilter = CombinedGroup.DataFilter.ApplicableItems.SingleOrDefault(Function(item As FilterBase) item.Variable.GetValue = eFilterVariable.SurfaceTemperature)

            End If

            If loTempFilter Is Nothing Then
                llSharedDataFilterApplies = True
                lFilteredMatches = New FixedList(Of Integer)(laIndex)

            Else
                lFilteredMatches = New FixedList(Of Integer)(laIndex)
                llSharedDataFilterApplies = loTempFilter.Filter(Me, lFilteredMatches, Inputs)
                If llSharedDataFilterApplies Then laIndex = lFilteredMatches.AsSegment

            End If
            Dim loMatchGroups As HashSet(Of Integer) = Nothing

            ' Process union of data filters
            If llSharedDataFilterApplies Then
                ' Each operation filter filters its own copy of the current set, and the results
                ' are merged as a union, so a point kept by any operation filter stays. If one
                ' returns False, the loop stops and the union is discarded, leaving the earlier
                ' matches.
                loMatchGroups = New HashSet(Of Integer)(laIndex.Count)

                For Each loFilter In CombinedGroup.OperationFilters
                    Dim loGroupMatches As New FixedList(Of Integer)(laIndex)
                    llSharedDataFilterApplies = loFilter.Filter(Me, loGroupMatches, Inputs)

                    If Not llSharedDataFilterApplies Then Exit For
                    loMatchGroups.UnionWith(loGroupMatches.AsSegment)

                Next

            End If

            ' Create match array
            If llSharedDataFilterApplies Then
                lFilteredMatches = New FixedList(Of Integer)(loMatchGroups)

            End If

        End If

        ' Collects filters that must wait until the calculations have produced their values.
        loRangeFields = New Collection(Of IFilter)()

        'Run shared filters.  If one fails, don't run the rest
        If llSharedDataFilterApplies AndAlso CombinedGroup.DataFilter IsNot Nothing Then
            For Each loFilter In CombinedGroup.DataFilter.ApplicableItems
                Select Case loFilter.Variable.GetValue

                    ' These variables are held back and run after the calculations, together with
                    ' the distance filters.
                    Case eFilterVariable.PassCount,
                         eFilterVariable.Circle,
                         eFilterVariable.Distance,
                         eFilterVariable.AirVoids,
                         eFilterVariable.DielectricDensity
                        DirectCast(loRangeFields, Collection(Of IFilter)).Add(loFilter)

                    Case eFilterVariable.SurfaceTemperature
                        ' Surface temperature runs here, except for compactors with operation
                        ' filters, where it already ran before them.
                        If MachineCategory <> eMachineCategory.Compactor OrElse CombinedGroup.OperationFilters.Count = 0 Then
                            llSharedDataFilterApplies = loFilter.Filter(Me, lFilteredMatches, Inputs)
                            If Not llSharedDataFilterApplies Then Exit For

                        End If

                    Case Else
                        llSharedDataFilterApplies = loFilter.Filter(Me, lFilteredMatches, Inputs)
                        If Not llSharedDataFilterApplies Then Exit For

                End Select

            Next

        End If

        'Add distance filter to range fields
        If CombinedGroup.DistanceFilters.Count > 0 Then
            ' The whole distance filter collection is added as a single IFilter entry.
            DirectCast(loRangeFields, Collection(Of IFilter)).Add(CombinedGroup.DistanceFilters)

        End If

        'No point doing calculations if nothing matches soft thresholds.
        If abFilterOnly Then
            ' In filter-only mode nothing is recalculated; pass counts are read from this view or
            ' its chain only to refresh MaxPass. Enumerable.Max throws when the array is empty.
            If CoverageType = eCoverageType.ExistingDataCoverage Then
                laPassCount = GetDataInt32(eDataSource.PassCount)
                MaxPass = laPassCount.Max

            End If

        Else
            If CoverageType = eCoverageType.ExistingDataCoverage Then
                ' The root already holds pass counts from CreateUnfilteredIndexes. A new filtered
                ' view starts with empty Calculations, so it counts passes over its filtered
                ' matches only, giving pass numbers relative to that set.
                If Calculations.ContainsKey(eDataSource.PassCount) Then
                    laPassCount = GetDataInt32(eDataSource.PassCount)

                Else
                    laPassCount = CountPasses(lFilteredMatches)

                End If

                CalculateChangesBetweenPasses(laPassCount)

            ElseIf MachineCategory = eMachineCategory.Compactor OrElse MachineCategory = eMachineCategory.MultiSensor Then
                ' Path length is computed only when the coverage is not existing-data, since that
                ' case is handled first.
                CalculateDistances(lFilteredMatches.AsSegment)

            ElseIf MachineCategory = eMachineCategory.MillingMachine Then
                ' Air voids are computed only for milling machines without existing-data coverage.
                CalculateAirVoids(lFilteredMatches)

            End If

        End If

        'Filter data and set match index
        For Each loFilter As IFilter In loRangeFields
            ' Range filters narrow the matches that the earlier stages left, now that calculated
            ' values exist.
            llSharedDataFilterApplies = loFilter.Filter(Me, lFilteredMatches, Inputs)
            If Not llSharedDataFilterApplies Then Exit For

        Next

        'Assume if unfiltered then filter only since data in base data view is sorted.
        If BaseView IsNot Nothing Then
            ' When filtering kept as many points as the base holds, the base's sorted index is
            ' copied unchanged.
            If lFilteredMatches.Count = BaseView.DataLength Then
                IndexSorted.SetValues(BaseView.IndexSorted)

            Else
                If CoverageType = eCoverageType.ExistingDataCoverage Then
                    ' Sort ranked data index.
                    'Order by pass count, then time
                    Dim laTimeSort As Integer() = GetTimeSort()

                    ' Arrange previous index
                    Dim lPreviousIndexValue As Int64() = New Int64(lFilteredMatches.Count - 1) {}
                    ' Matches are ranked like the root: the key is pass count times 10000000000
                    ' plus time rank, held in Int64. Point 42 on pass 3 at time rank 17 gives
                    ' 30000000017.
                    If laPassCount Is Nothing Then laPassCount = GetDataInt32(eDataSource.PassCount)

                    ' laPreviousIndex first holds every point's time rank. After the keys are
                    ' built, its first Count slots are overwritten with the matched point indexes
                    ' to be sorted alongside the keys, and only those slots are stored.
                    If laPreviousIndex Is Nothing Then laPreviousIndex = New Int32(laTimeSort.Length - 1) {}
                    For i = 0 To laTimeSort.Length - 1
                        laPreviousIndex(laTimeSort(i)) = i

                    Next

                    For i = 0 To lFilteredMatches.Count - 1
                        Dim liIndex = lFilteredMatches.SourceArray(i)
                        lPreviousIndexValue(i) = (10000000000L * laPassCount(liIndex)) + laPreviousIndex(liIndex)

                    Next

                    For i = 0 To lFilteredMatches.Count - 1
                        laPreviousIndex(i) = lFilteredMatches.SourceArray(i)

                    Next

                    System.Array.Sort(lPreviousIndexValue, laPreviousIndex, 0, lPreviousIndexValue.Length)

                    ' Store filtered and transposed index
                    IndexSorted.SetValues(New ArraySegment(Of Integer)(laPreviousIndex, 0, lPreviousIndexValue.Length))

                Else
                    ' Other coverage types put the matches in the root's sorted order.
                    IndexSorted.SetValues(GetIndex(lFilteredMatches.AsSegment))

                End If

            End If

            ' Every derived view marks the inputs' state cache as filtered, even when no point was
            ' removed.
            Me.Inputs.StateCache.Item("IsFiltered") = True

        End If

        ' Earliest and latest come from a single scan of the matches' ticks. The strict
        ' comparisons keep the first point met on a tie, and with no matches both values stay as
        ' they were.
        If lFilteredMatches.Count > 0 Then
            Dim liEarlyIndex As Integer
            Dim liLateIndex As Integer
            Dim lxEarlierst As Int64 = Int64.MaxValue
            Dim lxLatest As Int64 = Int64.MinValue

            Dim liIndex As Integer
            Dim lxTicks As Int64()
            lxTicks = GetDataDateTimeTicks()
            For Each liIndex In lFilteredMatches.AsSegment
                If lxEarlierst > lxTicks(liIndex) Then
                    lxEarlierst = lxTicks(liIndex)
                    liEarlyIndex = liIndex

                End If

                If lxLatest < lxTicks(liIndex) Then
                    lxLatest = lxTicks(liIndex)
                    liLateIndex = liIndex

                End If

            Next

            EarliestIndex.SetValue(liEarlyIndex)
            LatestIndex.SetValue(liLateIndex)

        End If
    End Sub

#Region "Units"


    ''' <summary>
    ''' Only PathLength follows the location unit; other calculated arrays keep the units set when
    ''' they were created.
    ''' </summary>
    Friend Sub UpdateUnits(ByVal aoUnits As UnitInformation)
        Dim ldItem As ArrayPropertyBase = Nothing
        If Calculations.TryGetValue(eDataSource.PathLength, ldItem) Then
            CType(ldItem, TGSingleArray).SetUnit(aoUnits.LocationUnit, True)
        End If
    End Sub

    ''' <summary>
    ''' Maps a measured source to the key under which its percent change is stored. Any other source
    ''' returns Nothing, which is zero and makes CalculateChangesBetweenPasses skip it.
    ''' </summary>
    Private Shared Function IcmvToIcmvPercentChange(ByVal aItem As eDataSource) As eDataSource
        Select Case aItem
            Case eDataSource.PlaneA
                Return eDataSource.PlaneAPercentChange
            Case eDataSource.WeightLift1
                Return eDataSource.IncrementalCmv1PercentChange
            Case eDataSource.PlaneB
                Return eDataSource.IncrementalCmv2PercentChange
            Case eDataSource.ExternalTemperature1
                Return eDataSource.ExternalTemperature1PercentChange
            Case eDataSource.Vibration1
                Return eDataSource.Vibration1PercentChange
            Case eDataSource.InternalTemperature
                Return eDataSource.InternalTemperaturePercentChange
            Case eDataSource.Vibration
                Return eDataSource.VibrationPercentChange
            Case eDataSource.ExternalTemperature
                Return eDataSource.ExternalTemperaturePercentChange
            Case eDataSource.Settlement
                Return eDataSource.SettlementPercentChange
            Case eDataSource.Dcp
                Return eDataSource.DcpPercentChange
            Case eDataSource.CaliforniaBearingRatio
                Return eDataSource.CaliforniaBearingRatioPercentChange
            Case eDataSource.DielectricDensity
                Return eDataSource.DielectricDensityPercentChange
            Case eDataSource.DielectricTemperature
                Return eDataSource.DielectricTemperaturePercentChange
            Case eDataSource.RangeCalibrationOffset
                Return eDataSource.RangeCalibrationOffsetPercentChange
            Case eDataSource.RangeCalibrationSlope
                Return eDataSource.RangeCalibrationSlopePercentChange
            Case eDataSource.MoMo
                Return eDataSource.MoMoA0CalibrationPercentChange
            Case eDataSource.HingeLeftRight
                Return eDataSource.HingeLeftRightPercentChange
            Case Else
                Return Nothing

        End Select

    End Function

#End Region

#End Region

#End Region

End Class
