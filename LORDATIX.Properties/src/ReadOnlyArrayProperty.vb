' Holds a write-once array of structures as bytes, in one of four storage modes: raw bytes in
' memory, Deflate-compressed bytes in memory, a temporary file in a mapping folder, or a
' compressed temporary file. SetValues serializes the values once into the chosen storage.
' GetValues and OpenReadStream read the bytes back through a stream that undoes compression. In
' mapped mode, a read stream stays open on the file after the write until Dispose closes it and
' deletes the file. ReadOnlyNumericArray adds an optional unit recorded next to the values.
Imports System.IO
Imports System.IO.Compression
Imports LORDATIX.Units

''' <summary>Reads and writes to single values and arrays of values but does not support
''' changing individual values. Instead you can only write to the property once, this will
''' completely set the value. For large arrays it optionally stores the data to the disk
''' in a compressed format.</summary>
''' <threadsafety>The SetValue and SetValues routines can only be called by one thread at
''' a time without proper synchronization. The GetValue and GetValues routines can be run by
''' any number of different threads simultaneously as long as no thread calls SetValue or
''' SetValues.</threadsafety>
Public Class ReadOnlyArrayProperty(Of T As Structure)
  Implements IDisposable

  ''' <summary>
  ''' Chunk size in bytes: GetValues copies stream data into the output array in chunks of this
  ''' size, and the compressed mapped reader uses it as its file buffer.
  ''' </summary>
  Private Const ciBufferSize As Integer = 32768

  Private disposedValue As Boolean

  ''' <summary>
  ''' Leaves every storage flag False, so values are kept as raw bytes in InternalData.
  ''' </summary>
  Sub New()
  End Sub
  Sub New(ByVal asMappingFolder As String)
    Me.New(asMappingFolder, False)
  End Sub
  ''' <summary>
  ''' The instance becomes mapped only when asMappingFolder passes IsNotEmpty; the folder is then
  ''' created if needed and a temporary file name inside it is reserved, though nothing is written
  ''' until SetValues runs.
  ''' </summary>
  Private Sub New(ByVal asMappingFolder As String, ByVal abCompress As Boolean)
    If asMappingFolder.IsNotEmpty() Then
      Directory.CreateDirectory(asMappingFolder)
      Me.MappedFilename = Utility.GetTempFileName(asMappingFolder)
      Me.IsMapped = True
      Me.IsCompressed = abCompress
    End If
  End Sub

  ''' <summary>
  ''' Read stream held on the mapped file after a write; it opens with FileShare.Read, so the file
  ''' cannot be opened for writing until Dispose closes it.
  ''' </summary>
  Private Property LockingStream As Stream

  Private ReadOnly Property MappedFilename As String
  Private ReadOnly Property IsMapped As Boolean
  Private ReadOnly Property IsCompressed As Boolean
  ''' <summary>
  ''' Set by the first SetValues call, even one given a segment with no array; any later SetValues
  ''' throws.
  ''' </summary>
  Private Property HasData As Boolean
  ''' <summary>
  ''' Raw element bytes, or Deflate output when IsCompressed, for unmapped instances; mapped
  ''' instances leave it unused.
  ''' </summary>
  Private Property InternalData As Byte()

  Public Property Length As Integer
    Get
      Return mLength
    End Get
    Protected Set(ByVal value As Integer)
      mLength = value
    End Set
  End Property
  Private mLength As Integer

  ''' <summary>
  ''' Name of the mapped data file without its folder.
  ''' </summary>
  Friend ReadOnly Property DataFilename As String
    Get
      Return Path.GetFileName(Me.MappedFilename)
    End Get
  End Property

#Region " IDisposable Support "

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If disposedValue = False Then
      If disposing AndAlso IsMapped = True Then
        If LockingStream IsNot Nothing Then
          Me.LockingStream.Dispose()
        End If
        Utility.DeleteFile(MappedFilename)
      End If
      disposedValue = True
    End If
  End Sub

#End Region

  ''' <summary>
  ''' Length 0 returns an empty array without touching storage, which also covers an instance that
  ''' was never written.
  ''' </summary>
  Public Function GetValues() As T()
    If Length = 0 Then Return Array.Empty(Of T)

    Dim loOutput(Length - 1) As T
    Dim loBuffer(ciBufferSize - 1) As Byte

    ' Plain in-memory bytes are copied directly; every other mode reads through OpenReadStream, so
    ' file reads and decompression share one path.
    If IsMapped = False AndAlso IsCompressed = False Then
      Buffer.BlockCopy(InternalData, 0, loOutput, 0, InternalData.Length)
    Else
      Dim loStream As Stream = Me.OpenReadStream
      Dim liBytesRead As Integer
      Dim liIndex As Integer
      Try
        Do
          ' Each chunk lands at byte offset liIndex, and the loop ends when Read returns 0, which
          ' the While condition treats as False; a 100000-byte stream could, for example, arrive
          ' as 32768, 32768, 32768, 1696 and then 0.
          liBytesRead = loStream.Read(loBuffer, 0, ciBufferSize)
          Buffer.BlockCopy(loBuffer, 0, loOutput, liIndex, liBytesRead)
          liIndex += liBytesRead
        Loop While liBytesRead
      Finally
        loStream.Dispose()
      End Try
    End If

    Return loOutput

  End Function

  Public Sub SetValues(ByVal aoValues() As T)
    SetValues(New ArraySegment(Of T)(aoValues))
  End Sub

  ''' <summary>
  ''' One-time write; the byte size of each element is worked out from the array rather than from T.
  ''' </summary>
  Public Sub SetValues(ByVal aoValues As ArraySegment(Of T))

    If HasData = True Then Throw New InvalidOperationException("Cannot write to property that has already been written to.")

    ' A segment with no array marks the property written but leaves Length at 0, so later reads
    ' return an empty array.
    If aoValues.Array Is Nothing Then
      Me.HasData = True
      Return
    End If

    ' ByteLength covers the whole backing array, so dividing by its element count gives bytes per
    ' element: a Single array of 10 has 40 bytes, or 4 per element, and a segment of 3 then needs
    ' 12 bytes. An empty backing array gives 0.
    Dim liLengthInBytes As Integer = System.Buffer.ByteLength(aoValues.Array)
    Dim liElementSize As Integer = If(aoValues.Array.Length = 0, 0, liLengthInBytes \ aoValues.Array.Length)
    liLengthInBytes = liElementSize * aoValues.Count

    If Me.IsCompressed = False AndAlso Me.IsMapped = False Then

      If liLengthInBytes = 0 Then
        Me.InternalData = Array.Empty(Of Byte)
      Else
        ' BlockCopy offsets count bytes, so the segment offset is multiplied by the element size.
        ReDim Me.InternalData(liLengthInBytes - 1)

        ' To use this method array must be 
        ' a Byte(), Char(), an SByte(), a Boolean(),
        ' or an array of primitive types.
        ' We check this at run-time. Since this is a generic class
        ' we cannot check before compile this.
        System.Buffer.BlockCopy(aoValues.Array, aoValues.Offset * liElementSize, Me.InternalData, 0, liLengthInBytes)
      End If

    ElseIf Me.IsMapped = True AndAlso Me.IsCompressed = True Then

      ' The file is sized to the uncompressed length, filled with Deflate output, then cut back to
      ' where that output ended; leaveOpen True keeps loDestination open so its Position can still
      ' be read after the Deflate stream flushes on disposal.
      Using loDestination As New FileStream(Me.MappedFilename, FileMode.OpenOrCreate, FileAccess.Write, FileShare.None)
        ' This is fast. It just sets the length in the file system.
        loDestination.SetLength(liLengthInBytes)

        Using loStream As New DeflateStream(loDestination, CompressionLevel.Fastest, True)
          Arrays.CopyToStream(aoValues, loStream)
        End Using

        ' Remove unneeded file space.
        loDestination.SetLength(loDestination.Position)
      End Using

      ' Opened only after the writer closes, because the writer held the file with FileShare.None.
      Me.LockingStream = Me.OpenReadStream

    ElseIf Me.IsMapped = True Then

      ' Raw element bytes go straight to the file with no compression.
      Using loDestination As New FileStream(Me.MappedFilename, FileMode.OpenOrCreate, FileAccess.Write, FileShare.None)
        ' This is fast. It just sets the length in the file system.
        loDestination.SetLength(liLengthInBytes)

        Arrays.CopyToStream(aoValues, loDestination)

      End Using

      Me.LockingStream = Me.OpenReadStream

    ElseIf Me.IsCompressed = True Then
      ' We created an internal byte array that is compressed.
      If liLengthInBytes = 0 Then
        Me.InternalData = Array.Empty(Of Byte)
      Else

        ' Deflate output is written into a fixed buffer sized to the uncompressed length and then
        ' copied out into InternalData.
        Dim loBuffer(liLengthInBytes - 1) As Byte

        Using loDestination As New MemoryStream(loBuffer)
          Using loStream As New DeflateStream(loDestination, CompressionLevel.Fastest, True)
            Arrays.CopyToStream(aoValues, loStream)
          End Using

          ' Remove the unused space from the internal array.
          ReDim Me.InternalData(CInt(loDestination.Length - 1))
          System.Buffer.BlockCopy(loBuffer, 0, Me.InternalData, 0, Me.InternalData.Length)
        End Using

      End If

    End If

    ' Length and HasData are set only after storage finished, so an exception above leaves the
    ' property writable.
    Me.Length = aoValues.Count
    Me.HasData = True

  End Sub

  ''' <summary>
  ''' Copies another property's bytes into this one's storage mode, re-compressing them when this
  ''' instance compresses.
  ''' </summary>
  Public Sub SetValues(ByVal aoSource As ReadOnlyArrayProperty(Of T))

    If aoSource Is Nothing Then Throw New ArgumentNullException(NameOf(aoSource))
    If Me.HasData = True Then Throw New InvalidOperationException("Cannot write to property that has already been written to.")

    ' Copies the source's bytes and re-compresses them if this instance
    ' compresses.
    Dim loSourceData As Byte() = If(aoSource.InternalData, Array.Empty(Of Byte))
    ' Mapped sources are read through OpenReadStream, which yields uncompressed bytes; unmapped
    ' sources contribute their InternalData as it stands.
    If aoSource.IsMapped AndAlso aoSource.Length > 0 Then
      Using loReader As Stream = aoSource.OpenReadStream, loCopy As New MemoryStream()
        loReader.CopyTo(loCopy)
        loSourceData = loCopy.ToArray()
      End Using
    End If
    ' From here on the copy follows the same four storage modes as the segment overload, but
    ' writes bytes instead of elements.
    Dim liLengthInBytes As Integer = loSourceData.Length

    If Me.IsCompressed = False AndAlso Me.IsMapped = False Then
      If liLengthInBytes = 0 Then
        Me.InternalData = Array.Empty(Of Byte)
      Else
        ReDim Me.InternalData(liLengthInBytes - 1)
        System.Buffer.BlockCopy(loSourceData, 0, Me.InternalData, 0, liLengthInBytes)
      End If
    ElseIf Me.IsMapped = True AndAlso Me.IsCompressed = True Then
      Using loDestination As New FileStream(Me.MappedFilename, FileMode.OpenOrCreate, FileAccess.Write, FileShare.None)
        loDestination.SetLength(liLengthInBytes)
        Using loStream As New DeflateStream(loDestination, CompressionLevel.Fastest, True)
          loStream.Write(loSourceData, 0, liLengthInBytes)
        End Using
        loDestination.SetLength(loDestination.Position)
      End Using
      Me.LockingStream = Me.OpenReadStream
    ElseIf Me.IsMapped = True Then
      Using loDestination As New FileStream(Me.MappedFilename, FileMode.OpenOrCreate, FileAccess.Write, FileShare.None)
        loDestination.SetLength(liLengthInBytes)
        loDestination.Write(loSourceData, 0, liLengthInBytes)
      End Using
      Me.LockingStream = Me.OpenReadStream
    ElseIf Me.IsCompressed = True Then
      If liLengthInBytes = 0 Then
        Me.InternalData = Array.Empty(Of Byte)
      Else
        Dim loBuffer(liLengthInBytes - 1) As Byte
        Using loDestination As New MemoryStream(loBuffer)
          Using loStream As New DeflateStream(loDestination, CompressionLevel.Fastest, True)
            loStream.Write(loSourceData, 0, liLengthInBytes)
          End Using
          ReDim Me.InternalData(CInt(loDestination.Length - 1))
          System.Buffer.BlockCopy(loBuffer, 0, Me.InternalData, 0, Me.InternalData.Length)
        End Using
      End If
    End If

    ' Length is copied from the source in elements, not taken from the byte count.
    Me.Length = aoSource.Length
    Me.HasData = True

  End Sub

  ''' <summary>
  ''' Each call returns a new stream that the caller must dispose; mapped files open with
  ''' FileShare.Read, so several readers can share the file alongside the LockingStream.
  ''' </summary>
  Public Function OpenReadStream() As Stream

    If Me.IsMapped AndAlso Me.IsCompressed Then
      Dim loStream As New FileStream(Me.MappedFilename, FileMode.Open, FileAccess.Read, _
        FileShare.Read, ciBufferSize, FileOptions.SequentialScan)
      Return New DeflateStream(loStream, CompressionMode.Decompress)
    ElseIf Me.IsMapped Then
      Return New FileStream(Me.MappedFilename, FileMode.Open, FileAccess.Read, FileShare.Read)
    ElseIf Me.IsCompressed = True Then
      ' The MemoryStream is created read-only, so nothing can change InternalData through it.
      Dim loStream As New MemoryStream(Me.InternalData, False)
      Return New DeflateStream(loStream, CompressionMode.Decompress)
    Else
      Return New MemoryStream(Me.InternalData, False)
    End If

  End Function

