' Caches per-zoom tile assignments and per-measurement color arrays for a MachineDataView and
' combines them into FileMap objects. CreateGetFileMap is the entry point. On its first call it
' projects every location into Web Mercator tile units once; then it builds or reuses a color map
' keyed by measurement, a ZoomMap keyed by zoom level, and a FileMap keyed by measurement, view
' key and zoom. Intermediate arrays live in TG arrays on the workspace temp path and are released
' by Dispose. ClearByData drops one measurement's colors and file maps so they are rebuilt, and
' keeps zoom maps and coordinates.
Imports System.Drawing
Imports LORDATIX.Arrays
Imports LORDATIX.Collections
Imports LORDATIX.GeoFramework
Imports LORDATIX.Geometry
Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports Norrilia.Readers

''' <summary>
''' Class that takes data from Norrilia arrays and chops them up by zoomlevel.
''' </summary>
Friend NotInheritable Class FileMapManager : Implements IDisposable
  ''' <summary>
  ''' X of every location after CreatePixelCoordinates, indexed by location number: Web Mercator
  ''' easting shifted to the western edge and divided by 256.
  ''' </summary>
  Private _AllDataX As New TGDoubleArray(Workspace.TempPath)
  Private ReadOnly Property AllDataX() As TGDoubleArray
    Get
      Return _AllDataX
    End Get
  End Property

  ''' <summary>
  ''' Matching Y values, negated so they grow southward from the northern edge of the Web Mercator
  ''' extent.
  ''' </summary>
  Private _AllDataY As New TGDoubleArray(Workspace.TempPath)
  Private ReadOnly Property AllDataY() As TGDoubleArray
    Get
      Return _AllDataY
    End Get
  End Property

  ''' <summary>
  ''' Color per location, keyed by measurement name, with the view key appended for calculated
  ''' measurements.
  ''' </summary>
  Private _ColorMappings As New Dictionary(Of String, TGInt32Array)
  Private ReadOnly Property ColorMappings() As Dictionary(Of String, TGInt32Array)
    Get
      Return _ColorMappings
    End Get
  End Property

  ''' <summary>
  ''' Finished maps keyed as measurement|view key|zoom level; ClearByData relies on the measurement
  ''' name being the key's prefix.
  ''' </summary>
  Private _FileMaps As New Dictionary(Of String, FileMap)
  Private ReadOnly Property FileMaps() As Dictionary(Of String, FileMap)
    Get
      Return _FileMaps
    End Get
  End Property

  ''' <summary>
  ''' Tile assignments per zoom level; they depend only on locations, so every measurement at that
  ''' zoom shares one.
  ''' </summary>
  Private _ZoomMappings As New Dictionary(Of Integer, ZoomMap)
  Private ReadOnly Property ZoomMappings() As Dictionary(Of Integer, ZoomMap)
    Get
      Return _ZoomMappings
    End Get
  End Property

  Friend Sub New()

  End Sub

#Region "  IDisposable Support  "
  Private disposedValue As Boolean ' To detect redundant calls

  ''' <summary>
  ''' Disposes each cached array and map, then empties the dictionaries; the flag makes repeat calls
  ''' do nothing.
  ''' </summary>
  Private Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        If AllDataX IsNot Nothing Then AllDataX.Dispose()
        If AllDataY IsNot Nothing Then AllDataY.Dispose()

        For Each loItem As FileMap In FileMaps.Values
          If loItem IsNot Nothing Then loItem.Dispose()
        Next

        FileMaps.Clear()

        For Each loItem As ZoomMap In ZoomMappings.Values
          If loItem IsNot Nothing Then loItem.Dispose()
        Next

        ZoomMappings.Clear()

        For Each loItem As TGInt32Array In ColorMappings.Values
          If loItem IsNot Nothing Then loItem.Dispose()
        Next

        ColorMappings.Clear()
      End If
    End If
    Me.disposedValue = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

  ''' <summary>
  ''' Runs from CreateGetFileMap while the coordinate arrays are empty. If the projection fails
  ''' nothing is stored, so the arrays stay empty and the next call retries.
  ''' </summary>
  Private Sub CreatePixelCoordinates(aoView As MachineDataView)
    Dim loResult As ArrayResult = aoView.GetLocations()
    If (Projection.ConvertArray(loResult.SpatialReference, KnownSpatialReferences.WebMercator, loResult.X, loResult.Y)) Then
      For I As Integer = 0 To loResult.Length - 1
        ' 20037508.3427892 is half the Web Mercator world width, so adding it moves the origin to
        ' the western edge. Dividing by 256 means a later multiply by 1/metersPerPixel yields tile
        ' units. Y is negated so rows count down from the north.
        loResult.X(I) = (loResult.X(I) + 20037508.3427892) / 256
        loResult.Y(I) = -(loResult.Y(I) - 20037508.3427892) / 256
      Next
      AllDataX.SetValues(loResult.X)
      AllDataY.SetValues(loResult.Y)
    End If
  End Sub

  ''' <summary>
  ''' Creates or returns a FileMap for a specific data source and zoom level.
  ''' </summary>
  Friend Function CreateGetFileMap(aoDataView As MachineDataView, aoLegend As DataLegend, aiZoomLevel As Integer) As FileMap
    Dim loFileMap As FileMap = Nothing
    Dim lsKey As String
    Dim loZoomMapping As ZoomMap = Nothing
    If (aoLegend Is Nothing) Then Throw New ArgumentNullException("aoLegend")
    ' Coordinates come from the first view passed in and are reused for later views and zoom
    ' levels.
    If (AllDataX.Length = 0) AndAlso (AllDataY.Length = 0) Then
      CreatePixelCoordinates(aoDataView)
    End If
    lsKey = String.Format("{0}|{1}|{2}", aoLegend.Measurement, aoDataView.Key, aiZoomLevel)
    ' Only a missing file map triggers building; a Nothing result is not cached, so a later call
    ' tries again.
    If Not (FileMaps.TryGetValue(lsKey, loFileMap)) Then
      Dim loColorMap As TGInt32Array = CreateGetColorMap(aoLegend, aoDataView)
      ' A ZoomMap is Nothing when its lists would overflow; CreateFileMap then returns Nothing
      ' too.
      If Not (ZoomMappings.TryGetValue(aiZoomLevel, loZoomMapping)) Then
        loZoomMapping = CreateZoomMapping(aiZoomLevel, aoDataView)
      End If
      loFileMap = CreateFileMap(loColorMap, aoLegend, aoDataView, aiZoomLevel, loZoomMapping)
      If (loFileMap Is Nothing = False) Then
        FileMaps.Add(lsKey, loFileMap)
      End If
    End If
    Return loFileMap
  End Function

  Private Function CreateGetColorMap(aoLegend As DataLegend, aoView As MachineDataView) As TGInt32Array
    Dim laColorValues() As Int32
    Dim loColorMap As TGInt32Array = Nothing
    Dim lsKey As String = aoLegend.Measurement.ToString()

    ' Calculated measurements depend on the view, so their colors are cached per view; other
    ' measurements share one entry across views.
    If MachineDataView.IsCalculation(aoLegend.Measurement) Then lsKey += "-" & aoView.Key
    If Not (ColorMappings.TryGetValue(lsKey, loColorMap)) Then
      laColorValues = CreateColorMap(aoLegend, aoView)
      loColorMap = New TGInt32Array(Workspace.TempPath)
      loColorMap.SetValues(laColorValues)
      ColorMappings.Add(lsKey, loColorMap)
    End If
    Return loColorMap
  End Function

  Private Shared Function CreateColorMap(aoLegend As DataLegend, aoView As MachineDataView) As Integer()
    Dim laColorValues() As Int32 = Nothing
    ' Bool1 is read as integers; every other measurement is read as singles.
    If (aoLegend.Measurement = eDataSource.Bool1) Then

      Dim laDataValues() As Int32 = aoView.GetDataInt32(aoLegend.Measurement)
      If (laDataValues IsNot Nothing AndAlso laDataValues.Length > 0) Then
        laColorValues = aoLegend.ValuesToColors(laDataValues)
      End If
    Else
      Dim laDataUnits As eUnit
      Dim laDataValues() As Single
      ' Both branches read the same data; they differ only in whether the data's unit is passed on
      ' to ValuesToColors.
      If (aoLegend.MeasurementUnit = eUnit.None) Then
        Dim loResultData As ValueTuple(Of Single(), LORDATIX.Units.eUnit) = aoView.GetDataSingle(aoLegend.Measurement)
        laDataValues = loResultData.Item1
        laDataUnits = eUnit.None
      Else
        Dim loResultData As ValueTuple(Of Single(), LORDATIX.Units.eUnit) = aoView.GetDataSingle(aoLegend.Measurement)
        laDataValues = loResultData.Item1
        laDataUnits = loResultData.Item2
      End If
      ' Missing or empty data leaves the result Nothing.
      If (laDataValues?.Length > 0) Then
        laColorValues = aoLegend.ValuesToColors(laDataValues, laDataUnits)
      End If
    End If

    Return laColorValues
  End Function

  ''' <summary>
  ''' Assigns each location to its tile at this zoom, plus the neighbouring tiles whose edge it lies
  ''' near, and caches the result in ZoomMappings. Entries go into three parallel lists (location,
  ''' tile X, tile Y), so one location can appear up to four times.
  ''' </summary>
  Private Function CreateZoomMapping(aiZoomLevel As Integer, aoView As MachineDataView) As ZoomMap
    Dim ldDistanceX, ldDistanceY As Double
    Dim laDataX() As Double
    Dim laDataY() As Double
    Dim ldMetersPerPixel As Double
    Dim ldScaleFactor As Double
    Dim loResult As ZoomMap
    Dim laLocationIndex() As Int32 = aoView.GetIndex(DataViewIndex.All).Array
    Dim liGuess As Int32
    Dim laZoomLocations As FixedList(Of Integer)
    Dim laZoomX As FixedList(Of Integer)
    Dim laZoomY As FixedList(Of Integer)

    ' Capacity starts at 120% of the location count, at least 20; e.g. 1000 locations give 1200.
    ' If that would not fit in an Integer, no map is made.
    If 1.2 * laLocationIndex.Length < Integer.MaxValue Then
      liGuess = Math.Max(CInt(1.2 * laLocationIndex.Length), 20)
    Else
      Return Nothing
    End If

    ldMetersPerPixel = Utils.CalculateMetersPerPixel(aiZoomLevel)
    ldScaleFactor = CreateWebUTMScaleFactor(aoView)

    If aiZoomLevel < 20 Then
      ldScaleFactor *= 2 ^ (20 - aiZoomLevel)
    End If

    ' The margin is half the footprint width, converted to Web Mercator meters and scaled by 2^(20
    ' - zoom). It is then divided by a tile's width in meters (256 × metersPerPixel), which gives
    ' a fraction of a tile. E.g. 0.1 means points within a tenth of a tile of an edge also go to
    ' the neighbour.
    ldDistanceX = aoView.FootprintMeters.Width / 2
    ldDistanceX *= ldScaleFactor
    ldDistanceX = ldDistanceX / (ldMetersPerPixel * 256)

    ' Far-edge threshold: with a margin of 0.1, fractions above 0.9 count as near the right or
    ' bottom edge.
    ldDistanceY = 1 - ldDistanceX

    laDataX = AllDataX.GetValues()
    laDataY = AllDataY.GetValues()

    ' After this scaling each value is a tile coordinate: the integer part is the tile column or
    ' row, the fraction the position inside it.
    MultiplyByScalar(1 / ldMetersPerPixel, laDataX, laDataX)
    MultiplyByScalar(1 / ldMetersPerPixel, laDataY, laDataY)

    laZoomX = New FixedList(Of Integer)(liGuess)
    laZoomY = New FixedList(Of Integer)(liGuess)
    laZoomLocations = New FixedList(Of Integer)(liGuess)

    'There's an outside chance that the number of tiles at this zoom level is about to exceed the amount allocated in the
    'initial load. The +20 accounts for odd rounding errors and tiles on the edge between tiles that increase the count.
    Dim liCutOff As Integer = liGuess - 20
    ' With the minimum capacity of 20 the cutoff would be 0, so 16 is used, still leaving room for
    ' one location's four entries.
    If liCutOff <= 0 Then liCutOff = liGuess - 4

    For I As Integer = 0 To laLocationIndex.Length - 1

      ' We've somehow managed to deplete the count numbers, resize the container
      ' then continue on.
      If laZoomLocations.Count > liCutOff Then
        ' Capacity grows by half again with the same 20-entry headroom; each location adds at most
        ' four entries, so the unchecked adds below stay within capacity.
        If 1.5 * liGuess < Integer.MaxValue Then
          liGuess = CInt(1.5 * liGuess)
          liCutOff = liGuess - 20

          laZoomX.Resize(liGuess)
          laZoomY.Resize(liGuess)
          laZoomLocations.Resize(liGuess)
        Else
          ' Growth would overflow: a cutoff of 0 marks the failure so the method returns Nothing.
          liCutOff = 0
          Exit For
        End If
      End If

      Dim liLocation As Integer
      Dim liTileX As Integer
      Dim ldTileX As Double

      liLocation = laLocationIndex(I)

      ' Truncate splits the coordinate into tile number and in-tile fraction; values too large for
      ' an Integer are skipped.
      ldTileX = Math.Truncate(laDataX(liLocation))
      If Not (ldTileX > Integer.MaxValue) Then
        Dim ldTileY As Double
        Dim liTileY As Integer

        ldTileY = Math.Truncate(laDataY(liLocation))
        If Not (ldTileY > Integer.MaxValue) Then
          liTileX = CInt(ldTileX)
          ldTileX = laDataX(liLocation) - ldTileX
          liTileY = CInt(ldTileY)
          ldTileY = laDataY(liLocation) - ldTileY

          ' Every location is first added to its own tile.
          laZoomLocations.UnsafeAdd(liLocation)
          laZoomX.UnsafeAdd(liTileX)
          laZoomY.UnsafeAdd(liTileY)
          ' Near the left edge: also add the left neighbour, and if it is also near the top or
          ' bottom, add the vertical and diagonal neighbours too. E.g. with margin 0.1, fractions
          ' (0.05, 0.95) add tiles (x-1, y), (x-1, y+1) and (x, y+1).
          If ldTileX < ldDistanceX Then
            If ldTileY < ldDistanceX Then
              laZoomLocations.UnsafeAdd(liLocation)
              laZoomX.UnsafeAdd(liTileX - 1)
              laZoomY.UnsafeAdd(liTileY)
              laZoomLocations.UnsafeAdd(liLocation)
              laZoomX.UnsafeAdd(liTileX - 1)
              laZoomY.UnsafeAdd(liTileY - 1)
              laZoomLocations.UnsafeAdd(liLocation)
              laZoomX.UnsafeAdd(liTileX)
              laZoomY.UnsafeAdd(liTileY - 1)
            ElseIf ldTileY > ldDistanceY Then
              laZoomLocations.UnsafeAdd(liLocation)
              laZoomX.UnsafeAdd(liTileX - 1)
              laZoomY.UnsafeAdd(liTileY)
              laZoomLocations.UnsafeAdd(liLocation)
              laZoomX.UnsafeAdd(liTileX - 1)
              laZoomY.UnsafeAdd(liTileY + 1)
              laZoomLocations.UnsafeAdd(liLocation)
              laZoomX.UnsafeAdd(liTileX)
              laZoomY.UnsafeAdd(liTileY + 1)
            Else
              laZoomLocations.UnsafeAdd(liLocation)
              laZoomX.UnsafeAdd(liTileX - 1)
              laZoomY.UnsafeAdd(liTileY)
            End If
          ElseIf ldTileX > ldDistanceY Then
            If ldTileY < ldDistanceX Then
              laZoomLocations.UnsafeAdd(liLocation)
              laZoomX.UnsafeAdd(liTileX)
              laZoomY.UnsafeAdd(liTileY - 1)
              laZoomLocations.UnsafeAdd(liLocation)
              laZoomX.UnsafeAdd(liTileX + 1)
              laZoomY.UnsafeAdd(liTileY - 1)
              laZoomLocations.UnsafeAdd(liLocation)
              laZoomX.UnsafeAdd(liTileX + 1)
              laZoomY.UnsafeAdd(liTileY)
            ElseIf ldTileY > ldDistanceY Then
              laZoomLocations.UnsafeAdd(liLocation)
              laZoomX.UnsafeAdd(liTileX)
              laZoomY.UnsafeAdd(liTileY + 1)
              laZoomLocations.UnsafeAdd(liLocation)
              laZoomX.UnsafeAdd(liTileX + 1)
              laZoomY.UnsafeAdd(liTileY + 1)
              laZoomLocations.UnsafeAdd(liLocation)
              laZoomX.UnsafeAdd(liTileX + 1)
              laZoomY.UnsafeAdd(liTileY)
            Else
              laZoomLocations.UnsafeAdd(liLocation)
              laZoomX.UnsafeAdd(liTileX + 1)
              laZoomY.UnsafeAdd(liTileY)
            End If
          ElseIf ldTileY < ldDistanceX Then
            laZoomLocations.UnsafeAdd(liLocation)
            laZoomX.UnsafeAdd(liTileX)
            laZoomY.UnsafeAdd(liTileY - 1)
          ElseIf ldTileY > ldDistanceY Then
            laZoomLocations.UnsafeAdd(liLocation)
            laZoomX.UnsafeAdd(liTileX)
            laZoomY.UnsafeAdd(liTileY + 1)
          End If

        End If
      End If
    Next

    ' Only a loop that finished without overflow produces a map; it is cached for this zoom so
    ' later measurements reuse it.
    If liCutOff > 0 Then
      Dim laSpeed() As Single = Nothing
      ' Speed values, when the view has them, go into the ZoomMap's last constructor argument.
      If aoView.HasData(eDataSource.Speed) Then laSpeed = aoView.GetDataSingle(eDataSource.Speed).Item1
      loResult = New ZoomMap(laZoomX.Count, laZoomX.AsSegment, laZoomY.AsSegment, laZoomLocations.AsSegment, laDataX, laDataY, laSpeed)
      ZoomMappings.Add(aiZoomLevel, loResult)
      Return loResult
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Builds a FileMap from a zoom map and color array. Each zoom entry gets its location's color,
  ''' or -1 when the view's filter excludes that location, and the footprint is converted to pixels
  ''' at this zoom.
  ''' </summary>
  Private Shared Function CreateFileMap(aoColorMap As TGInt32Array, aoLegend As DataLegend, aoDataView As MachineDataView, aiZoomLevel As Integer, aoZoomMap As ZoomMap) As FileMap
    Dim foErgDataView As ScalarResult
    Dim foBegDataView As ScalarResult
    Dim ldMetersPerPixel As Double
    Dim ldScaleFactor As Double
    Dim laViewIndex() As Int32
    Dim laZoomIndex() As Int32
    Dim laColorMap() As Int32
    Dim loFileSize As SizeF

    ' Returns Nothing for an empty color map or view, a missing zoom map, or a failed scale-factor
    ' projection.
    If (aoColorMap.Length = 0 OrElse aoDataView.DataLength = 0 OrElse aoZoomMap Is Nothing) Then Return Nothing

    ldScaleFactor = CreateWebUTMScaleFactor(aoDataView)
    If (Double.IsNaN(ldScaleFactor)) Then Return Nothing

    laZoomIndex = aoZoomMap.Index.GetValues()
    laColorMap = aoColorMap.GetValues()
    laViewIndex = aoDataView.GetIndex(DataViewIndex.Filtered).Array

    ' Locations of the earliest and latest records are passed to FileMap.Update along with the
    ' colors.
    foBegDataView = aoDataView.GetLocation(aoDataView.EarliestIndex.GetValue)
    foErgDataView = aoDataView.GetLocation(aoDataView.LatestIndex.GetValue)

    ' Sorting allows each zoom entry to be tested with a binary search.
    Array.Sort(laViewIndex)

    ' One slot per zoom-map entry, in the zoom map's tile-sorted order, so it lines up with the
    ' ZoomMap's tile and pixel arrays.
    Dim liResult(laZoomIndex.Length - 1) As Int32

    'Loop through the index values of the zoom map and keep only those that pass the filter set up by the user
    For I As Integer = 0 To laZoomIndex.Length - 1
      If Array.BinarySearch(laViewIndex, 0, laViewIndex.Length, laZoomIndex(I)) < 0 Then
        liResult(I) = -1
        Continue For
      End If

      liResult(I) = laColorMap(laZoomIndex(I))

    Next

    ldMetersPerPixel = Utils.CalculateMetersPerPixel(aiZoomLevel)
    ' Same footprint scaling as the margin in CreateZoomMapping, but without halving. E.g. a 4 m
    ' footprint with scale 1 at zoom 18 becomes 4 × 4 = 16, then is divided by metersPerPixel.
    loFileSize = aoDataView.FootprintMeters
    loFileSize.Width = CSng(ldScaleFactor * loFileSize.Width)
    loFileSize.Height = CSng(ldScaleFactor * loFileSize.Height)

    If aiZoomLevel < 20 Then
      loFileSize.Width = CSng(loFileSize.Width * (2 ^ (20 - aiZoomLevel)))
      loFileSize.Height = CSng(loFileSize.Height * (2 ^ (20 - aiZoomLevel)))
    End If

    loFileSize.Width = CSng(loFileSize.Width / ldMetersPerPixel)
    loFileSize.Height = CSng(loFileSize.Height / ldMetersPerPixel)

    Dim loMap As FileMap = New FileMap(aiZoomLevel, loFileSize.Height, loFileSize.Width, aoLegend.Colors(), aoZoomMap)
    loMap.Update(liResult, foBegDataView, foErgDataView)
    Return loMap
  End Function

  ''' <summary>
  ''' Drops cached colors and file maps whose key starts with the measurement name, so they are
  ''' rebuilt on the next request; zoom maps and coordinates are kept.
  ''' </summary>
  Friend Sub ClearByData(aiMeasurement As eDataSource)
    Dim lsPrefix As String = aiMeasurement.ToString()

    ' Reverse buffers the keys before yielding them, so removing entries inside the loop doesn't
    ' break the enumeration.
    For Each loKey As String In ColorMappings.Keys.Reverse
      If (loKey.StartsWith(lsPrefix)) Then
        ColorMappings(loKey).Dispose()
        ColorMappings.Remove(loKey)
      End If
    Next

    For Each loKey As String In FileMaps.Keys.Reverse
      If (loKey.StartsWith(lsPrefix)) Then
        FileMaps(loKey).Dispose()
        FileMaps.Remove(loKey)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Estimates how many Web Mercator meters one unit of the view's coordinates spans near its first
  ''' location. That point and one offset by (+1, +1) are projected, and their distance is divided
  ''' by 1.41421, about √2, the unprojected diagonal; e.g. 2.828 gives 2. Returns 1 when the view is
  ''' already Web Mercator, NaN if either projection fails.
  ''' </summary>
  Private Shared Function CreateWebUTMScaleFactor(aoView As MachineDataView) As Double
    If (aoView.SpatialReference.Matches(KnownSpatialReferences.WebMercator, False)) Then Return 1
    Dim ScalarResult1 As ScalarResult = aoView.GetLocation(0)
    Dim ScalarResult2 As ScalarResult = Projection.ScalarConversion(ScalarResult1.X + 1, ScalarResult1.Y + 1, ScalarResult1.SpatialReference, KnownSpatialReferences.WebMercator)
    If (ScalarResult2.Result = eConversionResult.Failed) Then Return Double.NaN
    ScalarResult1 = Projection.ScalarConversion(ScalarResult1.X, ScalarResult1.Y, ScalarResult1.SpatialReference, KnownSpatialReferences.WebMercator)
    If (ScalarResult1.Result = eConversionResult.Failed) Then Return Double.NaN
    Return GeometryUtils.LineLength(ScalarResult1.X, ScalarResult1.Y, ScalarResult2.X, ScalarResult2.Y) / 1.41421
  End Function

  ''' <summary>
  ''' Returns the sizes of the color, file map and zoom caches.
  ''' </summary>
  Friend Function ReportStats() As (colors As Integer, filemaps As Integer, zooms As Integer)
    Return (ColorMappings.Count, FileMaps.Count, ZoomMappings.Count)
  End Function
End Class
