' Serves map tiles for one zoom level from a FileMap by drawing each tile on demand with GDI+ and
' keeping the result as PNG bytes. The map control asks GetCachedTile for a tile. That method
' answers from its own dictionary, or calls RenderTile when the FileMap has data for the key, then
' hands out a read-only stream over the stored bytes. RenderTile draws each point either as an
' axis-aligned rectangle or, when headings exist, as a rotated rectangle. It does this in two
' passes: points with Color.Empty are drawn gray when ShowOnlyFiltered is False, and then all
' coloured points are drawn on top.
Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports LORDATIX
Imports Telerik.Windows.Controls.Map
Imports Norrilia.Common
Imports Norrilia.Readers

'''<summary>
''' Eine currentMapSource, die Daten aus der Rechnerungsdatei einliest und Tiles bereit stellt
''' </summary>
Friend NotInheritable Class CustomTiledMapSource : Inherits TiledMapSource

    ''' <summary>
    ''' Source of the points, the zoom level, the plot size and the extent; it is fixed for the
    ''' lifetime of the instance.
    ''' </summary>
    Private ReadOnly moFileMap As FileMap
    ''' <summary>
    ''' Rendered tiles as PNG bytes, keyed by the same string used for FileMap.ContainsTile and
    ''' GetTile; entries are only added, never replaced.
    ''' </summary>
    Private ReadOnly moTileByteArrays As Dictionary(Of String, Byte())
    ''' <summary>
    ''' When True (the default), the gray pass for points without a colour is skipped.
    ''' </summary>
    Friend Property ShowOnlyFiltered As Boolean = True

    Friend Sub New(aoFileMap As FileMap)
        ' Minimum and maximum zoom are both the file's zoom level, and tiles are 256 by 256 pixels
        ' to match the bitmaps RenderTile creates.
        MyBase.New(aoFileMap.ZoomLevel, aoFileMap.ZoomLevel, 256, 256)
        ' Base-class caching is switched off because tiles are kept in moTileByteArrays instead.
        Me.IsTileCachingEnabled = False
        ' Gives every instance a distinct id.
        Me.UniqueId = Guid.NewGuid().ToString("D", Globalization.CultureInfo.CurrentCulture)
        Me.moTileByteArrays = New Dictionary(Of String, Byte())
        Me.moFileMap = aoFileMap
    End Sub

    Public Overrides Sub Initialize()
        ' There is nothing to load asynchronously, so initialization is reported complete at once.
        Me.RaiseInitializeCompleted()
    End Sub

    Protected Overrides Function GetCachedTile(tileLevel As Integer, tilePositionX As Integer, tilePositionY As Integer) As Stream
        'geht immer von 0|0 aus, egal der tatsächliche Pan-Offset ist!
        If Me.ConvertTileToZoomLevel(tileLevel) = Me.moFileMap.ZoomLevel Then
            ' Invariant formatting keeps the key independent of the user's culture.
            Dim lsTileKey As String = ReaderUtils.CreateKey(tilePositionX.ToString(Globalization.CultureInfo.InvariantCulture),
                                                            tilePositionY.ToString(Globalization.CultureInfo.InvariantCulture))
            Dim loTileByteArray As Byte() = Nothing
            If Me.moTileByteArrays.TryGetValue(lsTileKey, loTileByteArray) Then
                ' A new non-writable stream is made on each call, so every caller gets its own
                ' position over the shared array.
                Return New MemoryStream(loTileByteArray, False)
            End If
            If Me.moFileMap.ContainsTile(lsTileKey) Then
                ' RenderTile stores the image in its Finally block even if drawing failed. A False
                ' result gives Nothing now, but the next request for this key hits the dictionary
                ' and returns whatever was drawn.
                If Me.RenderTile(lsTileKey) Then
                    Return New MemoryStream(Me.moTileByteArrays(lsTileKey), False)
                End If
            End If
        End If
        ' Reached for other zoom levels and for keys the FileMap has no tile for.
        Return Nothing
    End Function

    ''' <summary>
    ''' Tile mit Hilfe von GDI+ rendern
    ''' </summary>
    ''' <history>
    ''' 27.11.09	Neu.
    ''' </history>
    Private Function RenderTile(asTileKey As String) As Boolean
        ' These are declared outside the Try so the Finally block can dispose them and save the
        ' bitmap.
        Dim loBitmap As Bitmap = Nothing
        Dim loGraphics As Graphics = Nothing
        Dim loBrush As SolidBrush = Nothing
        Dim loRect As Rectangle
        Dim loPoints(3) As Point
        Dim lbOK As Boolean
        Dim lfCosP As Double
        Dim lfSinP As Double
        Try
            Dim lfPlotLength As Single
            Dim lfPlotWidth As Single
            Dim lfAbsCosP As Double
            Dim lfAbsSinP As Double

            ' The colour is reassigned before each fill, so one brush serves every point.
            loBrush = New SolidBrush(Color.Empty)
            ' Half extents are used: each point is the centre of its plot rectangle.
            lfPlotLength = Me.moFileMap.PlotLength / 2!
            lfPlotWidth = Me.moFileMap.PlotWidth / 2!

            ' A new bitmap starts all black, so MakeTransparent turns the whole background
            ' transparent before anything is drawn.
            loBitmap = New Bitmap(256, 256, PixelFormat.Format32bppRgb)
            loBitmap.MakeTransparent(Color.Black)

            loGraphics = Graphics.FromImage(loBitmap)
            Dim loTileMap As TileMap = Me.moFileMap.GetTile(asTileKey)

            ' Erst alle Punkte mit numerischen Werten aufzeichnen (Farbe nur der heaviest)
            If Not ShowOnlyFiltered Then
                loBrush.Color = Color.Gray
                ' Without headings, points are drawn as axis-aligned rectangles.
                If loTileMap.Heading.Length = 0 Then
                    For I As Integer = 0 To loTileMap.Length - 1
                        If loTileMap.Color(I) = Color.Empty Then
                            ' Edges are rounded outward. For example, X=10.3 with half-width 2
                            ' gives X=floor(8.3)=8 and Width=ceil(12.3)-8=5.
                            loRect.X = CInt(Math.Floor(loTileMap.X(I) - lfPlotWidth))
                            loRect.Y = CInt(Math.Floor(loTileMap.Y(I) - lfPlotLength))
                            loRect.Width = CInt(Math.Ceiling(loTileMap.X(I) + lfPlotWidth)) - loRect.X
                            loRect.Height = CInt(Math.Ceiling(loTileMap.Y(I) + lfPlotLength)) - loRect.Y
                            loGraphics.FillRectangle(loBrush, loRect)
                        End If
                    Next I
                Else
                    For I As Integer = 0 To loTileMap.Length - 1
                        If loTileMap.Color(I) = Color.Empty Then
                            ' The angle is π/2 minus the heading in radians. For heading 0, cos is
                            ' 0 and sin is 1, so the corners become (X−l, Y+w), (X−l, Y−w), (X+l,
                            ' Y−w), (X+l, Y+w): the half-length l runs along X and the half-width
                            ' w along Y.
                            Dim lfAngle As Single = 1.570796! - loTileMap.Heading(I)
                            lfCosP = Math.Cos(lfAngle) : lfSinP = Math.Sin(lfAngle)

                            lfAbsCosP = lfPlotWidth * lfCosP : lfAbsSinP = lfPlotLength * lfSinP
                            ' lfCosP and lfSinP are overwritten here with their scaled values; the
                            ' raw cosine and sine are no longer needed after the line above.
                            lfCosP = lfPlotLength * lfCosP : lfSinP = lfPlotWidth * lfSinP

                            ' Convert.ToInt32 rounds to the nearest integer, with halves going to
                            ' even.
                            loPoints(0).X = Convert.ToInt32(loTileMap.X(I) + lfAbsCosP - lfAbsSinP)
                            loPoints(0).Y = Convert.ToInt32(loTileMap.Y(I) + lfCosP + lfSinP)

                            loPoints(1).X = Convert.ToInt32(loTileMap.X(I) - lfAbsCosP - lfAbsSinP)
                            loPoints(1).Y = Convert.ToInt32(loTileMap.Y(I) + lfCosP - lfSinP)

                            loPoints(2).X = Convert.ToInt32(loTileMap.X(I) - lfAbsCosP + lfAbsSinP)
                            loPoints(2).Y = Convert.ToInt32(loTileMap.Y(I) - lfCosP - lfSinP)

                            loPoints(3).X = Convert.ToInt32(loTileMap.X(I) + lfAbsCosP + lfAbsSinP)
                            loPoints(3).Y = Convert.ToInt32(loTileMap.Y(I) - lfCosP + lfSinP)

                            loGraphics.FillPolygon(loBrush, loPoints)
                        End If
                    Next I
                End If
            Else
                ' Auch bei gefilterten Tiles soll gemalt werden.
                ' Bei zentrierter Darstellung ist sonst ein ganzer Bildschirm-Durchmesser
                ' notwendig, um bis zum Zentrum Punkte vorzufinden.
            End If

            ' The coloured pass runs after the gray pass, so coloured points always cover gray
            ' ones.
            If loTileMap.Heading.Length = 0 Then
                For I As Integer = 0 To loTileMap.Length - 1
                    If loTileMap.Color(I) <> Color.Empty Then
                        loBrush.Color = loTileMap.Color(I)
                        loRect.X = CInt(Math.Floor(loTileMap.X(I) - lfPlotWidth))
                        loRect.Y = CInt(Math.Floor(loTileMap.Y(I) - lfPlotLength))
                        loRect.Width = CInt(Math.Ceiling(loTileMap.X(I) + lfPlotWidth)) - loRect.X
                        loRect.Height = CInt(Math.Ceiling(loTileMap.Y(I) + lfPlotLength)) - loRect.Y
                        loGraphics.FillRectangle(loBrush, loRect)
                    End If
                Next I
            Else
                For I As Integer = 0 To loTileMap.Length - 1
                    If loTileMap.Color(I) <> Color.Empty Then
                        loBrush.Color = loTileMap.Color(I)
                        Dim lfAngle As Single
                        lfAngle = 1.570796! - loTileMap.Heading(I)
                        lfCosP = Math.Cos(lfAngle) : lfSinP = Math.Sin(lfAngle)

                        lfAbsCosP = lfPlotWidth * lfCosP : lfAbsSinP = lfPlotLength * lfSinP
                        lfCosP = lfPlotLength * lfCosP : lfSinP = lfPlotWidth * lfSinP

                        loPoints(0).X = Convert.ToInt32(loTileMap.X(I) + lfAbsCosP - lfAbsSinP)
                        loPoints(0).Y = Convert.ToInt32(loTileMap.Y(I) + lfCosP + lfSinP)

                        loPoints(1).X = Convert.ToInt32(loTileMap.X(I) - lfAbsCosP - lfAbsSinP)
                        loPoints(1).Y = Convert.ToInt32(loTileMap.Y(I) + lfCosP - lfSinP)

                        loPoints(2).X = Convert.ToInt32(loTileMap.X(I) - lfAbsCosP + lfAbsSinP)
                        loPoints(2).Y = Convert.ToInt32(loTileMap.Y(I) - lfCosP - lfSinP)

                        loPoints(3).X = Convert.ToInt32(loTileMap.X(I) + lfAbsCosP + lfAbsSinP)
                        loPoints(3).Y = Convert.ToInt32(loTileMap.Y(I) - lfCosP + lfSinP)

                        loGraphics.FillPolygon(loBrush, loPoints)
                    End If
                Next I
            End If

            loTileMap = Nothing

            ' This is only reached when both passes finish; any exception leaves it False.
            lbOK = True
        Catch
            'Ok, dann eben leer...
        Finally
            ' The graphics object is disposed before saving, so all drawing is complete in the
            ' bitmap.
            If loBrush IsNot Nothing Then loBrush.Dispose()
            If loGraphics IsNot Nothing Then loGraphics.Dispose()
            If loBitmap IsNot Nothing Then
                Using loStream As New MemoryStream
                    loBitmap.Save(loStream, ImageFormat.Png)
                    ' VB array bounds are inclusive, so Length − 1 gives an array of exactly the
                    ' stream's length.
                    Dim loTileByteArray(Convert.ToInt32(loStream.Length - 1)) As Byte
                    loStream.Position = 0
                    loStream.Read(loTileByteArray, 0, loTileByteArray.Length)
                    ' Add throws on a duplicate key. GetCachedTile only calls RenderTile after the
                    ' dictionary lookup missed, which keeps keys unique.
                    Me.moTileByteArrays.Add(asTileKey, loTileByteArray)
                End Using
                loBitmap.Dispose()
            End If
        End Try
        Return lbOK
    End Function

    Friend ReadOnly Property ExtentPixels As SizeF
        Get
            Return Me.moFileMap.ExtentPixels
        End Get
    End Property

    Friend ReadOnly Property Center As PointD
        Get
            Return Me.moFileMap.Center
        End Get
    End Property
End Class
