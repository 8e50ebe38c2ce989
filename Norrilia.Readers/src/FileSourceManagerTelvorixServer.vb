Imports System.Threading
Imports TELVORIX.PaveIR.eRoutesDownloader
Imports TELVORIX.PaveIR.PPM.Cloud.DraraRenWebServiceV4
Imports LORDATIX

''' <summary>
''' Represents a manager for the files in a NORRILIA Session.
''' </summary>
Public NotInheritable Class FileSourceManagerTelvorixServer
   Inherits NorriliaFileSourceManager

#Region " Constructor "

   ''' <summary>
   ''' Initializes a new instance of the <see cref="FileSourceManagerTelvorixServer"/> class.
   ''' </summary>
   ''' <param name="aoLookupTables"></param>
   ''' <param name="aTempPath">Contains the path name where the files are temporarily unzipped to.</param>
   Public Sub New(ByVal aTempPath As String, ByVal aoLookupTables As LookupTables)

      ' Each instance builds its own downloader; ListProjects sets its credentials before every
      ' listing.
      Me.TempPath = aTempPath
      Me.Downloader = New ERoutesDownloader()
      Me.LookupTables = aoLookupTables
      Me._ProjectSettings = New System.Collections.ObjectModel.Collection(Of ProjectSetting)()

   End Sub

#End Region  ' Constructor

#Region " Public Properties "

