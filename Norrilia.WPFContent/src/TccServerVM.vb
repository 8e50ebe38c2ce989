' View model for a dialog that lists the files held on a remote file server and downloads the
' checked ones into the current project. The constructor loads the saved connection settings from
' the TccServer model and builds the file-space and coordinate-system lists. ListFolders writes
' the edited settings back to the model, asks the FileSourceManagerTccServer for its files and
' reconciles Selections. Download passes the checked files to the project's AddFiles on a worker
' task. Both long operations share CancelSource, and while it is set ListFolders and Download
' cannot execute but Cancel can.
#Region "Imports"

Imports System.Collections.ObjectModel
Imports System.Diagnostics
Imports System.Security
Imports System.Threading
Imports System.Threading.Tasks
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf
Imports GalaSoft.MvvmLight.Messaging
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.GeoFramework
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Readers
Imports Norrilia.Common.Instrumentation
Imports TelemetryHelpers.Instrumentation

#End Region

''' <summary>
''' Owns the server manager and a password copy, so Dispose must be called to unregister from the
''' messenger, log off and release them.
''' </summary>
Public NotInheritable Class TccServerVM
  Inherits ViewModelBase2
  Implements IDisposable

#Region "Fields"

  Private disposedValue As Boolean

#End Region

#Region "Properties"

  Public Property StartDate As Date
  Public Property StopDate As Date
  Public Property Username As String = String.Empty
  Public Property Filename As String = String.Empty
  Public Property Organization As String = String.Empty
  Public Property FileSpace As String = String.Empty
  Public Property SelectedFileSpace As String = String.Empty

  ''' <summary>
  ''' Selections
  ''' </summary>
  Public ReadOnly Property Selections As ObservableItemCollection(Of TccSelectionVM)

  Public ReadOnly Property CoordinateSystems As Collection(Of ListItem(Of SpatialReferenceSystem))
  Public Property SelectedCoordinateSystem As ListItem(Of SpatialReferenceSystem)
  Public Property Password As SecureString
  Private ReadOnly Property Server As FileSourceManagerTccServer
  Private ReadOnly Property Model As TccServer
  Private Property CurrentProject As Project
  ''' <summary>
  ''' FileSpaces
  ''' </summary>
  Private ReadOnly Property FileSpacesSource As ObservableCollection(Of String)
  Public Property FileSpaces As ReadOnlyObservableCollection(Of String)

  ''' <summary>
  ''' Setting Nothing disposes the previous source. Every set raises Cancel's CanExecuteChanged, so
  ''' the Cancel button follows whether an operation is running.
  ''' </summary>
  Private Property CancelSource As CancellationTokenSource
      Set(ByVal value As CancellationTokenSource)
          If value Is Nothing AndAlso mCancelSource IsNot Nothing Then mCancelSource.Dispose()
          mCancelSource = value
          Cancel.RaiseCanExecuteChanged()
      End Set
      Get
          Return mCancelSource
      End Get
  End Property
  Private mCancelSource As CancellationTokenSource

  ''' <summary>
  ''' Also overwritten by each StatusMessage broadcast through ReceiveMessage.
  ''' </summary>
  Public Property Status As String
      Get
          Return mStatus
      End Get
      Set(ByVal value As String)
          [Set](mStatus, value)
      End Set
  End Property
  Private mStatus As String

  ''' <summary>
  ''' Supplied by the creator and invoked with the import results after each download, including a
  ''' cancelled one.
  ''' </summary>
  Private Property DownloadFinishedCallback() As Action(Of FileImportResultCollection)

#End Region

#Region "Commands"

  Public Property ListFolders() As RelayCommand = New RelayCommand(AddressOf ListFolders_Execute, AddressOf ListFolders_CanExecute, False)

  ''' <summary>
  ''' Enabled only when user name, a non-empty password, organization and file space are all filled
  ''' in. The date range must not be reversed (equal dates pass), and no operation may be running.
  ''' </summary>
  Private Function ListFolders_CanExecute() As Boolean
    Dim flag As Boolean = Not String.IsNullOrWhiteSpace(Username)

    If flag Then
      flag = Password IsNot Nothing AndAlso Password.Length > 0
    End If

    If flag Then
      flag = Not String.IsNullOrWhiteSpace(Organization)
    End If

    If flag Then
      flag = Not String.IsNullOrWhiteSpace(FileSpace)
    End If

    If flag Then
      flag = StopDate >= StartDate
    End If

    If flag Then flag = CancelSource Is Nothing
    Return flag
  End Function

  Private Async Sub ListFolders_Execute()

    Using activity = TelemetryHelpers.Instrumentation.StartActivity($"{NameOf(TccServerVM)}.{NameOf(ListFolders_Execute)}")
      Dim retval As Boolean
      ' Edited settings are pushed into the shared model before the request. The server manager
      ' was constructed with this same model.
      Model.Username.SetValue(Username)
      Model.Organization.SetValue(Organization)
      Model.Filespace.SetValue(FileSpace)
      Model.StartDate.SetValue(StartDate)
      Model.StopDate.SetValue(StopDate)
      ' The server gets its own copy, so disposing either password leaves the other usable.
      Server.Password = Password.Copy()
      Status = "Retrieving file list..."
      ' Marks an operation as running, which ListFolders, Download and Cancel all check in
      ' CanExecute.
      CancelSource = New CancellationTokenSource
      Try

        ' ConfigureAwait(True) resumes on the captured UI context, where Selections and Status are
        ' changed below.
        retval = Await Server.RetrieveFolders(CancelSource.Token).ConfigureAwait(True)
        If retval Then
          Status = String.Empty
          ' Drops selections whose path is no longer reported by the server. Iterating with the
          ' reverse enumerator allows removal during the loop.
          For Each item In New CollectionReverseEnumerator(Of TccSelectionVM)(Selections)
            If Server.Files.None(Function(file) file.Path = item.Path) Then
              Selections.Remove(item)
            End If
          Next
          ' Existing entries keep their check state, and new files get a fresh TccSelectionVM. Any
          ' path stored in the model's UnselectedKeys is unchecked, so a file left unchecked at
          ' the last download stays unchecked after relisting.
          For Each file In Server.Files
            Dim lItem = Selections.SingleOrDefault(Function(item) item.Path = file.Path)
            If lItem Is Nothing Then
              lItem = New TccSelectionVM(file)
              Selections.Add(lItem)
            End If
            If Model.UnselectedKeys.Contains(lItem.Path) Then lItem.IsChecked = False
          Next
        Else
          Status = Server.ErrorMessage
        End If
      Catch ex As Exception
        ' An Async Sub has no caller to observe exceptions, so they are recorded here. The token
        ' source is still cleared afterward.
        AddException(Of TccServerVM)(ex)
      End Try
      CancelSource.Dispose()
      CancelSource = Nothing
    End Using
  End Sub


  Public Property Download() As RelayCommand = New RelayCommand(AddressOf Download_Execute, AddressOf Download_CanExecute, False)

  ''' <summary>
  ''' Requires no running operation, at least one checked file and a non-reversed date range.
  ''' </summary>
  Private Function Download_CanExecute() As Boolean
    If CancelSource IsNot Nothing Then Return False
    If Not Selections.Any(Function(item) item.IsChecked) Then Return False
    Return StopDate >= StartDate
  End Function

  Private Async Sub Download_Execute()

    Using activity = TelemetryHelpers.Instrumentation.StartActivity($"{NameOf(TccServerVM)}.{NameOf(Download_Execute)}")

      CancelSource = New CancellationTokenSource
      Model.StartDate.SetValue(StartDate)
      Model.StopDate.SetValue(StopDate)
      ' Nothing here comes from the "Automatically detect" entry.
      Model.SpatialReference = SelectedCoordinateSystem.Value
      ' This is only a capacity estimate: for example, 10 selections and 3 unselected keys reserve
      ' 7 slots. It is clamped at zero because UnselectedKeys can hold paths that are no longer
      ' listed.
      Dim lCount = Selections.Count - model.UnselectedKeys.Length  'count of files selected, to capture SNM  files
      If lCount < 0 Then lCount = 0
      Dim lFiles As New List(Of TccFile)(lCount)
      For Each item In Selections
        If item.IsChecked Then
          ' Every server file sharing the checked path is added, so one selection can contribute
          ' several files.
          lFiles.AddRange(Server.Files.Where(Function(itm) itm.Path = item.Path))
        ElseIf Not model.UnselectedKeys.Contains(item.Path) Then
          'this is so when we go from "ranch" to "snm" the checks are correct.
          model.UnselectedKeys.Append(item.Path)

        End If
      Next
      Dim finit As New FileInitialization
      If SelectedCoordinateSystem.Value IsNot Nothing Then finit.PrimarySRS = SelectedCoordinateSystem.Value
      ' Records on the project which server definition its files came from.
      CurrentProject.ServerKey.SetValue(Model.Key)
      Server.SelectSources(lFiles)
      Utils.UpdateStatus("Downloading files...")
      Try
        ' AddFiles runs on a worker thread to keep the UI responsive. The same token lets Cancel
        ' stop it.
        Dim lFileImportResults = Await Task.Run(Function() CurrentProject.AddFiles(Server, finit, CancelSource.Token)).ConfigureAwait(True)
        ' Runs before the cancellation clean-up below, so the callback also receives the results
        ' of a cancelled download.
        DownloadFinishedCallback?.Invoke(lFileImportResults)

        If CancelSource.IsCancellationRequested Then
          For Each lRes In lFileImportResults
            If lRes.Result = eFileImportResult.FileExists Then
              'Item already existed; we should remove it, to cancel related exports
              Dim lSrc = Server.FileSources.SingleOrDefault(Function(fs) fs.FileName = lRes.Filename)
              If lSrc IsNot Nothing Then Server.RemoveFile(lSrc)
            End If
          Next
        End If
      Catch ex As Exception
        AddException(Of TccServerVM)(ex)
      End Try
      CancelSource.Dispose()
      CancelSource = Nothing
      Status = String.Empty
    End Using
  End Sub

  Public Property Cancel() As RelayCommand = New RelayCommand(AddressOf Cancel_Execute, AddressOf Cancel_CanExecute, False)

  Private Function Cancel_CanExecute() As Boolean
    Return CancelSource IsNot Nothing
  End Function

  Private Sub Cancel_Execute()
    ' Reachable only while CancelSource is set, as Cancel_CanExecute requires. The running
    ' operation clears the source once its await returns.
    CancelSource.Cancel()
    Status = Strings.Canceling
  End Sub

