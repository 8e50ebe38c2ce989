Imports System.IO
Imports LORDATIX
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' Reads an archive through SharpZipLib. Paths holds the entry names in archive order, so
''' Paths(i) and entry index i name the same entry.
''' </summary>
Public NotInheritable Class FileSourceZip : Inherits FileSource

#Region " Constructors "

    ''' <summary>
    ''' Creates a new zip file from the file at the specified path.
    ''' </summary>
    ''' <param name="asFile">Path of zip file to create</param>
    ''' <param name="asTempPath">Path of temp directory</param>
    Public Sub New(asFile As String, asTempPath As String)
        MyBase.New()

        ' FullPath must be set before Update, which does nothing unless this file exists.
        Me.FullPath = asFile
        ' The ID becomes the base name of the extracted temp file in RetrieveFile.
        Me.ID = ReaderUtils.CreateKey()
        Me.IsCompressed = True

        ' RetrieveFile builds its temp file inside this directory.
        Me.TempPath = asTempPath

        ' Initialize internal parameters
        Me.Update()
    End Sub

    ''' <summary>
    ''' Creates a new zip file from the specified settings.
    ''' </summary>
    ''' <param name="aoSettings">Settings of zip file to create</param>
    ''' <param name="asTempPath">Path of temp directory</param>
    Public Sub New(aoSettings As FileSourceSettings, asTempPath As String)
        MyBase.New()
        If aoSettings Is Nothing Then Throw New ArgumentNullException(NameOf(aoSettings))

        ' A null or empty settings ID gets a new key. Otherwise the saved ID is kept, so temp
        ' file names follow the settings.
        If String.IsNullOrEmpty(aoSettings.ID) Then
            Me.ID = ReaderUtils.CreateKey()
        Else
            Me.ID = aoSettings.ID
        End If

        Me.IsCompressed = True
        Me.IsDirect = aoSettings.IsDirect
        Me.FriendlyName = aoSettings.FriendlyFileName
        Me.FullPath = aoSettings.FullPath

        ' The password must be set before Update, which copies it onto the opened archive.
        Me.Password = aoSettings.Password

        Me.TempPath = asTempPath

        ' Initialize internal parameters
        Me.Update()
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' ZipFile is still Nothing when Update found no file or failed to open it, hence the
    ''' null-conditional close.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Close zip file and release all the resources
        Me.ZipFile?.Close()

        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Opens a read-only stream for the first file contained in the zip archive.
    ''' </summary>
    ''' <returns>Read-only stream of the first file in the zip archive.</returns>
    Public Overrides Function OpenStream() As Stream
        ' Index 0 is the first entry in archive order. This requires Update to have opened the
        ' archive.
        Return Me.ZipFile.GetInputStream(0)
    End Function

    ''' <summary>
    ''' Opens a read-only stream for the file contained at the specified index in the zip archive.
    ''' </summary>
    ''' <param name="aiIndex">Index of the zip entry in the zip archive.</param>
    ''' <returns>Read-only stream of the file at the specified index in the zip archive.</returns>
    Public Overrides Function OpenStream(aiIndex As Integer) As Stream
        Return Me.ZipFile.GetInputStream(aiIndex)
    End Function

    ''' <summary>
    ''' Opens a read-only stream for the file contained at the specified path within the zip archive.
    ''' </summary>
    ''' <param name="asPath">Path of the zip entry within the zip archive.</param>
    ''' <returns>Read-only stream of the file at the specified path within the zip archive.</returns>
    Public Overrides Function OpenStream(asPath As String) As Stream
        Dim loEntryIndex As Integer

        ' A case-sensitive match. FindEntry returns -1 when no entry has this name.
        loEntryIndex = Me.ZipFile.FindEntry(asPath, False)

        ' A missing entry gives Nothing rather than an exception, so callers must check the
        ' result.
        If loEntryIndex = -1 Then
            Return Nothing
        Else
            Return Me.OpenStream(loEntryIndex)
        End If
    End Function

    ''' <summary>
    ''' When the file is missing, nothing changes and the previous archive and Paths stay as
    ''' they were.
    ''' </summary>
    Public Overrides Sub Update()
        If File.Exists(Me.FullPath) Then
            ' Close zip file if it is currently open.
            Me.ZipFile?.Close()

            ' All of the paths must be rebuilt, so clear the path array
            Me.Paths.Clear()

            ' Failures are logged and swallowed. Paths may then be empty or hold only the
            ' names read before the failure.
            Try
                ' Open zip file with no string codec and get all zipped paths.
                Me.ZipFile = New ZipFile(Me.FullPath, Nothing)

                ' An empty archive leaves Paths empty and UncompressedLength unchanged.
                If Me.ZipFile.Count > 0 Then
                    ' Set the password for the first entry that will be opened.
                    Me.ZipFile.Password = Me.Password

                    ' Set function parameters for the first file contained in the zip archive just in case the
                    ' first file is the only one used.
                    Me.UncompressedLength = Me.ZipFile.EntryByIndex(0).Size

                    ' Get the length of the Paths array
                    Me.Paths.Capacity = Convert.ToInt32(Me.ZipFile.Count)

                    ' Add all the paths contained in the zip archive to the path array
                    For liPathIndex As Integer = 0 To Me.Paths.Capacity - 1
                        ' Capacity was set from Count, so this loop adds exactly one name per
                        ' entry, in index order.
                        Me.Paths.Add(Me.ZipFile.EntryByIndex(liPathIndex).Name)
                    Next
                End If
            Catch ex As Exception
                ReaderUtils.LogException(Of Readers.FileSourceZip)(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Extracts the first file contained in the zip archive and copies it to the temporary directory.
    ''' </summary>
    ''' <returns>True if file was successfully extracted, false otherwise.</returns>
    Public Overrides Function RetrieveFile() As Boolean
        ' Same as extracting the entry at index 0.
        Return Me.RetrieveFile(0)
    End Function

    ''' <summary>
    ''' Extracts the file contained at the specified index in the zip archive and copies it to the
    ''' temporary directory.
    ''' </summary>
    ''' <returns>True if file was successfully extracted, false otherwise.</returns>
    Public Overrides Function RetrieveFile(aiIndex As Integer) As Boolean
        ' An index that names no entry yields False and leaves an earlier extraction in place.
        ' Exceptions while extracting end up in the Catch and yield False.
        If aiIndex < 0 OrElse aiIndex >= Me.Paths.Count Then Return False
        Try
            ' Set the temp file path of the zip file contained in the temp directory.
            Me.TempFile = Path.Combine(Me.TempPath, Me.ID & Path.GetExtension(Me.Paths(aiIndex)))

            ' Extract the file into the temp directory.
            Using loOutStream As FileStream = File.Create(Me.TempFile)
                ' Get the input stream of the file in the zip and write all its data to the temp file.
                Using loInStream As Stream = Me.OpenStream(aiIndex)
                    ' The Using blocks close both streams before the size check below, so the
                    ' temp file length is final when it is read.
                    loInStream.CopyTo(loOutStream)
                End Using
            End Using

            ' The temp file must be the same size of the file in the zip archive.
            If Utility.GetFileSize(Me.TempFile) = Me.ZipFile.EntryByIndex(aiIndex).Size Then
                Return True
            Else
                ' Errors detected, delete corrupted temp file.
                Utility.DeleteFile(Me.TempFile)
                ' An empty TempFile means that no extracted file is available.
                Me.TempFile = String.Empty
            End If

        Catch ex As Exception
            ' Exception raised, delete corrupted temp file.
            Utility.DeleteFile(Me.TempFile)
            Me.TempFile = String.Empty
        End Try

        ' Reached after a size mismatch or an exception.
        Return False
    End Function

    ''' <summary>
    ''' Extracts the file contained at the specified path within the zip archive and copies it to the
    ''' temporary directory.
    ''' </summary>
    ''' <returns>True if file was successfully extracted, false otherwise.</returns>
    Public Overrides Function RetrieveFile(asPath As String) As Boolean
        ' A case-insensitive match, unlike OpenStream(String). An unknown path gives -1, for
        ' which RetrieveFile returns False.
        Return Me.RetrieveFile(Me.ZipFile.FindEntry(asPath, True))
    End Function

#End Region

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the path of the temp directory.
    ''' </summary>
    Private Property TempPath As String = String.Empty

    ''' <summary>
    ''' Gets or sets the Password.
    ''' </summary>
    Private Property Password As String

    ''' <summary>
    ''' Gets or sets the zipfile.
    ''' </summary>
    Private Property ZipFile As ZipFile

