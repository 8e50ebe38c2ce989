' Builds a list of sublot polygons laid end to end along a centerline through a machine data view.
' Build either reprojects a centerline supplied on the inclusion location filter, or derives one.
' To derive it, Build finds two endpoints (converted custom ones, or estimates from
' CreateEndpoints) and CreateCenterLine clusters a random sample of row locations and chains the
' cluster centroids from start to stop. CreateLots then cuts the centerline into slices of
' SublotLength, and CreateLot turns each slice into a polygon. Each lot's far-end corners are
' handed to the next lot, so neighbouring lots share an edge. The private centerline and endpoint
' properties are the shared state: the endpoint and centerline steps write them and CreateLots
' reads them, so DataView, Units and SublotLength must be set before Build.
Imports System.Collections.ObjectModel
Imports LORDATIX
Imports LORDATIX.GeoFramework
Imports LORDATIX.Geometry
Imports LORDATIX.Geometry.GeometryUtils
Imports LORDATIX.Units
Imports Norrilia.Readers

Public Class LinearSublotsBuilder
  Implements ISublotsBuilder

#Region "Interface"

  ''' <summary>
  ''' Source of the filters, the target coordinate system and the row locations; Build reads it
  ''' before anything else.
  ''' </summary>
  Public Property DataView As MachineDataView Implements ISublotsBuilder.DataView

  ''' <summary>
  ''' Applied to the returned Sublots only; no geometry here depends on it.
  ''' </summary>
  Public Property Units As UnitInformation Implements ISublotsBuilder.Units

  ''' <summary>
  ''' Target length of each slice along the centerline, in the units of the view's coordinate
  ''' system; CreateLots lets the last lot absorb a remainder shorter than 1.5 times this value.
  ''' </summary>
  Public Property SublotLength As Single

  ''' <summary>
  ''' Creates sublots from the given data view.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function Build() As Sublots Implements ISublotsBuilder.Build

    ' Every endpoint, centerline vertex and lot polygon produced below is expressed in this
    ' system.
    SpatialReference = DataView.SpatialReference

    '
    ' Sublots can be created from filtered data or it can be created from a Reader 
    'using the custom centerline end points.
    '
    Dim oOperationFilter As OperationFilter = DataView.CombinedGroup.OperationFilters.SingleOrDefault()
    Dim oInclusion As LocationFilter = oOperationFilter.LocationFilters.Inclusion
    ' With no supplied centerline vertices, one is derived from the data; otherwise the Else
    ' branch reprojects the supplied one.
    If oInclusion.CenterlineEastings.Length = 0 OrElse oInclusion.CenterlineNorthings.Length = 0 Then

      ' A deep copy lets exclusions be removed without altering the filter group of DataView
      ' itself.
      Dim oFilterGroup As CombinedFilterGroup = DataView.CombinedGroup.DeepCopy()

      ' Exclusion filters are stripped only when the inclusion has a location source; with no
      ' source the copy keeps every filter.
      If oInclusion.Source.GetValue() <> eLocationFilterSource.None Then

        Dim oCopyLocationFilters = oFilterGroup.OperationFilters.SingleOrDefault().LocationFilters
        ' Walking backwards keeps RemoveAt from shifting entries that have not been visited yet.
        For lii As Integer = oCopyLocationFilters.Count - 1 To 0 Step -1
          If oCopyLocationFilters(lii).IsExclusion.GetValue() Then
            oCopyLocationFilters.RemoveAt(lii)
          End If
        Next

      End If

      'Exclusions should not influence where to look for centerline endpoints. So we need
      'to exclude them first.
      Using oView As New MachineDataView(DataView, oFilterGroup, True)

        ' Filtered rows of the exclusion-free view; when there are none, no centerline is made and
        ' Build falls through to the whole-view Sublots.
        Dim loViewIndexes As ArraySegment(Of Integer) = oView.GetIndex(DataViewIndex.Filtered)
        If loViewIndexes.Count > 0 Then

          ' A custom endpoint whose conversion fails keeps its previous value, which is NaN from
          ' the constructor on a new builder.
          If oInclusion.UseCustomCenterlineEndpoints.GetValue() Then

            Dim orResult As ScalarResult = Projection.ScalarConversion(
              oInclusion.CenterlineStartEasting.GetValue(),
              oInclusion.CenterlineStartNorthing.GetValue(), oInclusion.SpatialReference, SpatialReference)
            If (orResult.Result = eConversionResult.Success) Then
              CenterlineStartEasting.SetValue(orResult.X)
              CenterlineStartNorthing.SetValue(orResult.Y)
            End If

            orResult = Projection.ScalarConversion(oInclusion.CenterlineStopEasting.GetValue(), oInclusion.CenterlineStopNorthing.GetValue(), oInclusion.SpatialReference, SpatialReference)
            If (orResult.Result = eConversionResult.Success) Then
              CenterlineStopEasting.SetValue(orResult.X)
              CenterlineStopNorthing.SetValue(orResult.Y)
            End If

            CreateCenterLine(oView, loViewIndexes)

          ElseIf oInclusion.UseEstimatedCenterlineEndpoints.GetValue() AndAlso CreateEndpoints(oView, loViewIndexes) Then
            ' Runs only when CreateEndpoints returned True, which also requires all four endpoint
            ' coordinates to be valid.
            CreateCenterLine(oView, loViewIndexes)
          End If

        End If

      End Using

    Else

      ' reproject from the reader/filter crs into the sublots crs
      With oInclusion
        ' The supplied vertices are reprojected in one call; on failure the centerline arrays keep
        ' whatever they held before.
        Dim orResult As ArrayResult = Projection.ArrayConversion(.CenterlineEastings.GetValues(), .CenterlineNorthings.GetValues(), .SpatialReference, SpatialReference)
        If (orResult.Result = eConversionResult.Success) Then
          CenterlineEastings.SetValues(orResult.X)
          CenterlineNorthings.SetValues(orResult.Y)
        End If
      End With

    End If

    '
    ' In the end create the sublots.
    '
    Dim oSublots As Sublots
    ' Lots are cut only when both centerline arrays are non-empty; otherwise the Sublots is built
    ' with no definitions and True as its second argument.
    If CenterlineEastings.Length > 0 AndAlso CenterlineNorthings.Length > 0 Then
      'brute force the lots
      oSublots = New Sublots(DataView, oInclusion.Source.GetValue = eLocationFilterSource.None)
      ' CreateLots returns an empty list when it cannot build lots, so this can leave Definitions
      ' empty.
      For Each loSublot As Sublot In CreateLots(oInclusion, SublotLength)
        oSublots.Definitions.Add(loSublot)
      Next
    Else
      oSublots = New Sublots(DataView, True)
    End If

    oSublots.SetUnitSystem(Units)
    Return oSublots

  End Function
#End Region

  ''' <summary>
  ''' Target coordinate system for the current Build, taken from DataView.
  ''' </summary>
  Private Property SpatialReference As SpatialReferenceSystem

  ''' <summary>
  ''' Centerline vertices, paired with CenterlineEastings by index; endpoint estimation empties
  ''' them, and CreateCenterLine or the supplied-centerline branch fills them.
  ''' </summary>
  Private Property CenterlineNorthings As New LORDATIX.Properties.TGDoubleArray

  Private Property CenterlineEastings As New LORDATIX.Properties.TGDoubleArray

  ''' <summary>
  ''' Endpoint coordinates stay NaN until a successful conversion or estimate sets them.
  ''' </summary>
  Private Property CenterlineStartNorthing As New LORDATIX.Properties.TGDouble

  Private Property CenterlineStartEasting As New LORDATIX.Properties.TGDouble

  Private Property CenterlineStopNorthing As New LORDATIX.Properties.TGDouble

  Private Property CenterlineStopEasting As New LORDATIX.Properties.TGDouble

  ''' <summary>
  ''' Running mean of the points added to it, so the centroid is current after every AddPoint.
  ''' </summary>
  Private Class Cluster

    Private Property SumX As Double
    Private Property SumY As Double
    ''' <summary>
    ''' Kept as Double so the divisions in AddPoint are floating point.
    ''' </summary>
    Private Property Count As Double

    Private moCentroid As PointD
    Public ReadOnly Property Centroid As PointD
      Get
        Return moCentroid
      End Get
    End Property

    Public Sub AddPoint(afX As Double, afY As Double)
      SumX += afX
      SumY += afY
      Count += 1

      ' Example: after adding (0,0) and (10,4), SumX=10, SumY=4 and Count=2, giving a centroid of
      ' (5,2).
      moCentroid.X = SumX / Count
      moCentroid.Y = SumY / Count
    End Sub

    ''' <summary>
    ''' Seeding with one point means Count is at least 1 before any division.
    ''' </summary>
    Public Sub New(afX As Double, afY As Double)
      AddPoint(afX, afY)
    End Sub

    Public Overrides Function ToString() As String
      Return Centroid.ToString
    End Function

  End Class

  ''' <summary>
  ''' One slice of the centerline: the distance from the centerline start where it begins, its
  ''' measured length and its vertices.
  ''' </summary>
  Private Class SublotCenterPath
    Public Property StartDistance As Single
    Public Property Length As Double
    Public Property Path As PointD()
  End Class

  Public Sub New()

    CenterlineStartNorthing.SetValue(Double.NaN)
    CenterlineStartEasting.SetValue(Double.NaN)
    CenterlineStopNorthing.SetValue(Double.NaN)
    CenterlineStopEasting.SetValue(Double.NaN)

  End Sub

