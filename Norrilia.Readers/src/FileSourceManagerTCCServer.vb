#Region "Imports"

Imports System.IO
Imports System.Globalization
Imports System.Security
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports LORDATIX
Imports System.Net.Http
Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions
Imports System.Net
Imports System.Web

#End Region

''' <summary>
''' Lists .tds data files held on a remote file server reached over HTTP, keeps the selected ones as
''' file sources, and downloads each into TempPath when asked. RetrieveFolders must run first: it
''' sets BaseURL, logs in and resolves FileSpaceID, and every later request depends on these.
''' </summary>
Public NotInheritable Class FileSourceManagerTccServer
  Inherits NorriliaFileSourceManager
  ''' <summary>Server setting: base address, {0} = organization; the default is the service's own.</summary>
  Public Shared Property BaseUrlSetting As String = "https://{0}.myconnectedsite.com/tcc/"

#Region " Fields "

  ''' <summary>
  ''' Set at the start of Dispose. IsDeactivated reads it, so long-running listing loops stop once
  ''' the manager is disposed.
  ''' </summary>
  Private _IsDisposed As Boolean

  Private _Server As TccServer
  Private _WebClient As HttpClient

  Private _BaseURL As Uri
  Private _IsAuthenticated As Boolean
  ''' <summary>
  ''' Empty until FindFileSpace matches a file space. Every Dir, FastDir and files request sends it
  ''' as filespaceid.
  ''' </summary>
  Private _FileSpaceID As String = String.Empty
  ''' <summary>
  ''' Local folder that holds each selected file's working copy. SelectSources and DownloadFile both
  ''' build the path as this folder plus the remote file name, so the two must stay in agreement.
  ''' </summary>
  Private _TempPath As String
  Private mPassword As SecureString
  Private mErrorMessage As String

  ''' <summary>
  ''' Filled by GetFileList during RetrieveFolders. Files is a read-only view over this same
  ''' collection, so clearing or adding here shows through Files at once.
  ''' </summary>
  Private _InternalFiles As Collection(Of TccFile)
  Private _Files As ReadOnlyCollection(Of TccFile)

#End Region

#Region " Properties "

  Private Property IsDisposed() As Boolean
    Get
      Return _IsDisposed
    End Get
    Set(Value As Boolean)
      _IsDisposed = Value
    End Set
  End Property

  Private Property Server() As TccServer
    Get
      Return _Server
    End Get
    Set(Value As TccServer)
      _Server = Value
    End Set
  End Property

  Private ReadOnly Property WebClient() As HttpClient
    Get
      Return _WebClient
    End Get
  End Property

  Private Property BaseURL() As Uri
    Get
      Return _BaseURL
    End Get
    Set(value As Uri)
      _BaseURL = value
    End Set
  End Property

  Private Property IsAuthenticated() As Boolean
    Get
      Return _IsAuthenticated
    End Get
    Set(value As Boolean)
      _IsAuthenticated = value
    End Set
  End Property

  Public Property FileSpaceID() As String
    Get
      Return _FileSpaceID
    End Get
    Set(value As String)
      _FileSpaceID = value
    End Set
  End Property

  Private Property TempPath() As String
    Get
      Return _TempPath
    End Get
    Set(value As String)
      _TempPath = value
    End Set
  End Property

  Public Property Password() As SecureString
    Get
      Return mPassword
    End Get
    Set(Value As SecureString)
      ' When a different SecureString is assigned, the previous one is disposed, so the caller
      ' hands over ownership and must not use the old instance afterwards. Assigning the same
      ' instance again keeps it alive.
      If mPassword IsNot Nothing _
         AndAlso Not Object.ReferenceEquals(mPassword, Value) Then
        mPassword.Dispose()
      End If
      mPassword = Value
    End Set
  End Property

  ''' <summary>
  ''' Set by SendRequest, ParseError and RetrieveFolders. SendRequest clears it at the start of
  ''' every request, so it describes only the latest call.
  ''' </summary>
  Public Property ErrorMessage() As String
    Get
      Return mErrorMessage
    End Get
    Private Set(value As String)
      mErrorMessage = value
    End Set
  End Property
  Private ReadOnly Property InternalFiles() As Collection(Of TccFile)
    Get
      Return _InternalFiles
    End Get
  End Property
  Public ReadOnly Property Files() As ReadOnlyCollection(Of TccFile)
    Get
      Return _Files
    End Get
  End Property
