' Serves project content from a zip archive through IProjectReader2 using SharpZipLib. The archive
' is opened once in the constructor and kept until Dispose closes it. File listing filters entries
' by name prefix, and the name-based stream and navigator methods look the entry up and then
' delegate to their index-based overloads. Directory listing is not supported.
Imports System.IO
Imports System.Xml.XPath

Imports ICSharpCode.SharpZipLib

Public NotInheritable Class ZipProjectFile
    Implements IProjectReader2

    Private disposedValue As Boolean

    Private Property InternalZip As ICSharpCode.SharpZipLib.Zip.ZipFile

    ''' <summary>Creates a new project file reader from a zip file.</summary>
    ''' <param name="asFile">The path to the zip file.</param>
    Public Sub New(ByVal asFile As String, ByVal asPassword As String)
        InternalZip = New ICSharpCode.SharpZipLib.Zip.ZipFile(asFile)
        ' The password is kept on the archive and used when an encrypted entry is read.
        InternalZip.Password = asPassword
    End Sub

    Public Sub New(ByVal aoStream As IO.Stream, ByVal asPassword As String)
        If aoStream Is Nothing Then Throw New ArgumentNullException("aoStream")
        ' ZipFile seeks to read the archive's directory, so a stream that cannot seek is first
        ' copied whole into memory.
        If aoStream.CanSeek Then
            InternalZip = New Zip.ZipFile(aoStream)
        Else
            Dim loStream As New MemoryStream()
            aoStream.CopyTo(loStream)
            InternalZip = New Zip.ZipFile(loStream)
        End If

        InternalZip.Password = asPassword
    End Sub

    Friend Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing AndAlso InternalZip IsNot Nothing Then
                InternalZip.Close()
            End If
        End If

        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in 'Dispose(disposing As Boolean)' method
        Dispose(disposing:=True)
    End Sub

    Public Function GetDirectories(ByVal asStartPath As String) As System.Collections.ObjectModel.ReadOnlyCollection(Of String) Implements IProjectReader2.GetDirectories
        Throw New NotSupportedException
    End Function

    Public Function GetFiles(ByVal asStartPath As String) As System.Collections.ObjectModel.ReadOnlyCollection(Of String) Implements IProjectReader2.GetFiles
        Dim loEntry As Zip.ZipEntry
        ' Entries are scanned by index; directory entries are skipped and names are matched by a
        ' case-sensitive prefix as stored, so an empty asStartPath lists every file.
        Dim liEntryCount As Integer = Convert.ToInt32(InternalZip.Count)
        Dim loSubFiles As New List(Of String)(liEntryCount)

        For Index As Integer = 0 To liEntryCount - 1
            loEntry = InternalZip.EntryByIndex(Index)

            If loEntry.IsFile AndAlso loEntry.Name.StartsWith(asStartPath, StringComparison.Ordinal) Then
                loSubFiles.Add(loEntry.Name)
            End If
        Next

        Return New Collections.ObjectModel.ReadOnlyCollection(Of String)(loSubFiles)
    End Function

    Public Function OpenStream(ByVal asFile As String) As IO.Stream Implements IProjectReader2.OpenStream
        Dim liIndex As Integer
        Dim loStream As IO.Stream

        ' FindEntry ignores case here, unlike GetFiles, and returns -1 when no entry has the name,
        ' which becomes a Nothing result.
        liIndex = InternalZip.FindEntry(asFile, True)

        If liIndex <> -1 Then
            loStream = Me.OpenStream(liIndex)
        Else
            loStream = Nothing
        End If

        Return loStream
    End Function


    Public Function OpenStream(aiIndex As Integer) As System.IO.Stream Implements IProjectReader2.OpenStream
        ' The caller owns the returned entry stream and must dispose it.
        Return InternalZip.GetInputStream(aiIndex)
    End Function

    Public Function OpenXPathNavigator(ByVal asFile As String) As System.Xml.XPath.XPathNavigator Implements IProjectReader2.OpenXPathNavigator
        Dim liIndex As Integer
        Dim loNavigator As Xml.XPath.XPathNavigator

        liIndex = InternalZip.FindEntry(asFile, True)

        If liIndex <> -1 Then
            loNavigator = Me.OpenXPathNavigator(liIndex)
        Else
            loNavigator = Nothing
        End If

        Return loNavigator
    End Function

    Public Function OpenXPathNavigator(aiIndex As Integer) As XPathNavigator Implements IProjectReader2.OpenXPathNavigator
        Dim loDoc As Xml.XPath.XPathDocument
        Dim loNav As Xml.XPath.XPathNavigator = Nothing

        ' The whole entry is loaded into memory before the stream is disposed, and the navigator
        ' then moves from the root to its first child.
        Using loStream = OpenStream(aiIndex)
            If loStream IsNot Nothing Then
                Using loReader = Xml.XmlReader.Create(loStream)
                    loDoc = New Xml.XPath.XPathDocument(loReader)
                End Using

                loNav = loDoc.CreateNavigator
                loNav.MoveToFirstChild()
            End If
        End Using

        Return loNav
    End Function


End Class
