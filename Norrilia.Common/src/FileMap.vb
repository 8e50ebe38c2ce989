' Pairs per-point legend color indexes with a ZoomMap that supplies tile and pixel mappings and
' headings, and cuts them into TileMap slices for drawing. Update must run before the extent,
' center and end points mean anything: it stores the color indexes, then scans only the colored
' points to find the pixel extent and center. It also records the start and stop points,
' converting them to GRS80 unless the start point is already Web Mercator. GetTile reads the
' ZoomMap's index range for a tile key and turns each index into a legend color, where -1 means no
' color. Dispose releases the color index array, and ContainsTile returns False afterwards.
Imports LORDATIX
Imports LORDATIX.GeoFramework
Imports LORDATIX.Properties

Public NotInheritable Class FileMap
    Implements IDisposable

    Private disposedValue As Boolean

    ''' <summary>
    ''' Legend colors are looked up by the values stored in ColorIndex; -1 is never used as an
    ''' index.
    ''' </summary>
    Private ReadOnly moLegendColors() As Drawing.Color

    Private moCenter As PointD
    Private mFirstPoint As PointD
    Private mLastPoint As PointD
    Private moExtentPixels As Drawing.SizeF

    Private ReadOnly Property ColorIndex As TGInt32Array
    Public Property ShowOnlyFiltered As Boolean
    Public ReadOnly Property ZoomLevel As Integer
    Public ReadOnly Property PlotLength As Single
    Public ReadOnly Property PlotWidth As Single
    Public ReadOnly Property ZoomMap() As ZoomMap

    ''' <summary>
    ''' As the default property, Me(key) returns the first point index of that tile in the ZoomMap
    ''' arrays.
    ''' </summary>
    Default Friend ReadOnly Property TileStart(asKey As String) As Integer
        Get
            Return ZoomMap(asKey)
        End Get
    End Property
    Private ReadOnly Property TileStop(asKey As String) As Integer
        Get
            Return ZoomMap.TileStop(asKey)
        End Get
    End Property

    Public Property Center As PointD
        Get
            Return moCenter
        End Get
        Private Set(value As PointD)
            moCenter = value
        End Set
    End Property

    Public Property FirstPoint As PointD
        Get
            Return mFirstPoint
        End Get
        Private Set(value As PointD)
            mFirstPoint = value
        End Set
    End Property

    Public Property LastPoint As PointD
        Get
            Return mLastPoint
        End Get
        Private Set(value As PointD)
            mLastPoint = value
        End Set
    End Property

    Public Property ExtentPixels As Drawing.SizeF
        Get
            Return moExtentPixels
        End Get
        Private Set(value As Drawing.SizeF)
            moExtentPixels = value
        End Set
    End Property

    Public Sub New(ByVal aiZoomLevel As Integer, ByVal afPlotLength As Single, ByVal afPlotWidth As Single, ByVal aoColors() As Drawing.Color, ByVal aZoomMap As ZoomMap)
        _ZoomLevel = aiZoomLevel
        _PlotLength = afPlotLength
        _PlotWidth = afPlotWidth
        moLegendColors = aoColors
        _ZoomMap = aZoomMap

        ' Negative infinity marks the end points as unset until Update assigns them.
        FirstPoint = New PointD(Double.NegativeInfinity, Double.NegativeInfinity)
        LastPoint = New PointD(Double.NegativeInfinity, Double.NegativeInfinity)
        ' The color index array is created with the workspace temp path and must be released
        ' through Dispose.
        _ColorIndex = New TGInt32Array(Workspace.TempPath)
    End Sub

    Private Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ColorIndex.Dispose()
            End If
        End If
        ' The flag is set even on a second call, so later ContainsTile calls return False.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The range is inclusive. For example, a start of 100 and a stop of 149 give a tile of 50
    ''' points, and the color and coordinate arrays line up by offset.
    ''' </summary>
    Public Function GetTile(ByVal asTileXYKey As String) As TileMap
        Dim liStart As Integer = Me(asTileXYKey)
        Dim liStop As Integer = TileStop(asTileXYKey)

        Dim aiColorIndex() = ColorIndex.GetValues(liStart, liStop)
        Dim oRetval = New TileMap With {
            .Length = liStop - liStart + 1,
            .X = ZoomMap.PixelMappingX.GetValues(liStart, liStop),
            .Y = ZoomMap.PixelMappingY.GetValues(liStart, liStop),
            .Heading = ZoomMap.Heading.GetValues(liStart, liStop)
        }
        ReDim oRetval.Color(oRetval.Length - 1)
        For liData As Integer = 0 To aiColorIndex.Length - 1
            ' An index of -1 means the point is not colored and becomes Color.Empty.
            If aiColorIndex(liData) = -1 Then
                oRetval.Color(liData) = Drawing.Color.Empty
            Else
                oRetval.Color(liData) = moLegendColors(aiColorIndex(liData))
            End If
        Next

        Return oRetval
    End Function

    Public Function ContainsTile(ByVal asTileXYKey As String) As Boolean
        If disposedValue Then
            Return False
        Else
            Return ZoomMap.ContainsTile(asTileXYKey)
        End If
    End Function

    ''' <summary>
    ''' Expects aiColorIndexes to be aligned with the ZoomMap mapping arrays, one entry per point,
    ''' because both scans index them with the same loop variable.
    ''' </summary>
    Friend Sub Update(aiColorIndexes() As Integer, aoStartPoint As ScalarResult, aoStopPoint As ScalarResult)
        Dim lfMetersPerPixel As Double = Utils.CalculateMetersPerPixel(ZoomLevel)
        ColorIndex.SetValues(aiColorIndexes)

        Dim aiTileX() = ZoomMap.TileMappingX.GetValues()
        Dim aifPixelX() = ZoomMap.PixelMappingX.GetValues()
        Dim lfMinX As Single = Single.MaxValue
        Dim liMinTileX As Integer = Integer.MaxValue
        Dim lfMaxX As Single = Single.MinValue
        Dim liMaxTileX As Integer = Integer.MinValue
        For liIndex As Integer = 0 To aiTileX.Length - 1
            If aiColorIndexes(liIndex) <> -1 Then
                ' The tile is compared first and the pixel only breaks ties within a tile. For
                ' example, tile 3 at pixel 200 beats tile 4 at pixel 10 as the minimum.
                If liMinTileX > aiTileX(liIndex) OrElse (liMinTileX = aiTileX(liIndex) AndAlso lfMinX > aifPixelX(liIndex)) Then
                    liMinTileX = aiTileX(liIndex)
                    lfMinX = aifPixelX(liIndex)
                End If
                If liMaxTileX < aiTileX(liIndex) OrElse (liMaxTileX = aiTileX(liIndex) AndAlso aifPixelX(liIndex) > lfMaxX) Then
                    liMaxTileX = aiTileX(liIndex)
                    lfMaxX = aifPixelX(liIndex)
                End If
            End If
        Next

        Dim aiTileY() = ZoomMap.TileMappingY.GetValues
        Dim aifPixelY() = ZoomMap.PixelMappingY.GetValues
        Dim lfMinY As Single = Single.MaxValue
        Dim liMinTileY As Integer = Integer.MaxValue
        Dim lfMaxY As Single = Single.MinValue
        Dim liMaxTileY As Integer = Integer.MinValue
        ' If no colored point was found, the X sentinels are still in place, so the Y scan is
        ' skipped and nothing below changes.
        If lfMaxX <> Single.MinValue AndAlso lfMinX <> Single.MaxValue Then
            For liIndex As Integer = 0 To aiTileY.Length - 1
                If aiColorIndexes(liIndex) <> -1 Then
                    ' Same tile-then-pixel rule as the X scan. Because the starting minimum tile
                    ' is Integer.MaxValue, the first colored point always takes the ElseIf branch.
                    If liMinTileY = aiTileY(liIndex) Then
                        If aifPixelY(liIndex) < lfMinY Then
                            lfMinY = aifPixelY(liIndex)
                        End If
                    ElseIf liMinTileY > aiTileY(liIndex) Then
                        liMinTileY = aiTileY(liIndex)
                        lfMinY = aifPixelY(liIndex)
                    End If

                    If liMaxTileY = aiTileY(liIndex) Then
                        If aifPixelY(liIndex) > lfMaxY Then
                            lfMaxY = aifPixelY(liIndex)
                        End If
                    ElseIf liMaxTileY < aiTileY(liIndex) Then
                        liMaxTileY = aiTileY(liIndex)
                        lfMaxY = aifPixelY(liIndex)
                    End If
                End If
            Next
        End If

        If lfMinY <> Single.MaxValue AndAlso lfMaxY <> Single.MinValue Then
            ' Each width works as global pixel max minus min plus one, where a global pixel is
            ' tile*256 + pixel. For example, X from tile 2 pixel 10 (522) to tile 3 pixel 5 (773)
            ' gives 252. The height formula reduces to the same form: a single tile with Y from 20
            ' to 100 gives 256 - 20 - 155 = 81.
            ExtentPixels = New Drawing.SizeF(liMaxTileX * 256 + lfMaxX - liMinTileX * 256 - lfMinX + 1,
                ((liMaxTileY - liMinTileY + 1) * 256) - lfMinY - (255 - lfMaxY))

            ' The center is the midpoint of the global pixel range times meters per pixel,
            ' measured from the constant offset. Y is subtracted because pixel rows increase
            ' downward.
            Dim lfCenterX As Double = -20037508.3427892 + lfMetersPerPixel * (liMaxTileX * 256 + lfMaxX + liMinTileX * 256 + lfMinX) * 0.5
            Dim lfCenterY As Double = 20037508.3427892 - lfMetersPerPixel * (liMaxTileY * 256 + lfMaxY + liMinTileY * 256 + lfMinY) * 0.5

            ' When the start point is already Web Mercator, all three values stay in that system
            ' and no conversion is attempted.
            If aoStartPoint.SpatialReference.Matches(KnownSpatialReferences.WebMercator, False) Then
                Center = New PointD(lfCenterX, lfCenterY)
                FirstPoint = New PointD(aoStartPoint.X, aoStartPoint.Y)
                LastPoint = New PointD(aoStopPoint.X, aoStopPoint.Y)

                Exit Sub
            End If


            ' Each conversion is applied only on success, so a failed conversion leaves the
            ' previous value, or the negative-infinity default, in place.
            Dim loResult = Projection.ScalarConversion(lfCenterX, lfCenterY, KnownSpatialReferences.WebMercator, KnownSpatialReferences.GRS80)
            If loResult.Result = eConversionResult.Success Then
                Center = New PointD(loResult.X, loResult.Y)
            End If

            ' The start and stop points are converted from their own spatial reference, which can
            ' differ from the center's.
            loResult = Projection.ScalarConversion(aoStartPoint.X, aoStartPoint.Y, aoStartPoint.SpatialReference, KnownSpatialReferences.GRS80)
            If loResult.Result = eConversionResult.Success Then
                FirstPoint = New PointD(loResult.X, loResult.Y)
            End If

            loResult = Projection.ScalarConversion(aoStopPoint.X, aoStopPoint.Y, aoStopPoint.SpatialReference, KnownSpatialReferences.GRS80)
            If loResult.Result = eConversionResult.Success Then
                LastPoint = New PointD(loResult.X, loResult.Y)
            End If

        End If


    End Sub

End Class
