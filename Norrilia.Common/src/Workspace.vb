' Sets up the application's working folders, projection engine and shared options, holds at most
' one open Project, and passes that project's status messages on through its own StatusUpdate
' event. The constructor's order matters: options are loaded before CleanRecentProjects reads and
' edits their project list, and saved afterwards so the pruning is kept. CreateProject and
' CloseProject attach and detach the status handler around each project's lifetime. Dispose undoes
' the constructor's subscription and closes the project.
Imports LORDATIX
Imports LORDATIX.Utility
Imports LORDATIX.Extensions
Imports System.Linq

Public NotInheritable Class Workspace
  Implements IDisposable

#Region "Public Static Properties"

  Public Shared ReadOnly Property LocalAppDataPath As String = IO.Path.Combine(Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData), "The Prisavia Group", "Norrilia 8.0")

  Public Shared ReadOnly Property TempPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "Norrilia 8.0")

  ''' <summary>
  ''' Shared read-only auto-properties are initialized in declaration order, so this one depends on
  ''' LocalAppDataPath being declared above it.
  ''' </summary>
  Public Shared ReadOnly Property ProjectsWorkingPath As String = IO.Path.Combine(LocalAppDataPath, "Projects")

  Public Shared Property DialogPath As String

#End Region

#Region " Public Structures "

#End Region

#Region " Public Types and Enumerations "

#End Region

#Region "Public Events "

  Public Event ProjectLoaded(ByVal sender As Object, ByVal e As EventArgs)

  Public Event StatusUpdate(ByVal asStatus As String)

#End Region

#Region " Private Structures "

#End Region

#Region " Private Types and Enumerations "

#End Region

#Region " Constants "

#End Region

#Region " Private Member Variables "

  Private disposedValue As Boolean = False        ' To detect redundant calls
  Private _ProjEngine As GeoFramework.ProjEngine
  ''' <summary>
  ''' Shared by every Workspace instance, so each new instance reloads the same options.
  ''' </summary>
  Private Shared mOptions As Options
  Private mProject As Project
#End Region

#Region " Constructors and Destructors "

  Public Sub New()
    ' This runs before TempPath is created, so on a first run ClearCache finds no folder and does
    ' nothing; otherwise it removes up to 100 entries.
    ClearCache(100)
    System.IO.Directory.CreateDirectory(TempPath)
    System.IO.Directory.CreateDirectory(LocalAppDataPath)
    System.IO.Directory.CreateDirectory(ProjectsWorkingPath)
    _ProjEngine = New GeoFramework.ProjEngine(True)
    GeoFramework.ProjHelpers.AddMinnesotaCountySubstitutions()
    ' Options must be loaded here, because CleanRecentProjects reads and edits Options.ProjectList
    ' and Save then writes the result.
    Options.LoadOptions(mOptions)
    CleanRecentProjects()
    Options.Save()
    ' The options are shared and outlive this instance, so Dispose must remove this handler, or
    ' the instance stays reachable and keeps changing DialogPath.
    AddHandler Options.OptionChanged, AddressOf moOptions_OptionChanged
    DialogPath = Options.DefaultProjectPath
  End Sub

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) below.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

  ' IDisposable
  Private Sub Dispose(ByVal disposing As Boolean)
    ' This guard makes repeated Dispose calls do nothing.
    If Not Me.disposedValue Then
      If disposing Then
        RemoveHandler Options.OptionChanged, AddressOf moOptions_OptionChanged
        CloseProject()
        If ProjEngine IsNot Nothing Then
          ProjEngine.Dispose()
        End If
      End If
      Me.disposedValue = True
    End If
  End Sub

#End Region

#Region " Messaging Handlers "

#End Region

#Region " Command Handlers "

#End Region

#Region " Public Shared Methods "

#End Region

#Region " Public Methods "

  Public Function CreateProject() As OpenProjectResult
    Return CreateProject(String.Empty)
  End Function

  Public Function CreateProject(aPath As String) As OpenProjectResult
    ' A replaced project is left open for its holder (frmMain) to dispose; only its status
    ' handler is removed.
    If Project IsNot Nothing Then RemoveHandler Project.StatusUpdate, AddressOf ProjectStatusUpdateHandler
    mProject = New Project
    AddHandler Project.StatusUpdate, AddressOf ProjectStatusUpdateHandler
    Dim result = Project.Open(aPath)
    ' When opening fails, CloseProject disposes the new project and clears mProject, so Project is
    ' Nothing while the failing result is still returned.
    If result <> OpenProjectResult.Success Then
      CloseProject()
    End If
    Return result
  End Function

  Public Sub NotifyLoad()
    RaiseEvent ProjectLoaded(Nothing, EventArgs.Empty)
  End Sub

  Public Sub CloseProject()
    If Not Project Is Nothing Then
      RemoveHandler Project.StatusUpdate, AddressOf ProjectStatusUpdateHandler
      Project.Dispose()
      mProject = Nothing
    End If
  End Sub

  ''' <summary>
  ''' If aMax is below 1, everything in TempPath is deleted and errors are ignored. Otherwise at
  ''' most aMax entries go, folders first, with folders and files counted together. For example,
  ''' with aMax 100, 30 folders and 200 files, all 30 folders and 70 files are deleted.
  ''' </summary>
  Public Shared Sub ClearCache(aMax As Integer)
    Dim liCount As Integer
    If System.IO.Directory.Exists(TempPath) Then
      If aMax < 1 Then
        Try
          Dim aasDirectories() As String = System.IO.Directory.GetDirectories(TempPath)
          Dim liIndex As Integer

          For liIndex = 0 To aasDirectories.Length - 1
            DeleteDirectory(aasDirectories(liIndex))
          Next

          Dim lasFiles() As String = System.IO.Directory.GetFiles(TempPath)
          For Each lsFile As String In lasFiles
            LORDATIX.Utility.DeleteFile(lsFile)
          Next

        Catch ex As Exception
        End Try
      Else
        Dim lasDirectories() As String = System.IO.Directory.GetDirectories(TempPath)
        Dim liIndex As Integer

        For liIndex = 0 To lasDirectories.Length - 1
          DeleteDirectory(lasDirectories(liIndex))
          liCount += 1
          ' When the folders alone reach aMax, the file loop below stops before its first
          ' deletion.
          If liCount = aMax Then
            Exit For
          End If
        Next

        Dim lasFiles() As String = System.IO.Directory.GetFiles(TempPath)
        For Each lsFile As String In lasFiles
          If liCount >= aMax Then
            Exit For
          End If
          LORDATIX.Utility.DeleteFile(lsFile)
          liCount += 1
        Next
      End If
    End If
  End Sub
