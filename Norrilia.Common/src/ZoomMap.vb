' Groups location indices by map tile for one zoom level and stores, per entry, its tile and its
' pixel offset inside that tile. The constructor sorts the parallel input lists by tile X, then
' tile Y, then input position. It writes the reordered lists to temp-path-backed TG arrays and
' records, for each tile key, the first and last position of its run. Callers use ContainsTile,
' then TileStart and TileStop, to get the inclusive range of entries to read from Index, the pixel
' arrays and Heading.
Imports LORDATIX
Imports LORDATIX.Properties

Public NotInheritable Class ZoomMap : Implements IDisposable

  ''' <summary>
  ''' Location number for each entry in tile-sorted order; every other array is parallel to it.
  ''' </summary>
  Private _Index As New TGInt32Array(Workspace.TempPath)
  Friend ReadOnly Property Index() As TGInt32Array
    Get
      Return _Index
    End Get
  End Property

  Private _TileMappingX As New TGInt32Array(Workspace.TempPath)
  Friend ReadOnly Property TileMappingX() As TGInt32Array
    Get
      Return _TileMappingX
    End Get
  End Property

  Private _TileMappingY As New TGInt32Array(Workspace.TempPath)
  Friend ReadOnly Property TileMappingY() As TGInt32Array
    Get
      Return _TileMappingY
    End Get
  End Property

  ''' <summary>
  ''' Pixel offset from the tile's left edge; it can be negative or above 256 for entries placed in
  ''' a neighbouring tile.
  ''' </summary>
  Private _PixelMappingX As New TGSingleArray(Workspace.TempPath)
  Friend ReadOnly Property PixelMappingX() As TGSingleArray
    Get
      Return _PixelMappingX
    End Get
  End Property

  Private _PixelMappingY As New TGSingleArray(Workspace.TempPath)
  Friend ReadOnly Property PixelMappingY() As TGSingleArray
    Get
      Return _PixelMappingY
    End Get
  End Property

  ''' <summary>
  ''' Stays empty when no headings are supplied to the constructor.
  ''' </summary>
  Private _Heading As New TGSingleArray(Workspace.TempPath)
  Friend ReadOnly Property Heading() As TGSingleArray
    Get
      Return _Heading
    End Get
  End Property

  ''' <summary>
  ''' Tile key to the first and last (inclusive) sorted position of that tile's run.
  ''' </summary>
  Private ReadOnly moTileStart As New Dictionary(Of String, Integer)
  Private ReadOnly moTileStop As New Dictionary(Of String, Integer)

  ''' <summary>
  ''' Throws KeyNotFoundException for a tile with no entries; check ContainsTile first.
  ''' </summary>
  Default Friend ReadOnly Property TileStart(asKey As String) As Integer
    Get
      Return moTileStart(asKey)
    End Get
  End Property

  Friend ReadOnly Property TileStop(asKey As String) As Integer
    Get
      Return moTileStop(asKey)
    End Get
  End Property

  Friend Function ContainsTile(asTileXYKey As String) As Boolean
    Return moTileStart.ContainsKey(asTileXYKey)
  End Function

  Friend Sub New(aTileCount As Integer, aTileX As ArraySegment(Of Integer), aTileY As ArraySegment(Of Integer), aTileIndexes As ArraySegment(Of Integer), afEastings As Double(), afNorthings As Double(), afHeadings As Single())
    Dim lsKey As String = ""
    Dim liOldX As Int32
    Dim liOldY As Int32

    ' With no entries, all arrays stay empty and no tile keys exist.
    If aTileCount > 0 Then
      Dim laTileXArray As Int32() = aTileX.Array
      Dim laTileYArray As Int32() = aTileY.Array

      ' Positions are sorted instead of data so the same order applies to all three input lists.
      ' The final tie-break on position keeps each tile's entries in input order, since Array.Sort
      ' is unstable.
      Dim laSortArray() As Int32 = Arrays.CreateSequentialArrayInt32(0, aTileIndexes.Count)
      Array.Sort(laSortArray, Function(a1 As Integer, a2 As Integer) As Integer
                                If laTileXArray(a1) < laTileXArray(a2) Then
                                  Return -1
                                ElseIf laTileXArray(a1) > laTileXArray(a2) Then
                                  Return 1
                                ElseIf laTileYArray(a1) < laTileYArray(a2) Then
                                  Return -1
                                ElseIf laTileYArray(a1) > laTileYArray(a2) Then
                                  Return 1
                                ElseIf a1 < a2 Then
                                  Return -1
                                ElseIf a1 > a2 Then
                                  Return 1
                                Else
                                  Return 0
                                End If
                              End Function)
      Dim laZoomIndex() As Int32 = aTileIndexes.Array.GetValues(laSortArray)
      Index.SetValues(laZoomIndex)
      laTileXArray = aTileX.Array.GetValues(laSortArray)
      TileMappingX.SetValues(laTileXArray)
      laTileYArray = aTileY.Array.GetValues(laSortArray)
      TileMappingY.SetValues(laTileYArray)

      Dim fTemp() As Single, Length As Integer = laSortArray.Length - 1
      Dim laLocX, laLocY As Integer
      For I As Integer = 0 To Length

        laLocX = laTileXArray(I) : laLocY = laTileYArray(I)
        ' Sorting makes each tile one contiguous run: a repeat of the previous tile extends its
        ' stop, while a new tile starts a run. E.g. tiles (3,5),(3,5),(4,1) give start 0/stop 1
        ' and start 2/stop 2.
        If I > 0 AndAlso laLocX = liOldX AndAlso laLocY = liOldY Then
          moTileStop(lsKey) = I
        Else
          lsKey = Norrilia.Readers.ReaderUtils.CreateKey(laLocX.ToString(System.Globalization.NumberFormatInfo.InvariantInfo), laLocY.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
          moTileStart.Add(lsKey, I)
          moTileStop.Add(lsKey, I)
          liOldX = laLocX : liOldY = laLocY
        End If
      Next
      ReDim fTemp(Length)
      For I As Integer = 0 To Length
        Dim loIndex As Integer = laZoomIndex(I)
        ' Eastings are in tile units, so subtracting the tile column and multiplying by 256 gives
        ' pixels. E.g. (10.25 - 10) × 256 = 64; an entry at 10.05 placed in tile 9 gets 268.8.
        fTemp(I) = CSng((afEastings(loIndex) - CDbl(laTileXArray(I))) * 256)
      Next
      PixelMappingX.SetValues(fTemp)
      For I As Integer = 0 To Length
        Dim loIndex As Integer = laZoomIndex(I)
        fTemp(I) = CSng((afNorthings(loIndex) - CDbl(laTileYArray(I))) * 256)
      Next
      PixelMappingY.SetValues(fTemp)

      If afHeadings IsNot Nothing Then
        For I As Integer = 0 To Length
          Dim loLocation As Integer = laZoomIndex(I)
          fTemp(I) = afHeadings(loLocation)
        Next
        Heading.SetValues(fTemp)
      End If
    End If
  End Sub

#Region "IDisposable Support"
  Private disposedValue As Boolean ' To detect redundant calls

  ''' <summary>
  ''' Disposes all six arrays; the flag makes later calls do nothing.
  ''' </summary>
  Private Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        TileMappingX.Dispose()
        TileMappingY.Dispose()
        PixelMappingX.Dispose()
        PixelMappingY.Dispose()
        Heading.Dispose()
        Index.Dispose()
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

End Class
