' Supplies a virtualized map layer with alignment polylines, station labels and region-start
' markers. Either constructor fills the three lists once through UpdateAlignment. For each line of
' an alignment, UpdateAlignment projects the line to map coordinates. When the alignment has
' station regions, it also walks the line to place labels and markers. After construction nothing
' is appended to the lists. The map calls MapItemsRequest for each visible region and zoom, and
' the method filters the prebuilt items by bounds, shape size and station spacing.
Imports Telerik.Windows.Controls.Map
Imports System.Collections.ObjectModel
Imports Norrilia.Common
Imports LORDATIX.GeoFramework
Imports LORDATIX
Imports LORDATIX.Geometry
Imports LORDATIX.Properties

Public NotInheritable Class AlignmentMapSource
    Implements IMapItemsVirtualizationSource

    ''' <summary>
    ''' Only one of AlignmentModel and AlignmentFileModel is assigned, depending on which
    ''' constructor ran; the other stays Nothing.
    ''' </summary>
    Friend ReadOnly Property AlignmentModel As Alignment
    Friend ReadOnly Property AlignmentFileModel As AlignmentFile
    Friend ReadOnly Property Alignment As List(Of MapShapeData)
    Friend ReadOnly Property RegionMarkers As List(Of RegionMarkerVM)
    Friend ReadOnly Property Stations As List(Of StationVM)

    ''' <summary>
    ''' Taken from the unit of the station interval; it picks the metric or the imperial spacing
    ''' table in MapItemsRequest.
    ''' </summary>
    Private ReadOnly Property UseMetric As Boolean
    ''' <summary>
    ''' Coordinate system of the stored eastings and northings; when it matches Web Mercator,
    ''' coordinates are passed through without projection.
    ''' </summary>
    Friend ReadOnly Property StoredSRS As SpatialReferenceSystem


    ''' <summary>
    ''' Constructor for an alignment file.
    ''' </summary>
    ''' <param name="aoAlignmentFile"></param>
    Public Sub New(aoAlignmentFile As AlignmentFile, aoStationInterval As TGSingle)
        AlignmentFileModel = aoAlignmentFile

        UseMetric = aoStationInterval.NumericInfo.Unit.Metric

        ' StoredSRS and the three lists must be set before UpdateAlignment runs, because it reads
        ' the one for every projection and appends to the others.
        StoredSRS = aoAlignmentFile.SpatialReference

        _Alignment = New List(Of MapShapeData)
        _Stations = New List(Of StationVM)
        _RegionMarkers = New List(Of RegionMarkerVM)

        UpdateAlignment(aoAlignmentFile, aoStationInterval)
    End Sub

    ''' <summary>
    ''' Constructor for an alignment.
    ''' </summary>
    ''' <param name="aoAlignment"></param>
    Public Sub New(aoAlignment As Alignment, aoAlignmentSRS As SpatialReferenceSystem, aoStationInterval As TGSingle)
        AlignmentModel = aoAlignment

        UseMetric = aoStationInterval.NumericInfo.Unit.Metric

        StoredSRS = aoAlignmentSRS

        _Alignment = New List(Of MapShapeData)
        _Stations = New List(Of StationVM)
        _RegionMarkers = New List(Of RegionMarkerVM)

        UpdateAlignment(aoAlignment, aoStationInterval)
    End Sub

    ''' <summary>
    ''' Builds the item set for one request: shapes crossing the region that are large enough
    ''' relative to it, stations on the spacing for this zoom, and region markers inside the region,
    ''' all handed to CompleteItemsRequest in one call.
    ''' </summary>
    Public Sub MapItemsRequest(sender As Object, eventArgs As MapItemsRequestEventArgs) Implements _
         IMapItemsVirtualizationSource.MapItemsRequest

        Dim liStationInterval As Integer
        Dim liStationLabelInterval As Integer

        ' Spacing is set only for MinZoom values 19, 16, 15, 13, 11 and 10. The interval marks
        ' major stations and the label interval adds minor ones. At 19 the label interval stays 0,
        ' so only major stations are returned.
        If UseMetric Then
            Select Case eventArgs.MinZoom
                Case 19
                    liStationInterval = 30
                Case 16
                    liStationLabelInterval = 30
                    liStationInterval = 150
                Case 15
                    liStationLabelInterval = 150
                    liStationInterval = 300
                Case 13
                    liStationLabelInterval = 300
                    liStationInterval = 750
                Case 11
                    liStationLabelInterval = 750
                    liStationInterval = 3000
                Case 10
                    liStationLabelInterval = 1500
                    liStationInterval = 6000
            End Select
        Else
            Select Case eventArgs.MinZoom
                Case 19
                    liStationInterval = 100
                Case 16
                    liStationLabelInterval = 100
                    liStationInterval = 500
                Case 15
                    liStationLabelInterval = 200
                    liStationInterval = 1000
                Case 13
                    liStationLabelInterval = 500
                    liStationInterval = 2500
                Case 11
                    liStationLabelInterval = 2000
                    liStationInterval = 10000
                Case 10
                    liStationLabelInterval = 4000
                    liStationInterval = 20000
            End Select
        End If

        ' Capacity is the total of all three lists, the most one request can return, so the list
        ' never has to grow.
        Dim loResult As New List(Of Object)(Alignment.Count + Stations.Count + RegionMarkers.Count)

        Dim XBoundsDeg As Double = (eventArgs.Region.GeoSize.Width)
        Dim YBoundsDeg As Double = (eventArgs.Region.GeoSize.Height)

        Dim loAlignment As MapShapeData
        For Each loAlignment In Alignment
            If eventArgs.Region.Intersect(loAlignment.GeoBounds) Then
                Dim XSizeDeg As Double = (loAlignment.GeoSize.Width)
                Dim YSizeDeg As Double = (loAlignment.GeoSize.Height)

                ' A shape is kept only when both its width and height exceed 0.5% of the region's.
                ' For example, in a region 0.2° wide, a shape 0.0008° wide gives 0.004 and is
                ' dropped, while 0.002° gives 0.01 and is kept.
                If (XSizeDeg / XBoundsDeg) > 0.005 Then
                    If (YSizeDeg / YBoundsDeg) > 0.005 Then
                        loResult.Add(loAlignment)
                    End If
                End If
            End If
        Next

        Dim loStation As StationVM
        For Each loStation In Stations
            If eventArgs.Region.Contains(loStation.Location) Then
                ' Metric example at MinZoom 15: station 600 gives 600 Mod 300 = 0, so it is major.
                ' Station 450 leaves 150 on 300 but 0 on 150, so it is minor. Station 500 matches
                ' neither and is left out. IsMajor is written on the shared StationVM, so it
                ' reflects the latest request.
                If (loStation.Station Mod liStationInterval = 0) Then
                    loStation.IsMajor = True
                    loResult.Add(loStation)
                Else
                    ' A zero label interval means no minor stations at this zoom; the check keeps
                    ' Mod from dividing by zero.
                    If (liStationLabelInterval <> 0) Then
                        If (loStation.Station Mod liStationLabelInterval = 0) Then
                            loStation.IsMajor = False
                            loResult.Add(loStation)
                        End If
                    End If
                End If
            End If
        Next

        Dim loRegionMarker As RegionMarkerVM
        For Each loRegionMarker In RegionMarkers
            If eventArgs.Region.Contains(loRegionMarker.Location) Then
                loResult.Add(loRegionMarker)
            End If
        Next

        eventArgs.CompleteItemsRequest(loResult)
    End Sub

    ''' <summary>
    ''' Treats each alignment of the file in turn, appending all of them to the same lists.
    ''' </summary>
    Private Sub UpdateAlignment(aoAlignment As AlignmentFile, aoStationInterval As TGSingle)
        Dim loAlignment As Alignment

        For Each loAlignment In aoAlignment.Alignments
            UpdateAlignment(loAlignment, aoStationInterval)
        Next
    End Sub


    Private Sub UpdateAlignment(aoAlignment As Alignment, aoStationInterval As TGSingle)
        Dim loPolyline As PolylineData
        Dim loLocations As LocationCollection
        Dim lafEastings As Double()
        Dim lafNorthings As Double()

        Dim loResult As New ArrayResult

        Dim loLine As Line

        ' Each line becomes one polyline whose vertices are built as Location(Y, X), with Y as
        ' latitude and X as longitude.
        For Each loLine In aoAlignment.GeometryCollection.Values
            loPolyline = New PolylineData()
            loLocations = New LocationCollection()

            lafEastings = loLine.ActualEastings.GetValues()
            lafNorthings = loLine.ActualNorthings.GetValues()

            'The Northings and Eastings are all ready in WebMercator
            If (StoredSRS.Matches(KnownSpatialReferences.WebMercator, False)) Then
                loResult.X = lafEastings
                loResult.Y = lafNorthings
            Else
                loResult = Projection.ArrayConversion(lafEastings, lafNorthings,
                    StoredSRS, KnownSpatialReferences.GRS80)
                ' A failed conversion skips the whole line, including its station labels and
                ' region markers.
                If loResult.Result <> eConversionResult.NoError Then
                    Continue For
                End If
            End If

            Dim Location As Location
            For liIndex As Integer = 0 To loResult.X.Length - 1
                Location = New Location(loResult.Y(liIndex), loResult.X(liIndex))

                loLocations.Add(Location)
            Next

            loPolyline.Points = loLocations

            Alignment.Add(loPolyline)

            ' Labels and markers are placed from the unprojected eastings and northings;
            ' CreateMapPoint then projects each placed point on its own.
            If (aoAlignment.StationRegions.Count > 0) Then
                AddStationLabels(aoAlignment, lafNorthings, lafEastings, aoStationInterval)
                AddRegionMarkers(aoAlignment, lafNorthings, lafEastings)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks each station region from its first labelled station in steps of the interval. Each
    ''' step is located along the line by its distance from the first region's internal station, and
    ''' a StationVM is added for it. The walk stops when the next region starts, the point is NaN,
    ''' or a decreasing region falls below that origin.
    ''' </summary>
    Private Sub AddStationLabels(aoAlignment As Alignment, afNorthings() As Double, afEastings() As Double,
                                  aoStationInterval As TGSingle)

        Dim loThisRegion As StationRegion
        Dim lafPoints As New ArrayCoordinateSequenceDouble(afEastings, afNorthings)
        Dim loCollectAllRegions As System.Collections.ObjectModel.Collection(Of StationRegion) = aoAlignment.CollectAllRegions()
        Dim leStationUnit As Units.eUnit = aoStationInterval.NumericInfo.Unit.ID
        ' CType rounds a fractional interval to a whole number of station units.
        Dim liStationInterval As Integer = CType(aoStationInterval.GetValue(), Integer)
        ' The first region's internal station is the origin; every distance passed to
        ' CoordinateOnPath is measured from it.
        Dim lf100thStationOffset As Double = loCollectAllRegions.Item(0).InternalStation.GetValue(leStationUnit)
        Dim lfPoint As PointOnPathInfo = Nothing
        Dim liFirstStationLabel As Integer
        Dim liIncreaseOrDecrease As Integer
        Dim lfCurrentInternalStation As Double
        Dim lfAdjustedStationOffset As Double
        Dim lfStationOffset As Double
        Dim loMapPoint As Location
        Dim liNextRegionStation As Integer
        Dim loNextRegion As StationRegion
        Dim liRegionIndex As Integer
        Dim liNextRegionIndex As Integer

        ' Holds the last region index; the last region gets no next region, so only a NaN point or
        ' the origin check stops it.
        liNextRegionStation = loCollectAllRegions.Count - 1

        'Now we must interpolate the points for each station.
        For liRegionIndex = 0 To liNextRegionStation
            loThisRegion = loCollectAllRegions.Item(liRegionIndex)

            If loThisRegion.IsIncreasing.GetValue() Then
                liIncreaseOrDecrease = liStationInterval
            Else
                liIncreaseOrDecrease = -liStationInterval
            End If

            lfCurrentInternalStation = loThisRegion.CurrentStation.GetValue(leStationUnit)

            ' Example with interval 100, an increasing region and current station 1234.5: floor
            ' gives 1200, which is 34.5 away and so more than 1. The first label then becomes
            ' 1300, the offset is 65.5, and stepping starts 65.5 units past the region's internal
            ' station. A station within 1 unit of a multiple counts as already on a label.
            liFirstStationLabel = liStationInterval * CInt(Math.Floor(lfCurrentInternalStation / liStationInterval))

            If Math.Abs(lfCurrentInternalStation - liFirstStationLabel) > 1 Then
                liFirstStationLabel += liIncreaseOrDecrease
            End If

            'The offset is the difference from the current station to the first labeled station.
            lfStationOffset = Math.Abs(liFirstStationLabel - lfCurrentInternalStation)

            lfCurrentInternalStation = loThisRegion.InternalStation.GetValue(leStationUnit) + lfStationOffset


            If liRegionIndex = liNextRegionStation Then
                loNextRegion = Nothing
            Else
                liNextRegionIndex = liRegionIndex + 1
                loNextRegion = loCollectAllRegions.Item(liNextRegionIndex)
            End If

            ' The internal position always moves forward by the interval while the label moves up
            ' or down, so a decreasing region counts its labels downward along the path.
            Do
                If loNextRegion IsNot Nothing Then
                    ' Stops once the position passes the next region's start, where that region
                    ' takes over labelling.
                    If lfCurrentInternalStation > loNextRegion.InternalStation.GetValue(leStationUnit) Then
                        Exit Do
                    End If
                End If

                If lfCurrentInternalStation >= lf100thStationOffset Then
                    ' The distance from the origin is converted to feet before it is passed to
                    ' CoordinateOnPath.
                    LORDATIX.Units.UnitConversion.ConvertScalar(lfCurrentInternalStation - lf100thStationOffset, lfAdjustedStationOffset, leStationUnit, Units.eUnit.Feet)

                    'Get the interpolated X and Y coordinates for the point.
                    lfPoint = GeometryUtils.CoordinateOnPath(lafPoints, lfAdjustedStationOffset, 0.0)

                    ' A NaN coordinate ends labelling for this region, not just this step.
                    If Double.IsNaN(lfPoint.Point.X) Then
                        Exit Do
                    End If

                    If Double.IsNaN(lfPoint.Point.Y) Then
                        Exit Do
                    End If

                    loMapPoint = CreateMapPoint(lfPoint.Point)

                    'Add the marker for this station
                    Stations.Add(New StationVM() With {.Text = (liFirstStationLabel / liStationInterval).ToString(Globalization.CultureInfo.CurrentCulture),
                                                       .Location = loMapPoint,
                                                       .RotatedAngleDeg = -lfPoint.Angle * (180.0 / Math.PI),
                                                       .Station = liFirstStationLabel})
                ElseIf liIncreaseOrDecrease < 0 Then
                    ' While decreasing, a position below the origin ends this region. While
                    ' increasing, stepping continues until the origin is reached.
                    Exit Do
                End If

                lfCurrentInternalStation = lfCurrentInternalStation + liStationInterval
                liFirstStationLabel += liIncreaseOrDecrease

            Loop

        Next
    End Sub


    ''' <summary>
    ''' Places a named marker where each region after the first begins; the first region is the
    ''' origin at distance 0 and gets no marker. Unlike station labels, a NaN point skips only that
    ''' region.
    ''' </summary>
    Private Sub AddRegionMarkers(aoAlignment As Alignment, afNorthings() As Double, afEastings() As Double)
        Dim lfPoint As PointOnPathInfo = Nothing
        Dim llRegionIndex As Integer
        Dim loNextRegion As StationRegion
        Dim lfOffset100th As Double
        Dim loMapPoint As Location
        Dim lafPoints As New ArrayCoordinateSequenceDouble(afEastings, afNorthings)
        ' The unit comes from the first region's own internal station, not from the station
        ' interval.
        Dim leStationUnit As Units.eUnit = aoAlignment.StationRegions.Item(0).InternalStation.NumericInfo.Unit.ID
        Dim lf100thStationOffset As Double = aoAlignment.StationRegions.Item(0).InternalStation.GetValue(leStationUnit)

        'Now we must interpolate the points for each Region.
        For llRegionIndex = 1 To aoAlignment.StationRegions.Count - 1

            loNextRegion = aoAlignment.StationRegions.Item(llRegionIndex)

            ' Example: an origin at 1000 and a region starting at 1500 give 500 units from the
            ' origin, which are converted to feet.
            LORDATIX.Units.UnitConversion.ConvertScalar(loNextRegion.InternalStation.GetValue(leStationUnit) - lf100thStationOffset, lfOffset100th, leStationUnit, Units.eUnit.Feet)

            'Get the X and Y coordinates for the Region start.
            lfPoint = GeometryUtils.CoordinateOnPath(lafPoints, lfOffset100th, 0.0)

            If Double.IsNaN(lfPoint.Point.X) Then Continue For

            If Double.IsNaN(lfPoint.Point.Y) Then Continue For

            loMapPoint = CreateMapPoint(lfPoint.Point)

            'Add the marker for this station
            RegionMarkers.Add(New RegionMarkerVM() With {.Text = loNextRegion.Name.GetValue(), .Location = loMapPoint})
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing when the projection reports an error, because loResult is then never
    ''' assigned.
    ''' </summary>
    Friend Function CreateMapPoint(aoPoint As PointD) As Location
        Dim loResult As Location

        If StoredSRS.Matches(KnownSpatialReferences.WebMercator, False) Then
            loResult = New Location(aoPoint.Y, aoPoint.X)
        Else
            Dim loMapScalarResult As ScalarResult = Projection.ScalarConversion(
                    aoPoint.X, aoPoint.Y, StoredSRS, KnownSpatialReferences.GRS80)
            If loMapScalarResult.Result = eConversionResult.NoError Then
                loResult = New Location(loMapScalarResult.Y, loMapScalarResult.X)
            End If
        End If

        Return loResult
    End Function


End Class

''' <summary>
''' Station label item; Station holds the label value in station units, and MapItemsRequest rewrites
''' IsMajor on each request.
''' </summary>
Public NotInheritable Class StationVM
    Public Property Text As String
    Public Property Location As Location
    Public Property RotatedAngleDeg As Double
    Public Property Station As Integer
    Public Property IsMajor As Boolean
End Class

''' <summary>
''' Region-start marker item showing the region's name at the point where it begins.
''' </summary>
Public NotInheritable Class RegionMarkerVM
    Public Property Text As String
    Public Property Location As Location
End Class
