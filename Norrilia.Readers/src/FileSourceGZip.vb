Imports System.Globalization
Imports System.IO
Imports System.Text
Imports ICSharpCode.SharpZipLib.GZip
Imports LORDATIX

Public NotInheritable Class FileSourceGZip
  Inherits FileSource

#Region " Properties "

  ''' <summary>
  ''' The temporary folder; RetrieveFile extracts into it (TempFile).
  ''' </summary>
  Private Property TempPath As String = String.Empty

#End Region

#Region " Public methods "

#Region " Constructor "

  Public Sub New(ByVal asFile As String, ByVal asTempPath As String)

    ' The "N" format gives 32 hex digits without hyphens. This is used as the extracted file's
    ' name so separate extractions do not collide.
    ID = Guid.NewGuid.ToString("N", CultureInfo.InvariantCulture)
    IsCompressed = True
    FullPath = asFile
    TempPath = asTempPath
    ' The gzip header is read now, so the file must exist and be readable at construction.
    Update()

  End Sub
#End Region

#Region " Dispose "

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    MyBase.Dispose(disposing)
  End Sub

#End Region

#Region " Open stream "

  ''' <summary>
  ''' Opens a read-only data stream. If the contents of the file source is compressed, a decompression stream will be opened.
  ''' </summary>
  ''' <returns>A stream if available.</returns>
  ''' <remarks>Use OpenStream(Integer) if there are multiple subfiles in a compressed file source.</remarks>
  Public Overrides Function OpenStream() As Stream
    ' Each call opens a new file handle, which is released when the caller disposes the returned
    ' stream.
    Dim loStream As New GZipInputStream(New FileStream(FullPath, FileMode.Open, FileAccess.Read, FileShare.Read))
    Return loStream

  End Function 'OpenStream

  ''' <summary>
  ''' Opens a read-only data stream. If the contents of the file source is compressed, a decompression stream will be opened.
  ''' </summary>
  ''' <param name="aiIndex">The index of the subfile to open. Can be used if the file source is a compressed collection of files. Can be ignored if the file source is monolithic and compressed.</param>
  ''' <returns>A stream if available.</returns>
  ''' <remarks>Use OpenStream(Integer) if there are multiple subfiles in a compressed file source.</remarks>
  Public Overrides Function OpenStream(ByVal aiIndex As Integer) As Stream
    ' The index is ignored because a gzip source holds a single file.
    OpenStream = OpenStream()

  End Function 'OpenStream

  Public Overrides Function OpenStream(ByVal asPath As String) As Stream
    ' The single file opens by its name; any other name gives Nothing.
    Return If(String.Equals(asPath, Paths(0), StringComparison.OrdinalIgnoreCase), OpenStream(), Nothing)

  End Function 'OpenStream

#End Region

  Public Overrides Sub Update()
    ReadHeader()

  End Sub

#Region " RetrieveFile "

  ''' <summary>
  ''' Make sure that the local cached copy of the file is available. Requested when processed is started just after validation.
  ''' </summary>
  ''' <returns>True if the file was already available or was extracted successfully.</returns>
  ''' <remarks>
  ''' For compressed files, RetrieveFile() is responsible for decompressing it. For files that require preprocessing, RetrieveFile() should delegate to that preprocessor.
  ''' For monolithic (single a single file), uncompressed files, this method should complete quickly. For this reason, most connectors will do nothing in this method - the file already exists in the database.
  ''' </remarks>
  Public Overrides Function RetrieveFile() As Boolean
    Return (RetrieveFile(0))

  End Function 'RetrieveFile

  Public Overrides Function RetrieveFile(ByVal aiIndex As Integer) As Boolean
    'Ensure the file is uncompressed locally.
    ' An index that names no file yields False and leaves an earlier extraction in place.
    If aiIndex < 0 OrElse aiIndex >= Paths.Count Then Return False
    Try
      ' The file name is the ID plus the extension of the stored name, for example ".rtl" for
      ' "site.rtl".
      TempFile = IO.Path.Combine(TempPath, ID & System.IO.Path.GetExtension(Paths(aiIndex)))
      Using loFileStream As FileStream = File.Create(TempFile)
        Using loInputStream As Stream = OpenStream()
          loInputStream.CopyTo(loFileStream)
        End Using
      End Using
      ' The size is checked against ISIZE from the trailer. On a mismatch the copy is deleted and
      ' False is returned.
      If Utility.GetFileSize(TempFile) = UncompressedLength Then
        RetrieveFile = True
      Else
        Utility.DeleteFile(TempFile)
        TempFile = String.Empty
      End If
    Catch loEx As Exception
      Utility.DeleteFile(TempFile)
      TempFile = String.Empty
    End Try
    Return RetrieveFile
  End Function 'RetrieveFile

  Public Overrides Function RetrieveFile(ByVal asPath As String) As Boolean
    ' The single file is retrieved whatever name is given.
    Return RetrieveFile(0)

  End Function 'RetrieveFile