End Class

''' <summary>
''' Adds an optional unit to the array; the unit is set only through the overloads below and never
''' changes the stored values.
''' </summary>
Public Class ReadOnlyNumericArray(Of T As Structure)
  Inherits ReadOnlyArrayProperty(Of T)

  Public Sub New()
  End Sub

  Public Property Unit As Unit
    Get
      Return mUnit
    End Get
    Private Set(ByVal value As Unit)
      mUnit = value
    End Set
  End Property
  Private mUnit As Unit

  Public Property HasUnit As Boolean
    Get
      Return mHasUnit
    End Get
    Private Set(ByVal value As Boolean)
      mHasUnit = value
    End Set
  End Property
  Private mHasUnit As Boolean

  ''' <summary>
  ''' Values are stored first, so a repeated write throws before the unit is touched; a null unit,
  ''' or one whose ID is 0, makes the If False and leaves HasUnit False.
  ''' </summary>
  Public Overloads Sub SetValues(ByVal aoValues() As T, ByVal aoUnit As Unit)
    MyBase.SetValues(aoValues)
    If aoUnit?.ID Then
      Me.Unit = aoUnit
      Me.HasUnit = True
    End If
  End Sub

  ''' <summary>
  ''' A nonzero enum value counts as True, so eUnit 0 leaves the unit unset; otherwise the unit is
  ''' looked up in UnitConversion.Units.
  ''' </summary>
  Public Overloads Sub SetValues(ByVal aoValues() As T, ByVal aiUnit As eUnit)
    MyBase.SetValues(aoValues)
    If aiUnit Then
      Me.Unit = UnitConversion.Units(aiUnit)
      Me.HasUnit = True
    End If
  End Sub

End Class
