' Manages data files that come from a remote session server over HTTP and keeps them as zip-backed
' file sources in a temporary folder. RetrieveProjects sets BaseURL from the server setting, and
' GetAuthentication, RetrieveSessions and DownloadFile all build their addresses on it, so it must
' run first. GetAuthentication sets a Basic header on the shared HttpClient, which every later
' request then carries. RetrieveSessions fills Sessions, which DownloadFile searches when
' RetrieveData finds no working file on disk. AddFiles keeps the file source list in step with the
' set of requested IDs.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Text
Imports System.Threading
Imports TELVORIX.PaveIR.ReaderLib
Imports System.IO
Imports LORDATIX

Public NotInheritable Class FileSourceManagerMcaServer
    Inherits NorriliaFileSourceManager

    ''' <summary>
    ''' Supplies the server address, project, credentials and date range used to build every
    ''' request.
    ''' </summary>
    Private Property Server As TelvorixMcaServer
    ''' <summary>
    ''' Shared by every request, and it carries the Basic authorization header that
    ''' GetAuthentication sets as default.
    ''' </summary>
    Private ReadOnly Property WebClient As Net.Http.HttpClient
    Private Property BaseURL As Uri
    ''' <summary>
    ''' Set to True when the project list request succeeds, and to False when it is refused with
    ''' 401.
    ''' </summary>
    Property IsOwner As Boolean
    Private Property TempPath As String

    Private mIsAuthenticated As Boolean
    Property IsAuthenticated As Boolean
        Get
            Return mIsAuthenticated
        End Get
        Private Set(value As Boolean)
            mIsAuthenticated = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the outcome of the last network step; RetrieveProjects and RetrieveSessions use its
    ''' emptiness or content to decide their result.
    ''' </summary>
    Private mErrorMessage As String
    Property ErrorMessage As String
        Get
            Return mErrorMessage
        End Get
        Private Set(value As String)
            mErrorMessage = value
        End Set
    End Property

    Private ReadOnly Property InternalProjects As Collection(Of String)
    ''' <summary>
    ''' A read-only view over InternalProjects, so the Clear and Add calls in RetrieveProjects show
    ''' through it without being reassigned.
    ''' </summary>
    ReadOnly Property Projects As ReadOnlyCollection(Of String)

    Private mSessions As ReadOnlyCollection(Of McaSession)
    Property Sessions As ReadOnlyCollection(Of McaSession)
        Get
            Return mSessions
        End Get
        Private Set(value As ReadOnlyCollection(Of McaSession))
            mSessions = value
        End Set
    End Property

    Sub New(asTempPath As String, aoLookupTables As LookupTables, aoServer As TelvorixMcaServer)
        MyBase.New()
        LookupTables = aoLookupTables
        Server = aoServer
        TempPath = asTempPath
        InternalProjects = New Collection(Of String)
        ' The view wraps the collection rather than copying it, which is why Projects can be set
        ' once here.
        Projects = New ReadOnlyCollection(Of String)(InternalProjects)
        Dim loHandler As New Net.Http.HttpClientHandler()
        ' GZip decompression is only turned on when the handler reports support for it.
        If (loHandler.SupportsAutomaticDecompression) Then
            loHandler.AutomaticDecompression = Net.DecompressionMethods.GZip
        End If
        WebClient = New Net.Http.HttpClient(loHandler)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The HTTP client and every file source are disposed before the base class disposes.
        WebClient?.Dispose()
        For Each loSource As FileSource In FileSources
            loSource.Dispose()
        Next
        MyBase.Dispose(disposing)
    End Sub

    Public Overrides Sub DetermineFileTypes()
        For Each loSource As FileSource In FileSources
            ' CreateReader returns the same reader type for every source; sources whose reader is
            ' not a DataFileReaderBase are skipped.
            Dim loReader As DataFileReaderBase = TryCast(CreateReader(loSource), DataFileReaderBase)
            If (loReader IsNot Nothing) Then
                loReader.DetermineFileType(Me, loSource)
            End If
        Next
    End Sub

    Public Overrides Function RetrieveData(aSource As FileSource, aFileRequested As Boolean, aCancelToken As CancellationToken) As FileSourceResult
        If (aSource Is Nothing) Then
            Throw New ArgumentNullException("aSource")
        End If

        Dim loResult As eFileSourceResult
        ' An existing working file counts as already downloaded, so no request is made.
        If (System.IO.File.Exists(aSource.WorkingFile)) Then
            loResult = eFileSourceResult.Completed
        Else
            Dim loDownloadResult = DownloadFile(aSource, aCancelToken)
            If (aCancelToken.IsCancellationRequested) Then
                loResult = eFileSourceResult.Canceled
            ElseIf (If(loDownloadResult?.Result, False)) Then
                aSource.Update()
                loResult = LORDATIX.eFileSourceResult.Completed
            Else
                loResult = LORDATIX.eFileSourceResult.Failed
            End If
        End If

        If (loResult = LORDATIX.eFileSourceResult.Completed) Then
            ' Without a file request, a present or downloaded file is enough; otherwise the source
            ' must also retrieve its file successfully.
            If (Not aFileRequested) Then
                loResult = eFileSourceResult.Completed
            ElseIf (aSource.RetrieveFile) Then
                loResult = LORDATIX.eFileSourceResult.Completed
            Else
                loResult = LORDATIX.eFileSourceResult.Failed
            End If
        End If

        Return New LORDATIX.FileSourceResult(loResult, Nothing)
    End Function

    Public Overrides Function CreateReader(aoSource As FileSource) As FileSourceReader
        Return New TaggedDataReader(LookupTables, MappingPath)
    End Function

    Public Overrides Function MergeKeys(aPrevious As FileSourceManager, aKeys As Collection(Of String)) As Boolean
        If (aPrevious Is Nothing) Then
            Throw New ArgumentNullException("aPrevious")
        End If

        If (aKeys Is Nothing) Then
            Throw New ArgumentNullException("aKeys")
        End If

        Dim lbFoundOne As Boolean

        ' Each current source either takes over the ID of a direct source in the previous manager
        ' with the same friendly name, or keeps its own ID; the return value is True if at least
        ' one match was found.
        For Each loSource As FileSource In FileSources
            ' SingleOrDefault throws if the previous manager has two direct sources sharing the
            ' friendly name.
            Dim loPrevFile As FileSource = aPrevious.FileSources.SingleOrDefault(Function(aItem) _
                                                                                     aItem.IsDirect AndAlso aItem.FriendlyName = loSource.FriendlyName)
            If (loPrevFile Is Nothing) Then
                aKeys.Add(loSource.ID)
            Else
                aKeys.Add(loPrevFile.ID)
                lbFoundOne = True
            End If
        Next

        Return lbFoundOne
    End Function

    Sub AddFiles(aoIDs As IEnumerable(Of String))
        If (aoIDs Is Nothing) Then
            Throw New ArgumentNullException("aoIDs")
        End If

        'remove files that are no longer in request
        For Each loSource As FileSource In FileSources.Reverse
            ' IDs are compared ordinally, so they are case-sensitive; a source whose ID is no
            ' longer requested is removed and disposed.
            If Not aoIDs.Any(Function(item) item.Equals(loSource.ID, StringComparison.Ordinal)) Then
                Me.mFileSources.Remove(loSource)
                loSource.Dispose()
            End If
        Next

        'file not in list, add it
        For Each loID In aoIDs
            Dim lsLocal As String
            Dim loSrcSettings As FileSourceSettings

            ' A repeated ID in aoIDs is added only once, because the second pass finds it already
            ' in FileSources.
            If (Not FileSources.Any(Function(item) item.ID.Equals(loID, StringComparison.Ordinal))) Then
                loSrcSettings = New FileSourceSettings
                loSrcSettings.ID = loID
                ' For ID "abc" this gives friendly name "abc.tds" and local path TempPath\abc.zip.
                loSrcSettings.FriendlyFileName = loID & ".tds"
                lsLocal = System.IO.Path.Combine(TempPath, loID & ".zip")

                loSrcSettings.FullPath = lsLocal
                loSrcSettings.IsDirect = True
                Me.mFileSources.Add(New FileSourceZip(loSrcSettings, TempPath))
            End If
        Next
    End Sub

    Public Async Function RetrieveProjects(aCancelToken As CancellationToken) As Tasks.Task(Of Boolean)
        Dim lsURL As String
        Dim loURI As Uri
        Dim loResult As Net.Http.HttpResponseMessage
        Dim lnTrys As Integer
        Dim lsJsonString As String = ""
        Dim loArray As Newtonsoft.Json.Linq.JArray = Nothing
        Dim lbResult As Boolean

        Dim lsServer As String = Server.Server.GetValue
        ' A trailing slash is needed so relative paths such as "Ping" are appended to the base
        ' path instead of replacing its last segment.
        If Not lsServer.EndsWith("/", StringComparison.Ordinal) Then
            lsServer &= "/"
        End If
        Me.BaseURL = New Uri(lsServer)

        If Not IsAuthenticated Then
            Await GetAuthentication(aCancelToken).ConfigureAwait(False)
        End If

        If IsAuthenticated Then
            ' The range runs from a fixed start up to the current UTC time, using the sortable "s"
            ' format.
            lsURL = String.Format(CultureInfo.InvariantCulture, "GetProjectInfos?fromUTC={0}&toUTC={1}", "2010-01-01T00:00:00", Date.UtcNow.ToString("s", CultureInfo.InvariantCulture))
            loURI = New Uri(Me.BaseURL, lsURL)
            Using loRequest As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, loURI)
                ' Up to three tries; 401 and success stop at once, a 500 waits two seconds before
                ' retrying, and any other status retries at once and leaves ErrorMessage as it
                ' was.
                For lnTrys = 1 To 3
                    loResult = Await WebClient.GetAsync(loURI, aCancelToken).ConfigureAwait(False)
                    Using loResult
                        ' A 401 here clears the error and only marks the user as not owner, so the
                        ' method can still return True without new projects.
                        If (loResult.StatusCode = Net.HttpStatusCode.Unauthorized) Then
                            ErrorMessage = String.Empty
                            Me.IsOwner = False
                            Exit For
                        ElseIf (loResult.IsSuccessStatusCode) Then
                            ErrorMessage = String.Empty
                            IsOwner = True
                            lsJsonString = Await loResult.Content.ReadAsStringAsync().ConfigureAwait(False)
                            Exit For
                        ElseIf (loResult.StatusCode = Net.HttpStatusCode.InternalServerError) Then
                            ErrorMessage = "Server error."
                            Await Tasks.Task.Delay(2000, aCancelToken).ConfigureAwait(False)
                        End If
                    End Using
                Next
            End Using
        End If

        ' The project list is only replaced when the body parses as a JSON array; each element's
        ' "Project" value is added.
        If (ReaderUtils.JsonTryParse(lsJsonString, loArray)) Then
            InternalProjects.Clear()
            For Each loItem As Newtonsoft.Json.Linq.JObject In loArray
                InternalProjects.Add(loItem.Value(Of String)("Project"))
            Next
        End If

        ' The result depends only on ErrorMessage, so a failed authentication returns False
        ' through the message GetAuthentication left.
        If String.IsNullOrEmpty(ErrorMessage) Then
            lbResult = True
        Else
            lbResult = False
        End If

        Return lbResult
    End Function

    Public Async Function RetrieveSessions(aCancelToken As CancellationToken) As Tasks.Task(Of Boolean)
        Dim lsJsonString As String = Nothing
        Dim loArray As Newtonsoft.Json.Linq.JArray = Nothing
        Dim lbResult As Boolean

        If Not IsAuthenticated Then
            Await GetAuthentication(aCancelToken).ConfigureAwait(False)
        End If

        If IsAuthenticated Then
            ' Uses BaseURL, so RetrieveProjects must already have set it.
            Dim lsURL = String.Format(CultureInfo.InvariantCulture, "GetSessionInfosByProject?project={0}", Server.Project.GetValue)
            Dim loURI = New Uri(BaseURL, lsURL)
            Using loMessage = New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, loURI)
                lsJsonString = Await SendRequest(loMessage, aCancelToken).ConfigureAwait(False)
            End Using
        End If

        If (ReaderUtils.JsonTryParse(lsJsonString, loArray)) Then
            ' The window is widened by one day on each side; with StartDate on day 10 and StopDate
            ' on day 12, sessions created from day 9 up to but not including day 13, or updated
            ' after day 9 up to day 13, are kept.
            Dim ldStartCheck = Server.StartDate.GetValue.AddDays(-1)
            Dim ldStopCheck = Server.StopDate.GetValue.AddDays(1)

            Dim loList As New List(Of McaSession)(loArray.Count)

            For Each loItem As Newtonsoft.Json.Linq.JObject In loArray
                Dim ldCreate = loItem.Value(Of DateTime)("CreationDate")
                Dim ldUpdate = loItem.Value(Of DateTime)("LastUpdated")

                If ((ldCreate >= ldStartCheck AndAlso ldCreate < ldStopCheck) OrElse
                    (ldUpdate > ldStartCheck AndAlso ldUpdate <= ldStopCheck)) Then
                    Dim loSession = New McaSession
                    loSession.CreationDate = ldCreate
                    loSession.DataCount = loItem.Value(Of Integer)("SensorDataEventCount")
                    loSession.SessionID = loItem.Value(Of String)("Id")
                    loSession.LastUpdated = ldUpdate
                    loSession.MachineName = loItem.Value(Of String)("Machine")
                    loSession.ProjectID = loItem.Value(Of String)("ProjectId")
                    loList.Add(loSession)
                End If
            Next

            ' Sessions is replaced even when nothing matched; on a parse failure it keeps its
            ' previous value and the method returns False.
            Sessions = New ReadOnlyCollection(Of McaSession)(loList)

            If (loList.Count = 0) Then
                ErrorMessage = String.Format(CultureInfo.CurrentCulture, "No sessions found for '{0}' in the specified date range.", Server.Project.GetValue)
                lbResult = False
            Else
                lbResult = True
            End If
        Else
            lbResult = False
        End If

        Return lbResult
    End Function

    Private Async Function GetAuthentication(aCancelToken As CancellationToken) As Tasks.Task(Of Boolean)
        Dim loURI As Uri
        Dim loResult As Net.Http.HttpResponseMessage
        Dim lnTrys As Integer

        IsAuthenticated = False
        ' The old header is cleared first, so a failed rebuild never leaves stale credentials on
        ' the client.
        WebClient.DefaultRequestHeaders.Authorization = Nothing
        'build auth header
        Dim lsPw = LORDATIX.Utility.SecureStringToString(Server.Password)
        Dim lsHeader = String.Format(CultureInfo.CurrentCulture, "{0}:{1}", Server.Username, lsPw)
        ' Basic authentication sends "username:password" as ASCII bytes encoded in Base64.
        WebClient.DefaultRequestHeaders.Authorization = New Net.Http.Headers.AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.ASCII.GetBytes(lsHeader)))
        'clear password in memory after we're done with it
        lsPw = String.Empty
        lsPw = Nothing
        lsHeader = String.Empty
        lsHeader = Nothing

        ' The Ping request only checks that the credentials are accepted.
        loURI = New Uri(BaseURL, "Ping")

        Using loRequest As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, loURI)
            ' A 401 removes the header and stops; a success marks the client authenticated; a 500
            ' or any other status records the reason and waits two seconds, for at most three
            ' tries.
            For lnTrys = 1 To 3
                loResult = Await WebClient.GetAsync(loURI, aCancelToken).ConfigureAwait(False)
                Using loResult
                    If (loResult.StatusCode = Net.HttpStatusCode.Unauthorized) Then
                        WebClient.DefaultRequestHeaders.Authorization = Nothing
                        If (String.IsNullOrEmpty(loResult.ReasonPhrase)) Then
                            ErrorMessage = "Unauthorized"
                        Else
                            ErrorMessage = loResult.ReasonPhrase
                        End If
                        Exit For
                    ElseIf (loResult.IsSuccessStatusCode) Then
                        ErrorMessage = ""
                        IsAuthenticated = True
                        Exit For
                    ElseIf (loResult.StatusCode = Net.HttpStatusCode.InternalServerError) Then
                        If (String.IsNullOrEmpty(loResult.ReasonPhrase)) Then
                            ErrorMessage = "Server error"
                        Else
                            ErrorMessage = loResult.ReasonPhrase
                        End If
                        IsAuthenticated = False
                        Await Tasks.Task.Delay(2000, aCancelToken).ConfigureAwait(False)
                    Else
                        If (String.IsNullOrEmpty(loResult.ReasonPhrase)) Then
                            ErrorMessage = "Unknown error"
                        Else
                            ErrorMessage = loResult.ReasonPhrase
                        End If
                        IsAuthenticated = False
                        Await Tasks.Task.Delay(2000, aCancelToken).ConfigureAwait(False)
                    End If
                End Using
            Next
        End Using

        Return IsAuthenticated
    End Function

    Private Async Function DownloadFile(aoSource As FileSource, aCancelToken As CancellationToken) As Tasks.Task(Of Boolean)
        Dim lsPath As String
        Dim lbResult As Boolean

        ' Requires Sessions to have been filled by RetrieveSessions; an ID with no matching
        ' session is reported as failure without a request.
        Dim loInfo As McaSession = Sessions.SingleOrDefault(Function(item) item.ID = aoSource.ID)

        If (loInfo Is Nothing) Then
            Return False
        End If

        Dim lsGetURL = String.Format(CultureInfo.InvariantCulture, "GetSessionDataFileByMachine?sessionId={0}&machine={1}&includeRearSensorData=false&fileFormat=2", loInfo.SessionID, loInfo.MachineName)
        Dim loURI = New Uri(BaseURL, lsGetURL)

        lsPath = System.IO.Path.Combine(TempPath, aoSource.WorkingFile)

        Try
            ' ResponseHeadersRead lets the body be streamed to disk instead of being buffered in
            ' memory first.
            Using loResult As Net.Http.HttpResponseMessage = Await WebClient.GetAsync(loURI,
                                                                                           Net.Http.HttpCompletionOption.ResponseHeadersRead,
                                                                                           aCancelToken).ConfigureAwait(False)
                If Not loResult.IsSuccessStatusCode Then Return False
                Using loStream As Stream = Await loResult.Content.ReadAsStreamAsync().ConfigureAwait(False)
                    ' FileMode.Create overwrites any partial file left from an earlier attempt.
                    Using loFileStream As New FileStream(lsPath, FileMode.Create)
                        Await loStream.CopyToAsync(loFileStream).ConfigureAwait(False)
                        lbResult = True
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Any exception, including cancellation, deletes the partial file and leaves the
            ' result False.
            LORDATIX.Utility.DeleteFile(lsPath)
            ErrorMessage = "Error downloading."
        End Try

        Return lbResult
    End Function

    ''' <summary>
    ''' Returns the response body whatever the status code, and an empty string when the request
    ''' throws; ErrorMessage is cleared first so only a caught exception leaves a message.
    ''' </summary>
    Private Async Function SendRequest(aMessage As Net.Http.HttpRequestMessage, aCancelToken As CancellationToken) As Tasks.Task(Of String)
        Dim loResponse As Net.Http.HttpResponseMessage = Nothing
        Dim lsResult As String = String.Empty

        Try
            Try
                ErrorMessage = String.Empty
                loResponse = Await WebClient.SendAsync(aMessage, aCancelToken).ConfigureAwait(False)
                lsResult = Await loResponse.Content.ReadAsStringAsync().ConfigureAwait(False)
            Catch ex As Threading.Tasks.TaskCanceledException
                ErrorMessage = "Canceled."
            Catch ex As Net.Http.HttpRequestException
                ReaderUtils.LogException(Of FileSourceManagerMcaServer)(ex)
                ErrorMessage = "Error contacting server."
            Catch ex As Exception
                ReaderUtils.LogException(Of FileSourceManagerMcaServer)(ex)
                ErrorMessage = "Unknown error."
            End Try
        Finally
            ' The response is disposed whether or not reading the body succeeded.
            If (loResponse IsNot Nothing) Then
                loResponse.Dispose()
            End If
        End Try

        Return lsResult
    End Function
End Class