#End Region

#End Region

  Private Sub ReadHeader()
    Dim buffer() As Byte = Nothing
    Dim lUncompressedLength As Long
    Dim ltempPosition As Integer
    Dim lsName As String = String.Empty
    Dim lAscii As Encoding = Encoding.GetEncoding("ISO-8859-1")
    Using loGZ As New FileStream(FullPath, FileMode.Open, FileAccess.Read, FileShare.Read)
      ' Offset 3 is FLG, which follows the two ID bytes and the compression method byte.
      loGZ.Position = 3
      Dim endPosition As Long = loGZ.Length
      Using reader As New BinaryReader(loGZ)
        Dim flg As Byte = reader.ReadByte
        ' The fixed header is 10 bytes long, so optional fields start here.
        loGZ.Position = 10
        'FNAME
        'https://tools.ietf.org/html/rfc1952 [ Paragraph 2.3 ]
        'FLG.FNAME(Bit 3)
        If IsBitSet(flg, 3) Then
          'FLG.FEXTRA(Bit 2)
          If IsBitSet(flg, 2) Then
            ' FEXTRA precedes the name. Its 2-byte little-endian length is read and that many
            ' bytes are skipped.
            Dim length As Short = reader.ReadInt16
            loGZ.Position += length
          End If
          Dim iname As Integer = 0
          ltempPosition = Convert.ToInt32(loGZ.Position)
          ' Counts the name bytes up to the zero terminator, which is not included.
          While loGZ.Position < endPosition
            If loGZ.ReadByte = 0 Then Exit While
            iname += 1
          End While

          If iname <> 0 Then
            Array.Resize(buffer, iname)
            loGZ.Position = ltempPosition
            If loGZ.Read(buffer, 0, iname) = iname Then
              ' Gzip stores the name in ISO-8859-1.
              lsName = lAscii.GetString(buffer)
            End If
          End If
        End If
        '[ Paragraph 2.2 ]
        'https://tools.ietf.org/html/rfc1952
        'ISIZE
        'This contains the size of the original (uncompressed) input data modulo 2^32.

        loGZ.Position = endPosition - 4
        ' The last four bytes hold ISIZE, the input size modulo 2^32.
        Dim lRAWlenght(3) As Byte
        If loGZ.Read(lRAWlenght, 0, 4) = 4 Then
          ' Little-endian order: bytes 10 27 00 00 give 0x2710, which is 10000.
          lUncompressedLength = Convert.ToInt64(lRAWlenght(3)) << 24 Or _
                      Convert.ToInt64(lRAWlenght(2)) << 16 Or _
                      Convert.ToInt64(lRAWlenght(1)) << 8 Or _
                      Convert.ToInt64(lRAWlenght(0))
        End If
        UncompressedLength = lUncompressedLength
      End Using
    End Using

    'file name
    If String.IsNullOrEmpty(lsName) Then
      ' Without a stored name, the file name minus its last extension is used, so "site.rtl.gz"
      ' gives "site.rtl".
      lsName = IO.Path.GetFileNameWithoutExtension(FullPath)
    End If
    Paths.Add(lsName)
  End Sub

  Private Shared Function IsBitSet(ByVal b As Byte, ByVal pos As Integer) As Boolean
    ' For example, an FLG of 0x0C has bits 2 and 3 set, meaning FEXTRA and FNAME.
    Return (b And (1 << pos)) <> 0
  End Function

End Class