#End Region

#Region "Methods"

  ''' <summary>
  ''' Fills the form with the values last saved in the model. The password is copied so that
  ''' disposing this view model leaves the model's password intact.
  ''' </summary>
  Public Sub New(aoProject As Project, aoModel As TccServer, aDownloadFinishedCallback As Action(Of FileImportResultCollection))
    CurrentProject = aoProject
    _Server = New FileSourceManagerTccServer(Workspace.TempPath, CurrentProject.LookupTables, aoModel)

    _Model = aoModel
    Organization = Model.Organization.GetValue()
    Username = Model.Username.GetValue()
    If Model.Password IsNot Nothing Then
      Password = Model.Password.Copy()
    End If
    StartDate = Model.StartDate.GetValue()
    StopDate = Model.StopDate.GetValue()

    _Selections = New ObservableItemCollection(Of TccSelectionVM)

    '0=Project Library, 1 Trimble Symchronizer Data
    _FileSpacesSource = New ObservableCollection(Of String)
    FileSpacesSource.Add("Project Library")
    FileSpacesSource.Add("Trimble Synchronizer Data")
    FileSpaces = New ReadOnlyObservableCollection(Of String)(FileSpacesSource)
    FileSpace = Model.Filespace.GetValue()

    _CoordinateSystems = New Collection(Of ListItem(Of SpatialReferenceSystem))

    ' The only entry without a spatial reference. It is the fallback selection, and at download it
    ' leaves PrimarySRS unset.
    CoordinateSystems.Add(New ListItem(Of SpatialReferenceSystem)("Automatically detect", Nothing) With {.Group = Strings.Misc})

    AddToCoordinateSystems(KnownSpatialReferences.GRS80, Strings.Misc)
    AddToCoordinateSystems(KnownSpatialReferences.WebMercator, Strings.Misc)

    For Each spatialreference In KnownSpatialReferences.AustraliaZones
      AddToCoordinateSystems(spatialreference, Strings.LocationAustralia)
    Next

    For Each spatialreference In KnownSpatialReferences.MinnesotaZones
      AddToCoordinateSystems(spatialreference, Strings.LocationMN)
    Next

    For Each spatialreference In KnownSpatialReferences.OregonZones
      AddToCoordinateSystems(spatialreference, Strings.LocationOregonCRS)
    Next

    For Each spatialreference In KnownSpatialReferences.StatePlaneZones
      AddToCoordinateSystems(spatialreference, Strings.LocationStatePlane)
    Next

    For Each spatialreference In KnownSpatialReferences.UTMZones
      AddToCoordinateSystems(spatialreference, Strings.LocationUTM)
    Next

    If Model.SpatialReference IsNot Nothing Then
      ' The Nothing entry is skipped. SingleOrDefault throws if more than one listed system
      ' matches the saved reference.
      SelectedCoordinateSystem = CoordinateSystems.SingleOrDefault(Function(item) item.Value IsNot Nothing AndAlso Model.SpatialReference.Matches(item.Value, False))
    End If

    ' Covers both a model with no saved reference and one that matched nothing in the list.
    If SelectedCoordinateSystem Is Nothing Then SelectedCoordinateSystem = CoordinateSystems.First
    DownloadFinishedCallback = aDownloadFinishedCallback
    ' Registration is undone in Dispose, and until then every StatusMessage replaces Status.
    Messenger.Default.Register(Of StatusMessage)(Me, AddressOf ReceiveMessage, False)
  End Sub

  ''' <summary>
  ''' disposedValue makes repeated calls do nothing. The method logs off before disposing the server
  ''' manager, then releases the password copy.
  ''' </summary>
  Private Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        Messenger.Default.Unregister(Of StatusMessage)(Me, AddressOf ReceiveMessage)
        If Server IsNot Nothing Then
          CancelSource?.Dispose()
          Server.Logoff(CancellationToken.None)
          Server.Dispose()
        End If
        If Password IsNot Nothing Then Password.Dispose()
      End If
    End If
    Me.disposedValue = True
  End Sub

  Private Sub ReceiveMessage(obj As StatusMessage)
    Status = obj.Message
  End Sub

  Private Sub AddToCoordinateSystems(aoSpatialReference As SpatialReferenceSystem, asGroup As String)
    Dim loItem As New ListItem(Of SpatialReferenceSystem)(aoSpatialReference.FriendlyShortName, aoSpatialReference) With {.Group = asGroup}
    CoordinateSystems.Add(loItem)
  End Sub

  ''' <summary>
  ''' Cancels any running operation, then logs off without a token and returns the server's result.
  ''' </summary>
  Friend Async Function Logoff() As Task(Of Boolean)
    CancelSource?.Cancel()
    Return Await Server.Logoff(Nothing)
  End Function

#End Region

#Region "Interface [IDisposable]"

  ''' <summary>
  ''' Public entry point that runs the guarded overload with managed clean-up enabled.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
  End Sub

#End Region

End Class