#Region " Credentials "

   ''' <summary>
   ''' Gets or sets the User Name.
   ''' </summary>
   Public Property Username As String

   ''' <summary>
   ''' Gets or sets the Server Name.
   ''' </summary>
   Public Property Domain As String

   ''' <summary>
   ''' Gets or sets the Password.
   ''' </summary>
   Public Property Password As Security.SecureString
      Private Get
         Return Me.mPassword
      End Get
      Set(Value As Security.SecureString)
         ' The manager takes ownership of the assigned SecureString and disposes the one it
         ' replaces. Assigning the same instance again leaves it undisposed.
         If Me.mPassword IsNot Nothing AndAlso Not Object.ReferenceEquals(Me.mPassword, Value) Then Me.mPassword.Dispose()
         Me.mPassword = Value
      End Set
   End Property
   Private mPassword As Security.SecureString

   ''' <summary>
   ''' Gets or sets the Start Date.
   ''' </summary>
   Public Property StartDate As Date

   ''' <summary>
   ''' Gets or sets the Stop Date.
   ''' </summary>
   Public Property StopDate As Date

#End Region  ' Credentials

   ''' <summary>
   ''' Contains the path name where the files are temporarily unzipped to.
   ''' </summary>
   ''' <remarks>Separated into a Property to limit the effects of accidentally altering the field directly.</remarks>
   Private Property TempPath As String

   Private Property Downloader As ERoutesDownloader

   ''' <summary>
   ''' ListProjects fills this list, and RetrieveData looks up projects in it by projectID. It
   ''' must be filled before any download.
   ''' </summary>
   Public ReadOnly Property ProjectSettings As ObjectModel.Collection(Of ProjectSetting)

#End Region ' Public Properties

#Region " FileSourceManager "

   Public Overrides Sub DetermineFileTypes()

      Dim loFileSource As FileSource

      For Each loFileSource In Me.FileSources
         ' Every source of this manager gets the same type pair, regardless of file content.
         loFileSource.MajorTypeID = 2
         loFileSource.MinorTypeID = 1
      Next
   End Sub

   ''' <summary>
   ''' Does a one time extraction of the file so that it is accessible from bare disk file i/o.
   ''' </summary>
   ''' <param name="aSource">the file to read</param>
   ''' <param name="aFileRequested">True if the physical file path is requested.</param>
   ''' <param name="aCancelToken">the cancellation token</param>
   ''' <returns>True if the file is available as a bare file low level disk i/o.</returns>
   Public Overrides Function RetrieveData(ByVal aSource As FileSource, ByVal aFileRequested As Boolean, ByVal aCancelToken As CancellationToken) As FileSourceResult
      If aSource Is Nothing Then Throw New ArgumentNullException(NameOf(aSource))

      'If direct ... if bare disk file already
      If IO.File.Exists(aSource.WorkingFile) Then Return New FileSourceResult(eFileSourceResult.Success, Nothing)

      ' Exactly one listed project must match the source ID. Single throws when there is none
      ' or more than one, for example before ListProjects has run.
      Dim loProject = Me.ProjectSettings.Single(Function(aSettings) aSettings.projectID = aSource.ID)
      Me.Downloader.DownloadProject(loProject, aSource.WorkingFile)

      aSource.Update()

      ' The token is only checked once the download has returned, so a cancelled call can still
      ' leave the file on disk.
      If IO.File.Exists(aSource.WorkingFile) Then
         If aCancelToken.IsCancellationRequested Then
            Return New FileSourceResult(eFileSourceResult.Cancel, Nothing)
         Else
            Return New FileSourceResult(eFileSourceResult.Success, Nothing)
         End If
      Else
         Return New FileSourceResult(eFileSourceResult.Fail, Nothing)
      End If

   End Function

   Public Overrides Function CreateReader(aoSource As FileSource) As FileSourceReader
      ' The reader does not depend on the source, so every source gets the same kind of reader.
      Return New TelvorixIRReader(Me.LookupTables, Me.MappingPath)
   End Function


   ''' <summary>
   ''' Merges the list of matched ids from the previous manager file sources to this.  If one is missing then a new one is generated.
   ''' </summary>
   ''' <param name="aPrevious"></param>
   ''' <param name="aKeys"></param>
   ''' <returns></returns>
   ''' <remarks>This function makes sure that the return list is the same count as the current FileSources list.  It auto-adds missing IDs</remarks>
   Public Overrides Function MergeKeys(ByVal aPrevious As FileSourceManager, ByVal aKeys As ObjectModel.Collection(Of String)) As Boolean

      If aPrevious Is Nothing Then Throw New ArgumentNullException(NameOf(aPrevious))
      If aKeys Is Nothing Then Throw New ArgumentNullException(NameOf(aKeys))

      Dim lbFound As Boolean
      Dim loPrevSource As FileSource

      For Each loSource As FileSource In Me.FileSources

         ' Only direct previous sources count. SingleOrDefault throws if two of them share an
         ' ID.
         loPrevSource = aPrevious.FileSources.SingleOrDefault(Function(value) value.IsDirect AndAlso value.ID = loSource.ID)

         ' Both branches add the same ID, so aKeys gets one entry per current source, in order.
         ' The match only decides the return value.
         If loPrevSource Is Nothing Then
            aKeys.Add(loSource.ID)
         Else
            aKeys.Add(loPrevSource.ID)
            lbFound = True
         End If
      Next

      ' True if at least one current source matched a previous one.
      Return lbFound
   End Function

   ''' <summary>
   ''' Adds new files as items.
   ''' </summary>
   ''' <param name="aoItems">A collection of filetype and pathname for project files.</param>
   Public Sub AddFiles(ByVal aoItems As IEnumerable(Of (String, String)))

      If aoItems Is Nothing Then Throw New ArgumentNullException(NameOf(aoItems))

      For Each loItem In aoItems
         ' The loop variable is copied so the lambda captures a per-iteration value.
         Dim loitem1 = loItem
         If Not Me.FileSources.Any(Function(item) item.ID = loitem1.Item1) Then
            ' Item1 is the source ID and Item2 the file name, e.g. TempPath "C:\tmp" and "A1"
            ' give "C:\tmp\A1.paveproj". IDs already present are skipped.
            Me.mFileSources.Add(New FileSourceUncompressed(IO.Path.Combine(Me.TempPath, loItem.Item2 & ".paveproj"), True, loItem.Item1))
         End If

      Next


   End Sub
   Public Async Function ListProjects() As Task(Of Boolean)

      ' The login name is "<Domain>/<Username>", e.g. "x" and "y" give "x/y".
      Downloader.UserName = Domain & "/" & Me.Username
      Downloader.Password = Utility.SecureStringToString(Me.Password)

      ' The list is emptied before awaiting, so lookups made while listing find no projects.
      ProjectSettings.Clear()

      ' After this await the method may continue off the caller's context, so the list is
      ' filled on a thread-pool thread.
      Dim loProjects As ProjectSetting() = Await Task.Run(Function()
                                                             Return Downloader.GetAvailableProjects(Me.Domain, Me.StartDate, Me.StopDate)
                                                          End Function).ConfigureAwait(False)


      If loProjects IsNot Nothing AndAlso loProjects.Length > 0 Then
         For Each loSetting In loProjects
            ' Projects without a start time are left out.
            If loSetting.startTime IsNot Nothing Then ProjectSettings.Add(loSetting)
         Next
      End If


      ' An empty listing still returns True.
      Return True

   End Function

#End Region ' FileSourceManager

End Class