#End Region

#Region " Constructors "

  Public Sub New(
    asTempPath As String,
    aoLookupTables As LookupTables,
    aoServer As TccServer)

    MyBase.LookupTables = aoLookupTables
    Me.Server = aoServer
    Me.TempPath = asTempPath
    _InternalFiles = New Collection(Of TccFile)()
    ' Files wraps the live InternalFiles collection rather than a copy of it.
    _Files = New ReadOnlyCollection(Of TccFile)(InternalFiles)

    ' The handler asks for GZip-compressed replies and unpacks them, so response bodies reach
    ' callers as plain text.
    Dim ltHandler As New HttpClientHandler()
    If ltHandler.SupportsAutomaticDecompression Then
      ltHandler.AutomaticDecompression = DecompressionMethods.GZip
    End If
    _WebClient = New HttpClient(ltHandler)
  End Sub

#End Region

#Region " Finalizers "

  ''' <summary>
  ''' Releases the unmanaged resources used by this instance
  ''' and optionally releases the managed resources.</summary>
  ''' <param name="disposing">
  ''' When true, releases both managed and unmanaged resources; when 
  ''' false, only releases unmanaged resources.</param>
  ''' <remarks>This method is called by the public Dispose method 
  ''' and by the Finalize method.  Dispose method is called by the 
  ''' user to release resources.  The Finalize method is called by
  ''' the CLR garbage collector.</remarks>
  Protected Overrides Sub Dispose(disposing As Boolean)

    ' Flagged before anything is released, so loops that check IsDeactivated stop on their next
    ' pass.
    Me.IsDisposed = True

    ' Disposing the client makes any request still in flight fail with ObjectDisposedException,
    ' which SendRequest and DownloadFile swallow.
    Me.WebClient?.Dispose()
    Me.Password?.Dispose()

    For Each ltSource In Me.FileSources
      ltSource.Dispose()
    Next

    MyBase.Dispose(disposing)
  End Sub

#End Region

