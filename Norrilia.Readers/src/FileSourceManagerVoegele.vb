' Downloads files named by share-host links into a temp folder and offers them as file sources
' read by VogeleReader. AddFiles must run first: it derives an ID from each link's md5 query
' value, keeps the link in Files and registers a source named after the ID. RetrieveData reuses a
' working file already on disk or calls DownloadFile, which maps the source's file name back to
' its link, streams the response to the temp folder and reports an eFileSourceResult.
Imports System.Threading
Imports LORDATIX

Public NotInheritable Class FileSourceManagerVoegele
	Inherits NorriliaFileSourceManager

	Private Property Server As VoegeleServer

	Private ReadOnly Property WebClient As Net.Http.HttpClient

	Private Property TempPath As String

	Public Property ErrorMessage As String
		Get
			Return mErrorMessage
		End Get
		Private Set(value As String)
			mErrorMessage = value
		End Set
	End Property

	''' <summary>
	''' Links kept by AddFiles; DownloadFile searches them to turn a source ID back into its link.
	''' </summary>
	Public ReadOnly Property Files As ObjectModel.Collection(Of String)

	''' <param name="asTempPath">Temp Verzeichnis</param>
	Public Sub New(asTempPath As String, aoLookupTables As LookupTables, aoServer As VoegeleServer)
		Dim _clientHandler As Net.Http.HttpClientHandler

		LookupTables = aoLookupTables

		Server = aoServer
		TempPath = asTempPath
		_Files = New ObjectModel.Collection(Of String)
		_clientHandler = New Net.Http.HttpClientHandler()
		If _clientHandler.SupportsAutomaticDecompression Then
			_clientHandler.AutomaticDecompression = Net.DecompressionMethods.GZip
		End If
		_WebClient = New Net.Http.HttpClient(_clientHandler)
	End Sub

	''' <summary>
	''' The manager owns the HttpClient and every registered source and disposes them all.
	''' </summary>
	Protected Overrides Sub Dispose(disposing As Boolean)
		WebClient?.Dispose()
		For Each oSource In FileSources
			oSource.Dispose()
		Next
		MyBase.Dispose(disposing)
	End Sub

       Public Overrides Sub DetermineFileTypes()
           For Each _Source In FileSources
               ' CreateReader ignores its argument, so each source gets a fresh reader.
               Dim _Reader = TryCast(CreateReader(_Source), DataFileReaderBase)
               If _Reader IsNot Nothing Then
                   _Reader.DetermineFileType(Me, _Source)
               End If
           Next
       End Sub

       Public Overrides Function RetrieveData(aSource As FileSource, aFileRequested As Boolean, aCancelToken As System.Threading.CancellationToken) _
	As FileSourceResult
           If aSource Is Nothing Then Throw New ArgumentNullException(NameOf(aSource))

           Dim _Ret As FileSourceResult
           ' A file already on disk counts as success without network access; otherwise Result
           ' blocks until the download ends unless cancellation was already requested, and a
           ' Missing result ends up as Failed.
           If System.IO.File.Exists(aSource.WorkingFile) Then
               _Ret = New FileSourceResult(eFileSourceResult.Succeeded)
           Else
               Dim _Task = DownloadFile(aSource.FileName, aCancelToken)
               If aCancelToken.IsCancellationRequested Then
                   _Ret = New FileSourceResult(eFileSourceResult.Canceled)
               ElseIf _Task IsNot Nothing AndAlso _Task.Result = eFileSourceResult.Succeeded Then
                   aSource.Update()
                   _Ret = New FileSourceResult(eFileSourceResult.Succeeded)
               ElseIf _Task IsNot Nothing AndAlso _Task.Result = eFileSourceResult.Canceled Then
                   _Ret = New FileSourceResult(eFileSourceResult.Canceled)
               Else
                   _Ret = New FileSourceResult(eFileSourceResult.Failed)
               End If
           End If
           Return _Ret
       End Function

	Public Overrides Function CreateReader(aoSource As FileSource) As FileSourceReader
		Return New VogeleReader(LookupTables, MappingPath)
	End Function

	''' <summary>
	''' Pairs each current source with the previous direct source of the same FriendlyName, adding
	''' the old ID when found and the new one otherwise; returns True if any pair matched.
	''' </summary>
	Public Overrides Function MergeKeys(aPrevious As FileSourceManager, aKeys As ObjectModel.Collection(Of String)) As Boolean
		If aPrevious Is Nothing Then Throw New ArgumentNullException(NameOf(aPrevious))
		If aKeys Is Nothing Then Throw New ArgumentNullException(NameOf(aKeys))

		Dim _Matched = False
		For Each _new In FileSources
			Dim _old = aPrevious.FileSources.SingleOrDefault(Function(a) a.IsDirect AndAlso a.FriendlyName = _new.FriendlyName)
			If _old Is Nothing Then
				aKeys.Add(_new.ID)
			Else
				aKeys.Add(_old.ID)
				_Matched = True
			End If
		Next
		Return _Matched
	End Function

	''' <summary>
	''' Skips blank lines, links without an ID and IDs already present; a share-host link whose
	''' query holds md5=ab12 adds a source with ID ab12 at ab12.csv in TempPath.
	''' </summary>
	Public Sub AddFiles(asFiles As String)
		Dim _FileName As String
		Dim _FileID As String

		If String.IsNullOrWhiteSpace(asFiles) Then Throw New ArgumentNullException(NameOf(asFiles))

		Using _Reader As System.IO.StringReader = New System.IO.StringReader(asFiles)

			Do
				_FileName = _Reader.ReadLine()
				If _FileName Is Nothing Then Exit Do
				If Not String.IsNullOrWhiteSpace(_FileName) Then
					_FileID = IDFromURI(_FileName)
					If Not String.IsNullOrWhiteSpace(_FileID) Then

						If Not FileSources.Any(Function(item) item.ID = _FileID) Then
							Files.Add(_FileName)
							mFileSources.Add(New FileSourceUncompressed(System.IO.Path.Combine(TempPath, _FileID & ".csv"), True, _FileID))
						End If
					End If
				End If
			Loop
		End Using
	End Sub

	''' <summary>Server setting: accepted share-link host; the default is the service's own.</summary>
	Public Shared Property ShareHostSetting As String = "https://wwshare.services.wirtgen-group.com/"

	''' <summary>
	''' Yields the md5 query value only for well-formed absolute links starting with
	''' ShareHostSetting, ignoring case; anything else gives an empty string, never Nothing.
	''' </summary>
	Public Shared Function IDFromURI(asURI As String) As String
		Dim _Ret = String.Empty

		If Not String.IsNullOrWhiteSpace(asURI) AndAlso asURI.StartsWith(ShareHostSetting, StringComparison.OrdinalIgnoreCase) AndAlso
		 Uri.IsWellFormedUriString(asURI, UriKind.Absolute) Then
			Dim _URI = New Uri(asURI)
			_Ret = System.Web.HttpUtility.ParseQueryString(_URI.Query)("md5")
			If String.IsNullOrWhiteSpace(_Ret) Then
				_Ret = String.Empty
			End If
		End If
		Return _Ret
	End Function

	Private Async Function DownloadFile(asSourceFile As String, aCancelToken As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of LORDATIX.eFileSourceResult)
		Dim _ret As eFileSourceResult

		Try
			' The file name without extension is the ID; duplicate links for one ID make
			' SingleOrDefault throw, which is reported as Failed.
			Dim _FileID = System.IO.Path.GetFileNameWithoutExtension(asSourceFile)
			Dim _FileURL = Files.SingleOrDefault(Function(item) String.Equals(IDFromURI(item), _FileID, StringComparison.OrdinalIgnoreCase))

			If String.IsNullOrEmpty(_FileURL) Then
				_ret = eFileSourceResult.Failed
			Else
				Dim _FileURI = New Uri(_FileURL)
				Dim _FilePath = System.IO.Path.Combine(TempPath, asSourceFile)

				' Headers-only completion lets the body stream straight to disk; 404 maps to
				' Missing, any other non-200 status to Failed.
				Using _Message = Await WebClient.GetAsync(_FileURI, Net.Http.HttpCompletionOption.ResponseHeadersRead, aCancelToken).ConfigureAwait(False)
					If _Message.StatusCode = Net.HttpStatusCode.NotFound Then
						_ret = eFileSourceResult.Missing
					ElseIf _Message.StatusCode <> Net.HttpStatusCode.OK Then
						_ret = eFileSourceResult.Failed
					Else
						Try
							Using _Stream = Await _Message.Content.ReadAsStreamAsync().ConfigureAwait(False),
							 _FileStream = New System.IO.FileStream(_FilePath, IO.FileMode.Create)
								Await _Stream.CopyToAsync(_FileStream).ConfigureAwait(False)
							End Using
						Catch
							' Removes a partial file before rethrowing, so no incomplete download
							' remains at the target path.
							System.IO.File.Delete(_FilePath)
							Throw
						End Try
						_ret = eFileSourceResult.Succeeded
					End If
				End Using
			End If
		Catch ex As TaskCanceledException
			' Cancellation yields Canceled without setting ErrorMessage.
			_ret = eFileSourceResult.Canceled
		Catch ex As Exception
			ErrorMessage = ex.Message
			_ret = eFileSourceResult.Failed
		End Try
		Return _ret
	End Function

	Private mErrorMessage As String
End Class