#End Region

#Region " Public Shared Properties "

#End Region

#Region " Private Methods "


#End Region

#Region " Public Shared Options "

  Public Shared ReadOnly Property Options As Options
    Get
      Return mOptions
    End Get
  End Property

#End Region

  ''' <summary>
  ''' The program's event log, "Event Log.xml" in the app data folder, made on first use.
  ''' </summary>
  Public Shared ReadOnly Property EventLog As LORDATIX.EventLogger
    Get
      ' The logger is created on first access and reused after that.
      If mEventLog Is Nothing Then mEventLog = New LORDATIX.EventLogger(IO.Path.Combine(LocalAppDataPath, "Event Log.xml"))
      Return mEventLog
    End Get
  End Property
  Private Shared mEventLog As LORDATIX.EventLogger

  ''' <summary>
  ''' Writes the logs of the app data folder (event log, options, filter defaults: those that
  ''' exist) into the zip file asFile; False when it cannot be written.
  ''' </summary>
  Public Shared Function SaveLogs(asFile As String) As Boolean
    Try
      Using loZip = ICSharpCode.SharpZipLib.Zip.ZipFile.Create(asFile)
        loZip.BeginUpdate()
        For Each lsName In {"Event Log.xml", "Options.xml", "Filter Defaults.xml"}
          Dim lsPath = IO.Path.Combine(LocalAppDataPath, lsName)
          If IO.File.Exists(lsPath) Then loZip.Add(lsPath, lsName)
        Next
        loZip.CommitUpdate()
      End Using
      Return True
    Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
      Return False
    End Try
  End Function

#Region "Public Shared Members "

  Public ReadOnly Property Project As Project
    Get
      Return mProject
    End Get
  End Property

#End Region

#Region " Private Properties "

  Private ReadOnly Property ProjEngine As GeoFramework.ProjEngine
    Get
      Return _ProjEngine
    End Get
  End Property

#End Region

#Region " Handlers "

#Region " Option Changed "

  Private Sub moOptions_OptionChanged(sender As Object, Value As Common.eOption)
    ' A change made while a project is open leaves DialogPath unchanged.
    If Value = eOption.DefaultProjectPath AndAlso Project Is Nothing Then
      DialogPath = Options.DefaultProjectPath
    End If
  End Sub


#End Region

#Region " Status Update"

  Private Sub ProjectStatusUpdateHandler(asStatus As String)
    RaiseEvent StatusUpdate(asStatus)
  End Sub

#End Region

#End Region

#Region " Private Methods "

  Public Sub CleanRecentProjects()
    ' Pruning is skipped unless exactly one "norrilia" process runs and no project is open, so
    ' entries and folders another instance may be using are kept.
    If Not Process.GetProcessesByName("norrilia").Length = 1 OrElse Not Project Is Nothing Then
      Return
    End If

    Dim current As String
    ' The loop walks backwards so that RemoveAt does not shift entries it has not visited yet.
    For index = Options.ProjectList.Count - 1 To 0 Step -1
      current = Options.ProjectList(index).OriginalPath
      ' An entry with no original path is kept only while its recovery folder still exists.
      If String.IsNullOrEmpty(current) Then
        current = Options.ProjectList(index).RecoveryFolder
        If Not IO.Directory.Exists(current) Then
          Options.ProjectList.RemoveAt(index)
        End If
      Else
        ' If the original file still exists, the entry stays, and only a recovery folder that has
        ' vanished is cleared. If the file is gone, the entry is removed.
        If IO.File.Exists(current) Then
          current = Options.ProjectList(index).RecoveryFolder
          If current.IsNotEmpty AndAlso Not IO.Directory.Exists(current) Then
            Options.ProjectList(index).RecoveryFolder = String.Empty
          End If
        Else
          Options.ProjectList.RemoveAt(index)
        End If
      End If
    Next

    ' This runs after pruning, so any folder no longer named by a remaining entry is deleted,
    ' including the recovery folder of an entry whose file went missing. The case-insensitive
    ' match is on the whole path string, so RecoveryFolder must hold the same path form that
    ' GetDirectories returns.
    Dim lasRecovery() As String = IO.Directory.GetDirectories(ProjectsWorkingPath)
    For Each lsFolder In lasRecovery
      Dim lsRecovery = lsFolder
      If Not Options.ProjectList.Any(Function(value) String.Equals(value.RecoveryFolder, lsRecovery, StringComparison.OrdinalIgnoreCase)) Then
        DeleteDirectory(lsRecovery)
      End If
    Next

  End Sub
#End Region

End Class