#Region " Methods "

  ''' <summary>
  ''' True when the caller has cancelled or the manager has been disposed. The folder loops and
  ''' RetrieveData use it to stop early.
  ''' </summary>
  Private Function IsDeactivated(aCancelToken As CancellationToken) As Boolean
    Return aCancelToken.IsCancellationRequested OrElse Me.IsDisposed
  End Function

  <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")>
  Public Overrides Sub DetermineFileTypes()

    For Each ltSource In Me.FileSources

      ' CreateReader always returns a TaggedDataReader; any source whose reader is not a
      ' DataFileReaderBase is skipped.
      Dim ltReader As DataFileReaderBase = TryCast(Me.CreateReader(ltSource), DataFileReaderBase)
      If ltReader IsNot Nothing Then
        ltReader.DetermineFileType(Me, ltSource)
      End If

    Next

  End Sub

  'E1FO- Process Method for FileSourceManagerTCCServer to RetrieveData
  <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")>
  Public Overrides Function RetrieveData(
ByVal aSource As FileSource,
ByVal aFileRequested As Boolean,
ByVal aCancelToken As CancellationToken) As FileSourceResult

    If aSource Is Nothing Then
      Throw New ArgumentNullException("aSource")
    End If

    ' A working file already on disk counts as done, so a file that was downloaded once is not
    ' fetched again.
    If File.Exists(aSource.WorkingFile) Then
      Return New FileSourceResult(eFileSourceResult.Complete, Nothing)
    ElseIf IsDeactivated(aCancelToken) Then
      Return New FileSourceResult(eFileSourceResult.Deactivated, Nothing)
    Else    'E1FO- If File doesn't exist then do this...
      'E1FO- Lets try downloading the file.
      Dim task = DownloadFile(aSource.OriginalPath, aCancelToken)
      ' Checked right after the download starts, before waiting on it. A cancel that arrives later
      ' surfaces inside DownloadFile, which then returns False, and the result is Failed.
      If aCancelToken.IsCancellationRequested Then
        Return New FileSourceResult(eFileSourceResult.Deactivated, Nothing)
      Else
        ' Blocks until DownloadFile finishes; a Nothing task is read as False.
        Dim bRes As Boolean = If(task?.Result, False)
        If bRes Then
          aSource.Update() ' set lastModified time based on file in temp dir
          Return New FileSourceResult(eFileSourceResult.Complete, Nothing)
        Else
          Return New FileSourceResult(eFileSourceResult.Failed, Nothing)
        End If
      End If
    End If
  End Function

  'E1CR- CreateReader Method
  Public Overrides Function CreateReader(aoSource As FileSource) As FileSourceReader
    ' The source is not consulted. Every call builds a fresh reader from the shared lookup tables
    ' and mapping path.
    Return New TaggedDataReader(Me.LookupTables, MyBase.MappingPath)
  End Function

  Public Overrides Function MergeKeys(
    aPrevious As FileSourceManager,
    aKeys As Collection(Of String)) As Boolean

    If aPrevious Is Nothing Then Throw New ArgumentNullException("aPrevious")
    If aKeys Is Nothing Then Throw New ArgumentNullException("aKeys")

    Dim hasFile = False
    For Each thisSource In Me.FileSources
      ' SingleOrDefault throws if the previous manager has two direct sources with the same
      ' friendly name.
      Dim match = aPrevious.FileSources.SingleOrDefault(
      Function(oFS) oFS.IsDirect AndAlso oFS.FriendlyName = thisSource.FriendlyName)
      ' Each current source adds exactly one key: the previous source's ID when a direct source
      ' shares its friendly name, otherwise its own ID. Example: with sources A and B where only A
      ' matches, this adds prevA.ID and B.ID and returns True.
      If match Is Nothing Then
        aKeys.Add(thisSource.ID)
      Else
        aKeys.Add(match.ID)
        hasFile = True
      End If
    Next

    ' True when at least one source was matched to a source in the previous manager.
    Return hasFile
  End Function

  Public Sub SelectSources(aoSources As IEnumerable(Of TccFile))

    If aoSources Is Nothing Then Throw New ArgumentNullException("aoSources")

    ' Reverse yields a buffered sequence, so removing from mFileSources inside the loop does not
    ' disturb the enumeration. Sources whose remote path is no longer selected are removed and
    ' disposed.
    For Each lFileSource In Me.FileSources.Reverse
      If Not aoSources.Any(Function(item) String.Equals(item.Path, lFileSource.OriginalPath, StringComparison.OrdinalIgnoreCase)) Then
        Me.mFileSources.Remove(lFileSource)
        lFileSource.Dispose()
      End If
    Next

    For Each lFile In aoSources
      ' Paths are compared ignoring case, so a selected file that is already present keeps its
      ' existing source and any download it has.
      If Not Me.FileSources.Any(Function(lFileSource) String.Equals(lFile.Path, lFileSource.OriginalPath, StringComparison.OrdinalIgnoreCase)) Then
        ' The working file is TempPath plus the remote file name alone. For example, remote
        ' /P/FieldData/Points/a.tds becomes TempPath\a.tds, the same path DownloadFile writes to.
        Dim lSource As FileSource = New FileSourceUncompressed(IO.Path.Combine(Me.TempPath, IO.Path.GetFileName(lFile.Path)), True)
        ' OriginalPath keeps the full remote path, which RetrieveData later passes to DownloadFile
        ' and the matching above compares against.
        lSource.OriginalPath = lFile.Path
        Me.mFileSources.Add(lSource)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Prefers the reply's message field and falls back to reason when message is missing or empty.
  ''' If neither exists, ErrorMessage ends up Nothing.
  ''' </summary>
  Private Sub ParseError(aoFailureResponse As JObject)
    Dim lsPropertyName = "message"
    Me.ErrorMessage = aoFailureResponse.Value(Of String)(lsPropertyName)
    If String.IsNullOrEmpty(Me.ErrorMessage) Then
      lsPropertyName = "reason"
      Me.ErrorMessage = aoFailureResponse.Value(Of String)(lsPropertyName)
    End If
  End Sub

  Public Async Function RetrieveFolders(aCancelToken As CancellationToken) As Task(Of Boolean)

    'build webclient using http
    Try
      ' The {0} in BaseUrlSetting is replaced by the organization name. A value that yields an
      ' invalid URI, or any other failure here, is reported as an invalid organization name.
      Dim lsBaseURL = String.Format(CultureInfo.CurrentCulture, BaseUrlSetting, Me.Server.Organization.GetValue())
      'technically aren't posting anything here
      Me.BaseURL = New Uri(lsBaseURL)
      Me.ErrorMessage = String.Empty
    Catch ex As Exception
      Me.ErrorMessage = "Invalid organization name."
      Return False
    End Try

    ' Login happens once per manager, and IsAuthenticated stays True until Logoff succeeds.
    If Not Me.IsAuthenticated Then
      Await Me.GetAuthentication(aCancelToken).ConfigureAwait(False)
    End If

    If Me.IsAuthenticated Then
      ' FileSpaceID must be resolved before any listing, because every Dir and FastDir request
      ' carries it.
      Dim lbResult = Await Me.FindFileSpace(Me.Server.Filespace.GetValue(), aCancelToken).ConfigureAwait(False)
      If lbResult = False Then Return False

      ' Earlier results are dropped, so Files reflects only this run.
      Me.InternalFiles.Clear()

      'Find all the folders in /Projects if we need.
      Dim lFolders = Await Me.FetchFoldersList("/Projects", aCancelToken)
      Dim lProductionFoldersPath As String
      Dim lbPopulated As Boolean = False

      For Each lFolder In lFolders
        If Me.IsDeactivated(aCancelToken) Then Exit For
        ' First pass: the Points folder under FieldData in each project.
        lProductionFoldersPath = String.Format("/Projects/{0}/FieldData/Points", lFolder)
        Dim lbResultx = Await Me.GetFileList(lProductionFoldersPath, aCancelToken).ConfigureAwait(False)
        ' GetFileList returns True whenever it finishes, so lbPopulated records that some listing
        ' ran, not that a file was found.
        If lbResultx = True Then lbPopulated = True
      Next

      'lastly search root directory in case someone actually uses this crap.
      lFolders = Await Me.FetchFoldersList("/", aCancelToken)
      Dim lCompactionFoldersPath As String
      For Each lFolder In lFolders
        If aCancelToken.IsCancellationRequested Then Exit For

        lProductionFoldersPath = String.Format("/{0}/Machine Control Data/.Production-Data-Thermal", lFolder)
        Dim lActualFolders = Await Me.FetchFoldersList(lProductionFoldersPath, aCancelToken)
        ' Sorted with the default string comparer, so files are added folder by folder in name
        ' order.
        lActualFolders.Sort()

        For Each lActual In lActualFolders
          If Me.IsDeactivated(aCancelToken) Then Exit For
          Dim lbResultx = Await Me.GetFileList(String.Format("{0}/{1}", lProductionFoldersPath, lActual), aCancelToken).ConfigureAwait(False)
          If lbResultx = True Then lbPopulated = True
        Next

        lCompactionFoldersPath = String.Format("/{0}/Machine Control Data/.Production-Data-Compaction", lFolder)
        lActualFolders = Await Me.FetchFoldersList(lCompactionFoldersPath, aCancelToken)
        lActualFolders.Sort()

        For Each lActual In lActualFolders
          If Me.IsDeactivated(aCancelToken) Then Exit For
          Dim lbResultx = Await Me.GetFileList(String.Format("{0}/{1}", lCompactionFoldersPath, lActual), aCancelToken).ConfigureAwait(False)
          If lbResultx = True Then lbPopulated = True
        Next

      Next

      Return lbPopulated
    Else
      Return False
    End If

  End Function

  ''' <summary>
  ''' Returns the names of the folder entries at aPath. An empty reply, or one whose success flag is
  ''' not true, yields an empty list, so callers simply loop zero times.
  ''' </summary>
  Private Async Function FetchFoldersList(aPath As String, aCancelToken As CancellationToken) As Task(Of List(Of String))
    Dim loJSON As JObject = Nothing
    Dim lsResponse = String.Empty
    Dim lFolderList As New List(Of String)

    Dim lsRequest = String.Format("Dir?recursive=false&wantnotifications=false&wantacls=false&path={0}&filespaceid={1}", Uri.EscapeDataString(aPath), Uri.EscapeDataString(Me.FileSpaceID))
    Dim lFileUri = New Uri(Me.BaseURL, lsRequest)
    'send to server and get response
    Dim loMessage = New HttpRequestMessage(HttpMethod.Get, lFileUri)

    Using loMessage
      lsResponse = Await Me.SendRequest(loMessage, aCancelToken).ConfigureAwait(False)
    End Using

    If Not String.IsNullOrEmpty(lsResponse) Then
      loJSON = JObject.Parse(lsResponse)
    End If

    ' When loJSON is Nothing, the conditional access gives Nothing, which If treats as False.
    If loJSON?.Value(Of Boolean)("success") Then
      ' The recursive-descent query picks folder entries from an entries array at any depth of the
      ' reply.
      For Each tagFolder In loJSON.SelectTokens("$..entries[?(@.type=='folder')]")
        Dim folderName As String = tagFolder.Value(Of String)("entryName")
        lFolderList.Add(folderName)
      Next
    End If

    Return lFolderList

  End Function

  Private Async Function GetAuthentication(aCancelToken As CancellationToken) As Task(Of Boolean)

    Dim lbReturn = False

    Dim loJSON As JObject = Nothing
    Dim lsResponse As String

    ' The password is held as plain text only long enough to build the query, where it is trimmed
    ' and escaped. The placeholders are out of order: {1} is the username, {0} the organization
    ' and {2} the password.
    Dim lsPassword As String = Utility.SecureStringToString(Me.Password)
    'Create our login message text
    Dim lsRequest = String.Format(
      CultureInfo.CurrentCulture,
      "login?username={1}&orgname={0}&password={2}&applicationkey=Norrilia",
      Uri.EscapeDataString(If(Me.Server.Organization.GetValue(), String.Empty)),
      Uri.EscapeDataString(If(Me.Server.Username.GetValue(), String.Empty)),
      Uri.EscapeDataString(lsPassword.Trim()))
    Dim loLoginUri = New Uri(Me.BaseURL, lsRequest)

    ' Drops the local references to the plain-text password and to the query that holds it, once
    ' the URI has been built.
    lsPassword = String.Empty
    lsPassword = Nothing
    lsRequest = String.Empty
    lsRequest = Nothing

    Dim message = New HttpRequestMessage(HttpMethod.Get, loLoginUri)

    Using message
      lsResponse = Await Me.SendRequest(message, aCancelToken).ConfigureAwait(False)
    End Using

    ' A reply that does not parse leaves the manager unauthenticated without calling ParseError. A
    ' parsed failure takes its message from ParseError.
    If ReaderUtils.JsonTryParse(lsResponse, loJSON) Then
      If loJSON.Value(Of Boolean)("success") Then
        Me.IsAuthenticated = True
        lbReturn = True
      Else
        Me.ParseError(loJSON)
      End If
    End If

    Return lbReturn
  End Function

  'Get File Space ID for document retrieval (This is used in GETFILE)
  Private Async Function FindFileSpace(
    ByVal asTitle As String, ByVal aCancelToken As CancellationToken) As Task(Of Boolean)

    Dim lbReturn = False

    'This is the function that got this up and working!
    Dim loJSON As JObject = Nothing
    Dim lsResponse As String = String.Empty
    Dim loFileSpaces As JArray = Nothing

    ' Cleared first, so a failed lookup never leaves an earlier file space in use.
    Me.FileSpaceID = String.Empty

    Dim loFileSpaceUri = New Uri(Me.BaseURL, "GetFileSpaces?filter=myorg")
    Dim message = New HttpRequestMessage(HttpMethod.Get, loFileSpaceUri)

    Using message
      lsResponse = Await Me.SendRequest(message, aCancelToken).ConfigureAwait(False)
    End Using

    If Not String.IsNullOrEmpty(lsResponse) Then
      loJSON = JObject.Parse(lsResponse)
    End If

    If loJSON IsNot Nothing Then
      If loJSON.Value(Of Boolean)("success") Then
        ' The filespaces array is read only from a successful reply. Otherwise it stays Nothing
        ' and the method returns False.
        loFileSpaces = CType(loJSON("filespaces"), JArray)
      End If
      If loFileSpaces IsNot Nothing Then
        For Each item As JObject In loFileSpaces
          ' The first entry whose title or shortname equals asTitle, ignoring case, wins. For
          ' example, asTitle "Site" matches an entry with shortname "SITE" even if its title
          ' differs.
          If String.Equals(item.Value(Of String)("title"), asTitle, StringComparison.OrdinalIgnoreCase) Then
            Me.FileSpaceID = item.Value(Of String)("fileSpaceId")
            lbReturn = True
            Exit For
          ElseIf String.Equals(item.Value(Of String)("shortname"), asTitle, StringComparison.OrdinalIgnoreCase) Then
            Me.FileSpaceID = item.Value(Of String)("fileSpaceId")
            lbReturn = True
            Exit For
          End If
        Next
      End If
    End If

    Return lbReturn
  End Function

  ''' <summary>
  ''' Unlike the other requests, FastDir answers with plain text holding one entry per line, which
  ''' is scanned line by line.
  ''' </summary>
  Private Async Function GetFileList(ByVal asFolderName As String, ByVal aCancelToken As CancellationToken) As Task(Of Boolean)

    Dim lsResponse = String.Empty

    ' The server's start and stop dates are passed to TccFile.Create with each entry.
    Dim ldBeg = Me.Server.StartDate.GetValue()
    Dim ldEnd = Me.Server.StopDate.GetValue()

    Dim lsRequest = String.Format("FastDir?path={0}&filespaceid={1}", Uri.EscapeDataString(asFolderName), Uri.EscapeDataString(Me.FileSpaceID))
    Dim lFileUri = New Uri(Me.BaseURL, lsRequest)
    Dim message = New HttpRequestMessage(HttpMethod.Get, lFileUri)

    Using message
      lsResponse = Await Me.SendRequest(message, aCancelToken).ConfigureAwait(False)
    End Using

    If Not String.IsNullOrEmpty(lsResponse) Then

      Using lSR = New StringReader(lsResponse)
        Dim lsBuff As String = String.Empty
        lsBuff = lSR.ReadLine
        While Not lsBuff Is Nothing

          ' Only lines that start with file|, end in .tds and contain a slash become files. A
          ' folder line or a .txt line is skipped, and an entry for which Create returns Nothing
          ' is dropped.
          If lsBuff.StartsWith("file|", StringComparison.OrdinalIgnoreCase) Then
            If lsBuff.EndsWith(".tds", StringComparison.OrdinalIgnoreCase) Then
              If lsBuff.IndexOf("/"c) <> -1 Then
                Dim lFile = TccFile.Create(lsBuff, ldBeg, ldEnd)
                If lFile IsNot Nothing Then
                  Me.InternalFiles.Add(lFile)
                End If
              End If
            End If
          End If

          lsBuff = lSR.ReadLine
        End While
      End Using
    End If

    ' Returns True even when the reply was empty or held no matching lines.
    Return True
  End Function

  'Download file using Http
  Private Async Function DownloadFile(ByVal asSourcePath As String, aCancelToken As CancellationToken) As Task(Of Boolean)

    Dim lReturn As Boolean = False
    Dim lsTempDir As String = Nothing

    Try

      Dim lsFileName As String = IO.Path.GetFileName(asSourcePath)
      Dim lsRequest = String.Format(CultureInfo.InvariantCulture, "files?filespaceid={0}&path={1}", Uri.EscapeDataString(Me.FileSpaceID), Uri.EscapeDataString(asSourcePath))
      Dim lUri = New Uri(Me.BaseURL, lsRequest)
      ' TempPath plus the remote file name matches the WorkingFile that SelectSources set, so
      ' RetrieveData's File.Exists check finds the file next time.
      lsTempDir = IO.Path.Combine(Me.TempPath, lsFileName)

      ' ResponseHeadersRead returns once the headers arrive, so the body is streamed straight to
      ' disk instead of being held in memory.
      Using lResponse = Await WebClient.GetAsync(lUri, HttpCompletionOption.ResponseHeadersRead, aCancelToken).ConfigureAwait(False)
        ' Returning here exits before the file is opened, so there is nothing to delete.
        If Not lResponse.IsSuccessStatusCode Then Return False
        Using stream = Await lResponse.Content.ReadAsStreamAsync().ConfigureAwait(False)
          ' FileMode.Create truncates any existing file at that path.
          Using saveToFile = New FileStream(lsTempDir, FileMode.Create)
            Await stream.CopyToAsync(saveToFile).ConfigureAwait(False)
          End Using
        End Using
      End Using
      lReturn = True
    Catch ex As ObjectDisposedException
      'generally happens when TGIS closes during downlaod. swallow
    Catch ex As TaskCanceledException
      'generally happens if we cancel the task from tgis close. swallow
    Catch ex As Exception
      ReaderUtils.LogException(Of FileSourceManagerTccServer)(ex)
    End Try
    ' Any failure, including cancellation, removes the partly written file, so a later
    ' RetrieveData does not take it for a finished download.
    If Not lReturn Then Utility.DeleteFile(lsTempDir)

    Return lReturn
  End Function

  ''' <summary>
  ''' Does nothing and returns False when not logged in. IsAuthenticated is cleared only when the
  ''' server reports success, so a failed logoff leaves the flag set.
  ''' </summary>
  Public Async Function Logoff(aCancelToken As CancellationToken) As Task(Of Boolean)

    Dim lbReturn = False
    Dim loJSON As JObject = Nothing
    Dim lsResponse As String

    If Me.IsAuthenticated Then
      Dim loLoginUri = New Uri(Me.BaseURL, "logoff")

      Dim message = New HttpRequestMessage(HttpMethod.Get, loLoginUri)

      Using message
        lsResponse = Await Me.SendRequest(message, aCancelToken).ConfigureAwait(False)
      End Using

      If Not String.IsNullOrEmpty(lsResponse) Then
        loJSON = JObject.Parse(lsResponse)
      End If

      If loJSON IsNot Nothing AndAlso loJSON.Value(Of Boolean)("success") Then
        Me.IsAuthenticated = False
        lbReturn = True
      End If
    End If

    Return lbReturn
  End Function

  'Send request to TCC Server using existing webclient.
  Private Async Function SendRequest(aMessage As System.Net.Http.HttpRequestMessage, aCancelToken As CancellationToken) As Task(Of String)
    ' Returns the reply body, or an empty string when the request fails. The HTTP status is not
    ' checked, so callers judge success from the body's own success field.
    Dim lsReply As String = String.Empty

    Dim lResponse As HttpResponseMessage = Nothing
      Try
        ' Cleared for each request, so a message from an earlier call does not outlive a
        ' successful one.
        Me.ErrorMessage = String.Empty
        lResponse = Await Me.WebClient.SendAsync(aMessage, aCancelToken).ConfigureAwait(False)
        lsReply = Await lResponse.Content.ReadAsStringAsync().ConfigureAwait(False)
      Catch ex As ObjectDisposedException
        'generally happens when TGIS closes during downlaod. swallow
      Catch ex As TaskCanceledException
        'generally happens if we cancel the task from tgis close. update status
        Me.ErrorMessage = "Canceled."
      Catch ex As HttpRequestException
        Dim webException As WebException = TryCast(ex.InnerException, WebException)
        If webException IsNot Nothing Then
          ' A failed name lookup is reported as a server that could not be found, without logging;
          ' other network failures are logged.
          If webException.Status = WebExceptionStatus.NameResolutionFailure Then
            Me.ErrorMessage = "Could not find server."
          Else
            Me.ErrorMessage = "Error contacting server."
            ReaderUtils.LogException(Of FileSourceManagerTccServer)(ex)
          End If
        Else
          Me.ErrorMessage = "Error contacting server."
          ReaderUtils.LogException(Of FileSourceManagerTccServer)(ex)
        End If
      Catch ex As Exception
        ReaderUtils.LogException(Of FileSourceManagerTccServer)(ex)
        Me.ErrorMessage = "Unknown error."
      End Try

    ' Disposed after the body has been read. It stays Nothing if SendAsync itself threw.
    lResponse?.Dispose()

    Return lsReply

  End Function

#End Region

End Class
