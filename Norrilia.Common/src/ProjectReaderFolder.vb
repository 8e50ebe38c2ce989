' Serves project content from a folder on disk through IProjectReader2, resolving relative paths
' against the folder given to the constructor. The listing methods return paths relative to that
' folder, and on any failure they log it and return an empty list instead of throwing. OpenStream
' returns Nothing for a missing or unopenable file, and OpenXPathNavigator builds on it.
' Index-based access is not supported, and Dispose only records that it ran.
Imports System.IO
Imports System.Xml.XPath
Imports Microsoft.Extensions.Logging

Public NotInheritable Class ProjectReaderFolder
    Implements IProjectReader2

    Private disposedValue As Boolean

    Private ReadOnly Property ProjectFolder As String
    Private ReadOnly _Logger As ILogger(Of ProjectReaderFolder)

    Public Sub New(ByVal asDirectory As String)
        ProjectFolder = asDirectory
        _Logger = Instrumentation.LoggerFactory.CreateLogger(Of ProjectReaderFolder)()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
        End If

        disposedValue = True
    End Sub

    Public Function GetDirectories(ByVal asStartPath As String) As System.Collections.ObjectModel.ReadOnlyCollection(Of String) Implements IProjectReader2.GetDirectories

        If asStartPath Is Nothing Then
            Throw New ArgumentNullException(NameOf(asStartPath))
        End If

        Dim asFiles() As String

        Try
            'If asStartPath contains a drive letter, assume absolute path, and do not reconstruct.

            If asStartPath.Contains(Path.VolumeSeparatorChar) Then
                ' Path.VolumeSeparatorChar is the colon on Windows, so a path such as C:\P\Data is
                ' listed as given rather than joined to the project folder.
                asFiles = System.IO.Directory.GetDirectories(asStartPath)
            Else
                'Build full directory path from project root and current path
                asFiles = System.IO.Directory.GetDirectories(System.IO.Path.Combine(ProjectFolder, asStartPath))
            End If

            ' Each result is rebuilt from asStartPath and the subfolder name, keeping the caller's
            ' form: Data gives entries like Data\x, and an absolute input gives absolute results.
            For Index As Integer = 0 To asFiles.Length - 1
                'Remove project path
                asFiles(Index) = System.IO.Path.Combine(asStartPath, Path.GetFileName(asFiles(Index)))
            Next
        Catch ex As Exception
            ' Any failure, such as a missing folder, is logged and turned into an empty list.
            Instrumentation.AddException(ex, _Logger)
            asFiles = Array.Empty(Of String)
        End Try

        Return New Collections.ObjectModel.ReadOnlyCollection(Of String)(asFiles)

    End Function
    Public Function GetFiles(ByVal asStartPath As String) As System.Collections.ObjectModel.ReadOnlyCollection(Of String) Implements IProjectReader2.GetFiles
        If asStartPath Is Nothing Then
            Throw New ArgumentNullException(NameOf(asStartPath))
        End If

        Dim liIndexLocation As Integer
        Dim asFiles() As String

        Try
            ' Absolute paths are rejected here, unlike in GetDirectories; the exception is caught
            ' below, so the caller only sees an empty list.
            If asStartPath.Contains(Path.VolumeSeparatorChar) Then
                Throw New ArgumentException("Absolute path not supported.", NameOf(asStartPath))
            End If

            Dim lsStartPath As String = Path.Combine(ProjectFolder, asStartPath)
            If Not lsStartPath.EndsWith(System.IO.Path.DirectorySeparatorChar, StringComparison.Ordinal) Then lsStartPath &= Path.DirectorySeparatorChar

            'Build full directory path from project root and current path
            asFiles = Directory.GetFiles(lsStartPath, "*", System.IO.SearchOption.AllDirectories)
            ' The cut starts where asStartPath appears at the end of the full path. For example, "C:\P" with
            ' "Data" gives "C:\P\Data\" and index 5, so "C:\P\Data\x\a.xml" becomes
            ' "Data\x\a.xml". An empty asStartPath gives index 0, so full paths are returned.
            liIndexLocation = If(asStartPath.Length = 0, 0, lsStartPath.LastIndexOf(asStartPath, StringComparison.CurrentCultureIgnoreCase))

            ' The listing recurses through AllDirectories, so files in nested folders keep their
            ' subfolder part after the cut.
            For Index As Integer = 0 To asFiles.Length - 1
                'Remove project path
                asFiles(Index) = asFiles(Index).Substring(liIndexLocation)
            Next
        Catch ex As Exception
            Instrumentation.AddException(ex, _Logger)
            asFiles = Array.Empty(Of String)
        End Try

        Return New Collections.ObjectModel.ReadOnlyCollection(Of String)(asFiles)
    End Function

    Public Function OpenStream(asFile As String) As System.IO.Stream Implements IProjectReader2.OpenStream
        Dim lsFullPath As String
        Dim loStream As System.IO.Stream = Nothing

        ' Path.Combine returns asFile unchanged when it is rooted, so both relative and absolute
        ' names reach the file system.
        lsFullPath = Path.Combine(ProjectFolder, asFile)

        ' A missing file or a failed open yields Nothing rather than an exception; the caller owns
        ' and must dispose any stream returned.
        If File.Exists(lsFullPath) Then

            Try
                ' Read sharing lets other readers open the same file, and SequentialScan hints at
                ' front-to-back reading.
                loStream = New FileStream(lsFullPath, FileMode.Open, FileAccess.Read, FileShare.Read, 4096, FileOptions.SequentialScan)
            Catch ex As Exception
                Instrumentation.AddException(ex, _Logger)
            End Try
        End If

        Return loStream
    End Function

    Public Function OpenStream(aiIndex As Integer) As System.IO.Stream Implements IProjectReader2.OpenStream
        Throw New NotSupportedException
    End Function

    Public Function OpenXPathNavigator(asFile As String) As XPathNavigator Implements IProjectReader2.OpenXPathNavigator
        Dim loDoc As Xml.XPath.XPathDocument
        Dim loNav As Xml.XPath.XPathNavigator = Nothing

        Using loStream = OpenStream(asFile)
            If loStream IsNot Nothing Then
                ' The whole document is loaded into memory, so the stream can be closed before the
                ' navigator is used.
                Using loReader = Xml.XmlReader.Create(loStream)
                    loDoc = New Xml.XPath.XPathDocument(loReader)
                End Using

                loNav = loDoc.CreateNavigator
                ' The navigator starts on the root node; this moves it to the first top-level
                ' node, normally the document element.
                loNav.MoveToFirstChild()
            End If
        End Using

        Return loNav
    End Function

    Public Function OpenXPathNavigator(aiIndex As Integer) As XPathNavigator Implements IProjectReader2.OpenXPathNavigator
        Throw New NotSupportedException
    End Function
End Class