#End Region

End Class

''' <summary>
''' Exposes a single entry of an archive, chosen by index. Paths holds only that entry's name,
''' so Paths(0) always refers to the selected entry.
''' </summary>
Public NotInheritable Class FileSourceZipEntry : Inherits FileSource

#Region " Constructors "

    ''' <summary>
    ''' Creates a new zip file from the file at the specified path.
    ''' </summary>
    ''' <param name="asFile">Path of zip file to create</param>
    ''' <param name="asTempPath">Path of temp directory</param>
    Public Sub New(
        asFile As String,
        asTempPath As String,
        aEntryIndex As Integer
    )
        MyBase.New()

        Me.FullPath = asFile
        Me.ID = ReaderUtils.CreateKey()
        Me.IsCompressed = True
        ' The index must be stored before Update, which reads that entry.
        Me._EntryIndex = aEntryIndex

        Me.TempPath = asTempPath

        ' Initialize internal parameters
        Me.Update()
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' ZipFile is Nothing if Update never opened the archive.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Close zip file and release all the resources
        Me.ZipFile?.Close()

        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Opens a read-only stream for the first file contained in the zip archive.
    ''' </summary>
    ''' <returns>Read-only stream of the first file in the zip archive.</returns>
    Public Overrides Function OpenStream() As Stream
        ' Opens the selected entry, not entry 0.
        Return Me.ZipFile.GetInputStream(Me._EntryIndex)
    End Function

    ''' <summary>
    ''' Index 0 is the selected entry, the only one in Paths.
    ''' </summary>
    Public Overrides Function OpenStream(aiIndex As Integer) As Stream
        If aiIndex <> 0 Then Throw New ArgumentOutOfRangeException(NameOf(aiIndex), "Must be 0.")
        Return Me.OpenStream()
    End Function

    ''' <summary>
    ''' Opens another entry of the same archive by its path (e.g. settings stored beside the data
    ''' file); Nothing when there is no such entry.
    ''' </summary>
    Public Overrides Function OpenStream(asPath As String) As Stream
        Dim liEntryIndex As Integer = Me.ZipFile.FindEntry(asPath, True)
        If liEntryIndex = -1 Then Return Nothing
        Return Me.ZipFile.GetInputStream(liEntryIndex)
    End Function

    Public Overrides Function RetrieveFile(aiIndex As Integer) As Boolean
        Return aiIndex = 0 AndAlso Me.RetrieveFile()
    End Function

    Public Overrides Function RetrieveFile(asPath As String) As Boolean
        Return Me.Paths.Count > 0 AndAlso String.Equals(asPath, Me.Paths(0), StringComparison.OrdinalIgnoreCase) AndAlso Me.RetrieveFile()
    End Function

    ''' <summary>
    ''' An entry index outside the archive throws inside the Try. That throw is logged, and
    ''' Paths is left empty.
    ''' </summary>
    Public Overrides Sub Update()
        If File.Exists(Me.FullPath) Then
            ' Close zip file if it is currently open.
            Me.ZipFile?.Close()

            ' All of the paths must be rebuilt, so clear the path array
            Me.Paths.Clear()

            Try
                ' Open zip file with no string codec and get all zipped paths.
                Me.ZipFile = New ZipFile(Me.FullPath)

                If Me.ZipFile.Count > 0 Then
                    ' Set the password for the first entry that will be opened.
                    Me.ZipFile.Password = Me.Password

                    ' Set function parameters for the file contained in the zip archive at the selected entry index just
                    ' in case the no other files are used.
                    With Me.ZipFile.EntryByIndex(_EntryIndex)
                        Me.UncompressedLength = .Size
                        ' Only the file name is kept, e.g. "logs/run.vexp" gives "run.vexp".
                        Me.FriendlyName = Path.GetFileName(.Name)
                        ' Paths ends up with exactly one item.
                        Me.Paths.Add(.Name)
                    End With
                End If
            Catch ex As Exception
                ReaderUtils.LogException(Of Readers.FileSourceZipEntry)(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Extracts the first file contained in the zip archive and copies it to the temporary directory.
    ''' </summary>
    ''' <returns>True if file was successfully extracted, false otherwise.</returns>
    Public Overrides Function RetrieveFile() As Boolean
        ' Paths(0) is the selected entry. If Update found no entry, this throws and the method
        ' returns False.
        Try
            ' Set the temp file path of the zip file contained in the temp directory.
            Me.TempFile = Path.Combine(Me.TempPath, Me.ID & Path.GetExtension(Me.Paths(0)))

            ' Extract the file into the temp directory.
            Using loOutStream As FileStream = File.Create(Me.TempFile)
                ' Get the input stream of the file in the zip and write all its data to the temp file.
                Using loInStream As Stream = Me.OpenStream()
                    loInStream.CopyTo(loOutStream)
                End Using
            End Using

            ' The temp file must be the same size of the file in the zip archive.
            If Utility.GetFileSize(Me.TempFile) = Me.UncompressedLength Then
                ' Here UncompressedLength is the size of the same entry that was copied.
                Return True
            Else
                ' Errors detected, delete corrupted temp file.
                Utility.DeleteFile(Me.TempFile)
                Me.TempFile = String.Empty
            End If

        Catch ex As Exception
            ' Exception raised, delete corrupted temp file.
            Utility.DeleteFile(Me.TempFile)
            Me.TempFile = String.Empty
        End Try

        Return False
    End Function

#End Region

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the path of the temp directory
    ''' </summary>
    Private Property TempPath As String = String.Empty

    ''' <summary>
    ''' Gets or sets the Password
    ''' </summary>
    Private Property Password As String

    ''' <summary>
    ''' Gets or sets the zipfile
    ''' </summary>
    Private Property ZipFile As ZipFile

    ''' <summary>
    ''' Entry File Index
    ''' </summary>
    Private ReadOnly _EntryIndex As Integer

#End Region

End Class