#Region "Centerline calculations"

  ''' <summary>
  ''' Builds the polygon for one slice and returns it together with its two far-end corners, which
  ''' the next call takes as aoPreviousEndSegment. With afFilterX Nothing the lot is a band 10 units
  ''' either side of the path; otherwise 6-unit probes are replaced by the points
  ''' ClosestSegmentToPoint reports on the boundary given by afFilterX/afFilterY.
  ''' </summary>
  Private Shared Function CreateLot(aoSublotCenterline As SublotCenterPath, aoPreviousEndSegment() As PointD, afFilterX() As Double, afFilterY() As Double) As (Sublot, PointD())

    Dim loBoundingPolygon As New List(Of PointD)
    Dim loReversedBoundingPolygon As New List(Of PointD)
    Dim loDistances As New List(Of Integer)

    Dim loPerpendicular() As PointD

    Dim loCenterline() As PointD = aoSublotCenterline.Path
    ' loDistances collects the vertex indexes that get perpendiculars: index 0, each interior
    ' vertex more than 1 unit along the path from the start, and the last index. Example:
    ' cumulative distances 0, 0.5, 3, 7 give indexes 0, 2, 3.
    loDistances.Capacity = loCenterline.Length
    loDistances.Add(0)
    For liIndex As Integer = 1 To loCenterline.Length - 2
      If PathLength(loCenterline, 0, liIndex) > 1.0 Then
        loDistances.Add(liIndex)
      End If
    Next
    loDistances.Add(loCenterline.Length - 1)

    Dim lii As Integer
    If afFilterX Is Nothing Then

      '
      ' 1. First of all we create the outline of the sublot by constructing a centerline 
      '     containing a point located in the center of each segment of 10m and then we build
      '     perpendicular lines this point every 10m in both directions until the lines created 
      '     for 2 consecutive perpendicular lines intersect.
      '
      ' 2.Then we fill in both sides of the lines with the points composing the sublot.
      '
      If aoPreviousEndSegment Is Nothing Then
        lii = 0
      Else
        loBoundingPolygon.Add(aoPreviousEndSegment(0))
        loReversedBoundingPolygon.Add(aoPreviousEndSegment(1))
        lii = 1
      End If

      Do While lii < loDistances.Count - 1

        ' Each pair comes from the segment between consecutive selected vertices; element 0 goes
        ' to the first side list and element 1 to the opposite side.
        loPerpendicular = CreatePerpendicularSegments(loCenterline(loDistances(lii)), loCenterline(loDistances(lii + 1)), 10.0)
        loBoundingPolygon.Add(loPerpendicular(0))
        loReversedBoundingPolygon.Add(loPerpendicular(1))
        lii += 1
      Loop
      ' The last vertex is measured backwards against the previous one, which mirrors the sides,
      ' so elements 1 and 0 are swapped to keep each list on its own side.
      loPerpendicular = CreatePerpendicularSegments(loCenterline(loDistances(lii)), loCenterline(loDistances(lii - 1)), 10.0)
      loBoundingPolygon.Add(loPerpendicular(1))
      loReversedBoundingPolygon.Add(loPerpendicular(0))

    Else

      '
      ' We do the same thing that in the afFilterData = Nothing situation, but we make sure that the perpendiculars
      '  fit the Lot boundary.
      '
      lii = 0
      Do While lii < loDistances.Count - 1
        ' Each probe end is replaced by the intersection point on the boundary nearest to it, so
        ' the lot's sides follow the filter outline.
        loPerpendicular = CreatePerpendicularSegments(loCenterline(loDistances(lii)), loCenterline(loDistances(lii + 1)), 6.0)

        Dim loClosestPoint = ClosestSegmentToPoint(loPerpendicular(0).X, loPerpendicular(0).Y, afFilterX, afFilterY, True)
        loBoundingPolygon.Add(loClosestPoint.ClosestPointStats.Intersection)

        loClosestPoint = ClosestSegmentToPoint(loPerpendicular(1).X, loPerpendicular(1).Y, afFilterX, afFilterY, True)
        loReversedBoundingPolygon.Add(loClosestPoint.ClosestPointStats.Intersection)

        lii += 1
      Loop

      '
      ' Just create a bouduing box for the rest of the sublot
      '
      loPerpendicular = CreatePerpendicularSegments(loCenterline(loDistances(lii)), loCenterline(loDistances(lii - 1)), 6.0)
      ' Same side swap as the plain band, because this pair is also built from the last vertex
      ' back to the previous one.
      Dim loIntersection = ClosestSegmentToPoint(loPerpendicular(1).X, loPerpendicular(1).Y, afFilterX, afFilterY, True)
      loBoundingPolygon.Add(loIntersection.ClosestPointStats.Intersection)

      loIntersection = ClosestSegmentToPoint(loPerpendicular(0).X, loPerpendicular(0).Y, afFilterX, afFilterY, True)
      loReversedBoundingPolygon.Add(loIntersection.ClosestPointStats.Intersection)

      '
      ' Reposition the last boundary point (side by side with the first one) in order to avoid weird vertices
      '
      Dim loLastPoint As New PointD((loBoundingPolygon.Last.X + loReversedBoundingPolygon.Last.X) / 2.0,
                                    (loBoundingPolygon.Last.Y + loReversedBoundingPolygon.Last.Y) / 2.0)
      ' When the midpoint of the two end corners lies more than 1 unit from the centerline's last
      ' vertex, one corner is added to each side. Each is built perpendicular to the line from
      ' that vertex to the midpoint, with a length equal to that corner's distance from the
      ' midpoint.
      Dim lfLength = LineLength(loCenterline.Last.X, loCenterline.Last.Y, loLastPoint.X, loLastPoint.Y)
      If (lfLength > 1.0) Then

        'First vertice
        lfLength = LineLength(loBoundingPolygon.Last.X, loBoundingPolygon.Last.Y, loLastPoint.X, loLastPoint.Y)
        loPerpendicular = CreatePerpendicularSegments(loCenterline.Last, loLastPoint, lfLength)
        loReversedBoundingPolygon.Add(loPerpendicular(0))

        'Second vertice
        lfLength = LineLength(loReversedBoundingPolygon(lii).X, loReversedBoundingPolygon(lii).Y, loLastPoint.X, loLastPoint.Y)
        loPerpendicular = CreatePerpendicularSegments(loCenterline.Last, loLastPoint, lfLength)
        loBoundingPolygon.Add(loPerpendicular(1))

      End If

    End If


    ' The ring holds both side lists in full: the first side forward, then the opposite side
    ' reversed.
    Dim lafDefinitionEastings(loBoundingPolygon.Count + loReversedBoundingPolygon.Count - 1) As Double
    Dim lafDefinitionNorthings(loBoundingPolygon.Count + loReversedBoundingPolygon.Count - 1) As Double

    ' Only the first lot reshapes its start edge; later lots keep the previous end corners exactly
    ' (Else branch), so shared edges match point for point.
    If aoPreviousEndSegment Is Nothing Then

      '
      ' Avoid jagged endvectors.
      '
      Dim loLastPoint As New PointD((loBoundingPolygon.First.X + loReversedBoundingPolygon.First.X) / 2.0,
                                    (loBoundingPolygon.First.Y + loReversedBoundingPolygon.First.Y) / 2.0)

      Dim lfLength = LineLength(loCenterline.First.X, loCenterline.First.Y, loLastPoint.X, loLastPoint.Y)
      ' Same 1-unit test as at the far end: the start corners are redrawn only when their midpoint
      ' is off the first centerline vertex.
      If (lfLength > 1) Then

        'First vertice
        lfLength = LineLength(loBoundingPolygon.First.X, loBoundingPolygon.First.Y, loLastPoint.X, loLastPoint.Y)
        loPerpendicular = CreatePerpendicularSegments(loCenterline.First, loLastPoint, lfLength)
        loBoundingPolygon(0) = loPerpendicular(0)

        'Second vertice
        lfLength = LineLength(loReversedBoundingPolygon.First.X, loReversedBoundingPolygon.First.Y, loLastPoint.X, loLastPoint.Y)
        loPerpendicular = CreatePerpendicularSegments(loCenterline.First, loLastPoint, lfLength)
        loReversedBoundingPolygon(0) = loPerpendicular(1)

      End If

    Else
      loBoundingPolygon(0) = aoPreviousEndSegment(0)
      loReversedBoundingPolygon(0) = aoPreviousEndSegment(1)
    End If

    '
    ' Combine both sides of the lines to create a polygon 
    '
    Dim liPoint As Integer = 0
    ' Ring order example: sides L0 L1 L2 and R0 R1 R2 produce L0 L1 L2 R2 R1 R0, so the outline
    ' closes beside its first corner.
    For lii = 0 To loBoundingPolygon.Count - 1
      lafDefinitionEastings(liPoint) = loBoundingPolygon(lii).X
      lafDefinitionNorthings(liPoint) = loBoundingPolygon(lii).Y
      liPoint += 1
    Next

    For lii = loReversedBoundingPolygon.Count - 1 To 1 Step -1
      lafDefinitionEastings(liPoint) = loReversedBoundingPolygon(lii).X
      lafDefinitionNorthings(liPoint) = loReversedBoundingPolygon(lii).Y
      liPoint += 1
    Next

    ' Index 0 of the opposite side is written last, outside the loop that stops at 1.
    lafDefinitionEastings(liPoint) = loReversedBoundingPolygon(0).X
    lafDefinitionNorthings(liPoint) = loReversedBoundingPolygon(0).Y

    Dim loSublot As New Sublot

    loSublot.BeginUpdate()

    ' Set the lot definition
    loSublot.DefinitionEastings.SetValues(lafDefinitionEastings, eUnit.Meter)
    loSublot.DefinitionNorthings.SetValues(lafDefinitionNorthings, eUnit.Meter)
    loSublot.StartDistance.SetValue(aoSublotCenterline.StartDistance, eUnit.Meter)
    loSublot.Length.SetValue(Convert.ToSingle(aoSublotCenterline.Length), eUnit.Meter)
    loSublot.CenterlinePath = New Geometry.PointCoordinateSequenceDouble(aoSublotCenterline.Path)

    loSublot.EndUpdate()

    ' The perpendicular segments added to end off the lot should be
    ' included as endpoint segments - the remaining points in the
    ' segment will be used as the starting perpendiculars in the
    ' next part.
    Dim loNewEndSegment(1) As PointD
    ' Copies of the last corner on each side become the starting corners of the next lot.
    loNewEndSegment(0) = New PointD(loBoundingPolygon.Last.X, loBoundingPolygon.Last.Y)
    loNewEndSegment(1) = New PointD(loReversedBoundingPolygon.Last.X, loReversedBoundingPolygon.Last.Y)

    Return (loSublot, loNewEndSegment)

  End Function

  ''' <summary>
  ''' Cuts the centerline into slices, then builds lots in order, threading each lot's end corners
  ''' into the next. Returns an empty list when the inclusion has a source but fewer than 3 boundary
  ''' vertices, when the boundary cannot be reprojected, or on any exception.
  ''' </summary>
  Private Function CreateLots(aInclusion As LocationFilter, afSublotLength As Single) As List(Of Sublot)

    If (aInclusion.Source.GetValue() <> eLocationFilterSource.None) AndAlso (aInclusion.ActualEastings.Length < 3 OrElse aInclusion.ActualNorthings.Length < 3) Then Return New List(Of Sublot)()

    Dim loSublots As New List(Of Sublot)

    ' With no location source this stays a default result, and its X/Y are what CreateLot receives
    ' as the boundary.
    Dim loResult As New ArrayResult
    If (aInclusion.Source.GetValue() <> eLocationFilterSource.None) Then
      loResult = Projection.ArrayConversion(
        aInclusion.ActualEastings.GetValues,
        aInclusion.ActualNorthings.GetValues,
        aInclusion.SpatialReference,
        SpatialReference)
      If (loResult.Result <> eConversionResult.Success) Then Return New List(Of Sublot)()
    End If

    Try

      '
      ' Define the length the endpoints
      '
      Dim lfMaxEmptyLotLength As Double = afSublotLength * 1.5


      '
      ' Create the centerline's polygon model 
      ' Fill in the class members.
      '
      Dim lafCenterlineEastings As Double() = CenterlineEastings.GetValues
      Dim lafCenterlineNorthings As Double() = CenterlineNorthings.GetValues
      Dim loCS = New ArrayCoordinateSequenceDouble(lafCenterlineEastings, lafCenterlineNorthings)
      Dim lfCenterlineLength = PathLength(lafCenterlineEastings, lafCenterlineNorthings)

      ' Capacity is only an estimate of the slice count.
      Dim loSublotPaths As New List(Of SublotCenterPath)(CInt(lfCenterlineLength / afSublotLength) + 1)
      Dim lfStartDistance As Double
      Dim lfStopDistance As Double
      Do

        lfStopDistance += afSublotLength
        If ((lfCenterlineLength - lfStartDistance) < lfMaxEmptyLotLength) Then
          lfStopDistance = lfCenterlineLength
        End If

        Dim oStart = CoordinateOnPath(loCS, lfStartDistance, 1.0)
        Dim oStop = CoordinateOnPath(loCS, lfStopDistance, 1.0)
        ' A stop point with both coordinates NaN is replaced by the centerline's last vertex.
        If Double.IsNaN(oStop.Point.X) AndAlso Double.IsNaN(oStop.Point.Y) Then
          oStop.Point = New PointD(lafCenterlineEastings.Last, lafCenterlineNorthings.Last)
        End If

        Dim loPath = CreateSubPath(lafCenterlineEastings, lafCenterlineNorthings, oStart.Point.X, oStart.Point.Y, oStop.Point.X, oStop.Point.Y, False)

        ' The stored Length is the measured length of the extracted path, which can differ from
        ' the stop minus start distance.
        Dim lfPathLength = PathLength(loPath)
        loSublotPaths.Add(New SublotCenterPath With {.Length = lfPathLength, .Path = loPath, .StartDistance = CSng(lfStartDistance)})

        ' The loop stops once the next start is within 1 unit of the total length.
        lfStartDistance = lfStopDistance

      Loop While Math.Abs(lfCenterlineLength - lfStartDistance) > 1.0

      '
      ' Create the sublots. 
      '
      Dim loEndSegment() As PointD = Nothing

      loSublots.Capacity = loSublotPaths.Count

      ' Lots are built one after another because each needs the end corners of the one before.
      For lii As Integer = 0 To loSublotPaths.Count - 1
        Dim loResult1 = CreateLot(loSublotPaths(lii), loEndSegment, loResult.X, loResult.Y)
        loEndSegment = loResult1.Item2
        loSublots.Add(loResult1.Item1)
      Next

    Catch ex As Exception
      ' Any exception discards lots already built, so callers get all lots or none.
      loSublots.Clear()
      Instrumentation.AddException(Of Sublots)(ex)
    End Try

    Return loSublots

  End Function
#End Region

#Region "Centerline endpoints"

  ''' <summary>
  ''' For multi-sensor views the row-ID estimate is tried first, and earliest/latest locations are
  ''' the fallback. The result is True only if one of them succeeds and all four endpoint
  ''' coordinates are valid; an empty index set gives False.
  ''' </summary>
  Private Function CreateEndpoints(aoView As MachineDataView, aoIndexes As ArraySegment(Of Integer)) As Boolean

    Dim lbResult As Boolean

    If aoIndexes.Count > 0 Then

      If aoView.MachineCategory = eMachineCategory.MultiSensor Then
        lbResult = CreateEndpointsMultiSensor(aoView, aoIndexes)
      End If

      If Not lbResult Then
        lbResult = CreateEndpointsOther(aoView)
      End If

    End If

    If lbResult Then
      lbResult = CenterlineStartEasting.GetValue().IsValid AndAlso CenterlineStartNorthing.GetValue.IsValid _
         AndAlso CenterlineStopEasting.GetValue().IsValid AndAlso CenterlineStopNorthing.GetValue.IsValid
    End If

    Return lbResult

  End Function

  ''' <summary>
  ''' Estimates each endpoint as the midpoint of a run of rows sharing one row ID near that end of
  ''' the filtered data. A run is taken once the average of the last three run lengths falls more
  ''' than 3 below the longest run seen, or else the first or last run is used.
  ''' </summary>
  Private Function CreateEndpointsMultiSensor(aoView As MachineDataView, aoIndexes As ArraySegment(Of Integer)) As Boolean

    Dim laCenterlineCoordinate(1) As Double

    Try

      ' Row IDs of the filtered rows in index order; runs of equal IDs are what both scans
      ' measure.
      Dim lafSortData As Integer() = aoView.RowIDs.GetValues(aoIndexes)

      Dim locounts As New Queue(Of Integer)(3)
      Dim liStart As Integer = -1
      Dim liEnd As Integer = -1

      Dim liLastID As Integer
      Dim liCounter As Integer
      Dim liCurrentCount As Integer
      Dim liMaxCount As Integer
      Dim liMaxCounter As Integer
      Dim lii As Integer

      Dim oStartPoint As ScalarResult
      Dim oEndPoint As ScalarResult

      ' Find the start and end points in areas of reasonably small differences
      ' in adjacent rowids.
      lii = 1000
      ' The start scan runs only with more than 1000 rows, from position 1000 down to 0.
      If lii < aoIndexes.Count Then

        liEnd = lii
        liLastID = lafSortData(lii)

        For lii = lii To 0 Step -1
          If liLastID = lafSortData(lii) Then
            liCurrentCount += 1
          Else
            ' The first completed run only sets the maximum; later runs enter a queue of the last
            ' three lengths.
            If liMaxCount = 0 Then
              liMaxCount = liCurrentCount
            Else
              If locounts.Count = 3 Then locounts.Dequeue()
              locounts.Enqueue(liCurrentCount)
              If liMaxCount < liCurrentCount Then
                liMaxCount = liCurrentCount
              ElseIf liCurrentCount < liMaxCount Then
                ' Example: maximum 10 and last three runs 6, 6, 7 give an average of 6.33, below
                ' 7, so the scan stops and the run just finished (lii+1 to liEnd) is taken.
                If locounts.Average() < liMaxCount - 3 Then
                  liStart = lii + 1
                  Exit For
                End If
              End If
            End If

            liLastID = lafSortData(lii)
            liCurrentCount = 1
            liEnd = lii
          End If

        Next
      End If

      ' Fallback: the run of equal IDs starting at position 0; the loop leaves liEnd on its last
      ' position.
      If liStart = -1 Then
        liStart = 0
        liEnd = 0
        lii = liEnd
        Do
          liEnd = lii
          lii += 1
        Loop While lafSortData(lii) = lafSortData(liEnd)
      End If

      ' Positions within the filtered set are mapped back to row indexes before locations are
      ' read.
      oStartPoint = aoView.GetLocation(aoIndexes.ElementAtOrDefault(liStart), SpatialReference)
      oEndPoint = aoView.GetLocation(aoIndexes.ElementAtOrDefault(liEnd), SpatialReference)

      If oStartPoint.Result = eConversionResult.Success AndAlso oEndPoint.Result = eConversionResult.Success Then
        CenterlineStartEasting.SetValue((oStartPoint.X + oEndPoint.X) / 2.0)
        CenterlineStartNorthing.SetValue((oStartPoint.Y + oEndPoint.Y) / 2.0)
      End If

      liStart = -1
      liEnd = -1
      ' Mirrored scan for the stop point, forward from 1001 positions before the end; it uses
      ' separate counters, and the queue is cleared, so start-scan counts do not carry over.
      lii = aoIndexes.Count - 1 - 1000
      locounts.Clear()
      If lii > 0 Then

        liStart = lii
        liLastID = lafSortData(lii)

        For lii = lii + 1 To aoIndexes.Count - 1
          If liLastID = lafSortData(lii) Then
            liCounter += 1
          Else
            If liMaxCounter = 0 Then
              liMaxCounter = liCounter
            Else

              If locounts.Count = 3 Then locounts.Dequeue()
              locounts.Enqueue(liCounter)
              If liMaxCounter < liCounter Then
                liMaxCounter = liCounter
              ElseIf liCounter < liMaxCounter Then
                If locounts.Average() < liMaxCounter - 3 Then
                  liEnd = lii - 1
                  Exit For
                End If
              End If
            End If

            liLastID = lafSortData(lii)
            liCounter = 1
            liStart = lii

          End If

        Next

      End If

      ' Fallback: the run of equal IDs ending at the last position.
      If liEnd = -1 Then
        liEnd = aoIndexes.Count - 1
        lii = liEnd
        Do
          liStart = lii
          lii -= 1
        Loop While lafSortData(lii) = lafSortData(liEnd)
      End If

      oStartPoint = aoView.GetLocation(aoIndexes.ElementAtOrDefault(liStart), SpatialReference)
      oEndPoint = aoView.GetLocation(aoIndexes.ElementAtOrDefault(liEnd), SpatialReference)

      If oStartPoint.Result = eConversionResult.Success AndAlso oEndPoint.Result = eConversionResult.Success Then
        CenterlineStopEasting.SetValue((oStartPoint.X + oEndPoint.X) / 2.0)
        CenterlineStopNorthing.SetValue((oStartPoint.Y + oEndPoint.Y) / 2.0)
      End If

      ' Clearing the centerline means that if CreateCenterLine later fails, Build sees no
      ' centerline and builds whole-view sublots.
      CenterlineEastings.Resize(0, False)
      CenterlineNorthings.Resize(0, False)
      Return True

    Catch ex As Exception
      Instrumentation.AddException(Of Sublots)(ex)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Uses the locations of the earliest and latest rows; it returns True even when a conversion
  ''' fails, leaving CreateEndpoints to reject invalid coordinates.
  ''' </summary>
  Private Function CreateEndpointsOther(aoView As MachineDataView) As Boolean

    Dim liLocationIndex As Integer = aoView.EarliestIndex.GetValue

    Dim oPoint As ScalarResult = aoView.GetLocation(liLocationIndex, SpatialReference)
    If oPoint.Result = eConversionResult.Success Then
      CenterlineStartEasting.SetValue(oPoint.X)
      CenterlineStartNorthing.SetValue(oPoint.Y)
    End If

    liLocationIndex = aoView.LatestIndex.GetValue
    oPoint = aoView.GetLocation(liLocationIndex, SpatialReference)
    If oPoint.Result = eConversionResult.Success Then
      CenterlineStopEasting.SetValue(oPoint.X)
      CenterlineStopNorthing.SetValue(oPoint.Y)
    End If

    CenterlineEastings.Resize(0, False)
    CenterlineNorthings.Resize(0, False)
    Return True

  End Function

#End Region

  ''' <summary>
  ''' Clusters a random sample of filtered row locations and chains the centroids from the start
  ''' endpoint to the stop endpoint by nearest neighbour. The centerline arrays are written only if
  ''' every conversion succeeds and the first and last hops are under 5000 units.
  ''' </summary>
  Private Sub CreateCenterLine(aoView As MachineDataView, aoIndexes As ArraySegment(Of Integer))

    Dim oResult As ScalarResult

    Dim oClusters As List(Of Cluster)
    Dim lafCenterlineNorthing As List(Of Double)
    Dim lafCenterlineEasting As List(Of Double)

    Dim lfDistance As Double

    Dim laDistance(1) As Double

    If aoView Is Nothing Then Throw New ArgumentNullException(NameOf(aoView))

    Dim loBestMatch As Cluster

    Dim loStartCluster As Cluster
    Dim loEndCluster As Cluster


    ' Get 10% of the ysample indexes at random
    ' 
    '
    Dim laSampleIndexes(aoIndexes.Count \ 10) As Integer
    Dim oRandom As New Random()
    For lii As Integer = 0 To laSampleIndexes.Length - 1
      laSampleIndexes(lii) = aoIndexes.Array(oRandom.Next(aoIndexes.Count))
    Next

    ' Convert all locations to the projection scheme of the centerline
    '
    Dim oResult2 As ArrayResult = aoView.GetLocations(New ArraySegment(Of Integer)(laSampleIndexes), Nothing)

    ' Create the centerline endpoints
    '
    Dim oClusterList As New Collection(Of Cluster)

    oResult = Utils.ConvertLocation(
      CenterlineStartEasting.GetValue(),
      CenterlineStartNorthing.GetValue(),
      SpatialReference,
      oResult2.SpatialReference)

    If (oResult.Result = eConversionResult.Success) Then

      ' The start and end clusters are never placed in oClusterList, so samples never merge into
      ' them.
      loStartCluster = New Cluster(oResult.X, oResult.Y)

      Dim oResult3 As ScalarResult = Utils.ConvertLocation(
        CenterlineStopEasting.GetValue(),
        CenterlineStopNorthing.GetValue(),
        SpatialReference,
        oResult2.SpatialReference)

      If (oResult3.Result = eConversionResult.Success) Then

        loEndCluster = New Cluster(oResult3.X, oResult3.Y)

        '
        ' Create the centerline by clustering the data, we create a point for every cluster of points
        '
        For lii As Integer = 0 To laSampleIndexes.Length - 1

          loBestMatch = Nothing
          laDistance(0) = Double.MaxValue
          laDistance(1) = Double.MaxValue

          ' A sample joins the first cluster in list order whose centroid is under 5 units away.
          ' Otherwise laDistance keeps the two smallest distances, and the smallest of these
          ' survives each update.
          For Each loCluster In oClusterList
            lfDistance = LineLength(loCluster.Centroid.X, loCluster.Centroid.Y, oResult2.X(lii), oResult2.Y(lii))
            If lfDistance < 5.0 Then
              loBestMatch = loCluster
              Exit For
            Else
              If laDistance(0) < laDistance(1) Then
                If lfDistance < laDistance(1) Then laDistance(1) = lfDistance
              Else
                If lfDistance < laDistance(0) Then laDistance(0) = lfDistance
              End If
            End If
          Next

          If loBestMatch Is Nothing Then
            ' A new cluster starts only if every centroid is more than 9 units away. Example:
            ' nearest at 3 joins, nearest at 7 is dropped, nearest at 12 starts a cluster; the
            ' first sample always starts one.
            If laDistance(0) > 9 AndAlso laDistance(1) > 9 Then
              loBestMatch = New Cluster(oResult2.X(lii), oResult2.Y(lii))
              oClusterList.Add(loBestMatch)
            End If
          Else
            loBestMatch.AddPoint(oResult2.X(lii), oResult2.Y(lii))
          End If
        Next

        '
        ' Create a path traversing all the centroids.
        '
        oClusters = New List(Of Cluster)(2 + oClusterList.Count)
        lafCenterlineEasting = New List(Of Double)(2 + oClusterList.Count)
        lafCenterlineNorthing = New List(Of Double)(2 + oClusterList.Count)

        oClusters.Add(loStartCluster)

        Dim loClosest As Cluster = Nothing
        Dim lfClosestDistance As Single
        Dim lfDistanceHolder As Single
        ' Greedy chain: each step appends the remaining cluster nearest to the last one added,
        ' until the list is empty.
        Do While oClusterList.Count <> 0

          loClosest = Nothing
          lfClosestDistance = Single.MaxValue

          For Each item In oClusterList
            lfDistanceHolder = LineLength(oClusters.Last.Centroid, item.Centroid)
            If lfClosestDistance > lfDistanceHolder Then
              lfClosestDistance = lfDistanceHolder
              loClosest = item
            End If
          Next

          oClusters.Add(loClosest)
          oClusterList.Remove(loClosest)

        Loop

        oClusters.Add(loEndCluster)

        ' Trim dirty data on the crossing of the fields.
        '
        If oClusters.Count > 1 Then
          ' The centerline is kept only if both the hop from the start cluster and the hop into
          ' the end cluster are under 5000 units.
          If (LineLength(oClusters(0).Centroid, oClusters(1).Centroid) < 5000) AndAlso
             (LineLength(oClusters.Last.Centroid, oClusters(oClusters.Count - 2).Centroid) < 5000) Then
            For Each oCluster In oClusters
              lafCenterlineEasting.Add(oCluster.Centroid.X)
              lafCenterlineNorthing.Add(oCluster.Centroid.Y)
            Next

            ' Project the points.
            '
            Dim oResult4 As ArrayResult = Projection.ArrayConversion(lafCenterlineEasting.ToArray, lafCenterlineNorthing.ToArray, oResult2.SpatialReference, SpatialReference)

            ' On a failed conversion the centerline arrays keep their earlier (cleared) state.
            If oResult4.Result = eConversionResult.Success Then
              CenterlineNorthings.SetValues(oResult4.Y)
              CenterlineEastings.SetValues(oResult4.X)
            End If
          End If
        End If

      End If

    End If

  End Sub


End Class
