' Pulls recording sessions from an MCA server into the current project. The constructor copies
' connection settings from the model into bindable properties and builds a grouped list of
' coordinate systems. Login writes the credentials back to the model and fills Projects.
' ListSessions writes the project and date range to the model and fills Sessions. DownloadCommand
' imports the checked sessions on a worker task, and one CancellationTokenSource marks that run as
' busy. Status text comes from each step and from StatusMessage broadcasts received through the
' MVVM Light messenger.
Imports System.Collections.ObjectModel
Imports System.ServiceModel
Imports System.ServiceModel.Security
Imports System.Threading
Imports System.Windows
Imports GalaSoft.MvvmLight.CommandWpf
Imports GalaSoft.MvvmLight.Messaging
Imports LORDATIX.UI.Win
Imports Norrilia.Languages
Imports Norrilia.Readers
Imports Norrilia.Common
Imports LORDATIX.GeoFramework
Imports LORDATIX.Properties

Public NotInheritable Class McaServerVM
    Inherits ViewModelBase2
    Implements IDisposable

#Region "Fields"
    Private disposedValue As Boolean
    Private _Downloader As FileSourceManagerMcaServer
    Private _Model As TelvorixMcaServer
    Private _CurrentProject As Project
    ''' <summary>
    ''' Non-Nothing only while a download runs; the CanExecute checks of List, Download and Cancel
    ''' treat it as the busy flag.
    ''' </summary>
    Private mCancelSource As CancellationTokenSource
    Private mStatus As String
    Private mServer As String
    Private mUsername As String
    Private mIsRenter As Boolean
    ''' <summary>
    ''' Both start collapsed; OwnerProjectVisibility is set after sign-in, and
    ''' RenterProjectVisibility follows SelectedProject.
    ''' </summary>
    Private mRenterProjectVisibility As Visibility = Visibility.Collapsed
    Private mOwnerProjectVisibility As Visibility = Visibility.Collapsed
    Private mStartDate As Date
    Private mStopDate As Date
    ''' <summary>
    ''' Holds a copy separate from the model's password, so disposing one SecureString leaves the
    ''' other usable.
    ''' </summary>
    Private _Password As System.Security.SecureString
    Private _Projects As ObservableCollection(Of String)
    Private _Sessions As ObservableCollection(Of McaSessionVM)
    Private _CoordinateSystems As Collection(Of ListItem(Of SpatialReferenceSystem))
    Private _SelectedCoordinateSystem As ListItem(Of SpatialReferenceSystem)
    Private mRenterProject As String
    Private mSelectedProject As String

#End Region 'Fields

#Region "Constructor"

    Public Sub New(ByVal aoProject As Project, ByVal aoModel As TelvorixMcaServer,
                   ByVal aDownloadFinishedCallback As Action(Of FileImportResultCollection))
        CurrentProject = aoProject
        ' The downloader is built before _Model is assigned, so it takes the constructor argument
        ' directly; the Model property would still return Nothing here.
        _Downloader = New FileSourceManagerMcaServer(Workspace.TempPath, CurrentProject.LookupTables, aoModel)
        _Model = aoModel
        Server = Model.Server.GetValue()
        Username = Model.Username.GetValue()
        StartDate = Model.StartDate.GetValue()
        StopDate = Model.StopDate.GetValue()
        ' A model with no stored password leaves Password as Nothing, which keeps Login disabled
        ' until one is entered.
        If Model.Password IsNot Nothing Then
            Password = Model.Password.Copy()
        End If
        _Projects = New ObservableCollection(Of String)()
        _Sessions = New ObservableCollection(Of McaSessionVM)
        _CoordinateSystems = New Collection(Of ListItem(Of SpatialReferenceSystem))
        ' This entry carries no spatial reference, so Download passes Nothing as PrimarySRS when
        ' it is chosen; it must stay first, because the fallbacks below take
        ' CoordinateSystems.First().
        CoordinateSystems.Add(New ListItem(Of SpatialReferenceSystem)(
                              "Automatically detect", Nothing) With {.Group = Strings.Misc})
        AddToCoordinateSystems(KnownSpatialReferences.GRS80, Strings.Misc)
        AddToCoordinateSystems(KnownSpatialReferences.WebMercator, Strings.Misc)
        For Each lo In KnownSpatialReferences.AustraliaZones
            AddToCoordinateSystems(lo, Strings.LocationAustralia)
        Next
        For Each lo In KnownSpatialReferences.MinnesotaZones
            AddToCoordinateSystems(lo, Strings.LocationMN)
        Next
        For Each lo In KnownSpatialReferences.OregonZones
            AddToCoordinateSystems(lo, Strings.LocationOregonCRS)
        Next
        For Each lo In KnownSpatialReferences.StatePlaneZones
            AddToCoordinateSystems(lo, Strings.LocationStatePlane)
        Next
        For Each lo In KnownSpatialReferences.UTMZones
            AddToCoordinateSystems(lo, Strings.LocationUTM)
        Next
        If Model.SpatialReference Is Nothing Then
            SelectedCoordinateSystem = CoordinateSystems.First()
        Else
            ' SingleOrDefault gives Nothing when no entry matches, and it throws when more than
            ' one entry matches.
            SelectedCoordinateSystem = CoordinateSystems.
                SingleOrDefault(Function(item) item.Value IsNot Nothing AndAlso item.Value.Matches(Model.SpatialReference, False))
        End If
        ' With no match, the first entry ("Automatically detect") is selected.
        If SelectedCoordinateSystem Is Nothing Then SelectedCoordinateSystem = CoordinateSystems.First()
        DownloadFinishedCallback = aDownloadFinishedCallback
        ' Until Dispose unregisters it, every StatusMessage broadcast overwrites Status through
        ' ReceiveMessage.
        Messenger.Default.Register(Of StatusMessage)(Me, AddressOf ReceiveMessage)
    End Sub

#End Region 'Constructor


#Region "Dispose"

    ''' <summary>
    ''' The flag limits resource release to the first call, and later calls do nothing.
    ''' </summary>
    Public Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Password IsNot Nothing Then
                    Password.Dispose()
                End If
                If CancelSource IsNot Nothing Then
                    ' A download is running: Download_Execute releases the source and the
                    ' downloader once it returns.
                    CancelSource.Cancel()
                ElseIf Downloader IsNot Nothing Then
                    Downloader.Dispose()
                End If
                Messenger.Default.Unregister(Of StatusMessage)(Me, AddressOf ReceiveMessage)
            End If
        End If
        ' Set outside the disposing check, so a Dispose(False) call also marks the instance
        ' disposed without releasing anything.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

#End Region 'Dispose

#Region "Properties"

    Private ReadOnly Property Downloader As FileSourceManagerMcaServer
        Get
            Return _Downloader
        End Get
    End Property

    Private ReadOnly Property Model As TelvorixMcaServer
        Get
            Return _Model
        End Get
    End Property

    Private Property CurrentProject As Project
        Get
            Return _CurrentProject
        End Get
        Set(value As Project)
            _CurrentProject = value
        End Set
    End Property

    Private Property CancelSource As CancellationTokenSource
        Get
            Return mCancelSource
        End Get
        Set(value As CancellationTokenSource)
            ' Only assigning Nothing disposes the old source; a new source replaces the old
            ' without disposing it, and Download creates one only while none is set, as its
            ' CanExecute requires. Each change re-queries Cancel.
            If value Is Nothing AndAlso mCancelSource IsNot Nothing Then
                mCancelSource.Dispose()
            End If
            mCancelSource = value
            CancelCommand.RaiseCanExecuteChanged()
        End Set
    End Property

    Public Property Status As String
        Get
            Return mStatus
        End Get
        Set(value As String)
            MyBase.Set(mStatus, value)
        End Set
    End Property

    Public Property Server As String
        Get
            Return mServer
        End Get
        Set(value As String)
            MyBase.Set(mServer, value)
        End Set
    End Property

    Public Property Username As String
        Get
            Return mUsername
        End Get
        Set(value As String)
            MyBase.Set(mUsername, value)
        End Set
    End Property

    ''' <summary>
    ''' Filled from the downloader after sign-in; it decides whether the project list or only the
    ''' free-text renter project is used.
    ''' </summary>
    Public Property IsOwner As Boolean
        Get
            Return mIsRenter
        End Get
        Set(value As Boolean)
            MyBase.Set(mIsRenter, value)
        End Set
    End Property

    Public Property RenterProjectVisibility As Visibility
        Get
            Return mRenterProjectVisibility
        End Get
        Set(value As Visibility)
            MyBase.Set(mRenterProjectVisibility, value)
        End Set
    End Property

    Public Property OwnerProjectVisibility As Visibility
        Get
            Return mOwnerProjectVisibility
        End Get
        Set(value As Visibility)
            MyBase.Set(mOwnerProjectVisibility, value)
        End Set
    End Property

    Public Property StartDate As Date
        Get
            Return mStartDate
        End Get
        Set(value As Date)
            MyBase.Set(mStartDate, value)
        End Set
    End Property

    Public Property StopDate As Date
        Get
            Return mStopDate
        End Get
        Set(value As Date)
            MyBase.Set(mStopDate, value)
        End Set
    End Property

    ''' <summary>
    ''' Plain setter with no change notification; Login_CanExecute reads the value whenever the
    ''' command is re-queried.
    ''' </summary>
    Public Property Password As System.Security.SecureString
        Get
            Return _Password
        End Get
        Set(value As System.Security.SecureString)
            _Password = value
        End Set
    End Property

    Public ReadOnly Property Projects As ObservableCollection(Of String)
        Get
            Return _Projects
        End Get
    End Property

    Public ReadOnly Property Sessions As ObservableCollection(Of McaSessionVM)
        Get
            Return _Sessions
        End Get
    End Property

    Public ReadOnly Property CoordinateSystems As Collection(Of ListItem(Of SpatialReferenceSystem))
        Get
            Return _CoordinateSystems
        End Get
    End Property

    Public Property SelectedCoordinateSystem As ListItem(Of SpatialReferenceSystem)
        Get
            Return _SelectedCoordinateSystem
        End Get
        Set(value As ListItem(Of SpatialReferenceSystem))
            _SelectedCoordinateSystem = value
        End Set
    End Property

    Public Property RenterProject As String
        Get
            Return mRenterProject
        End Get
        Set(value As String)
            MyBase.Set(mRenterProject, value)
        End Set
    End Property

    Public Property SelectedProject As String
        Get
            Return mSelectedProject
        End Get
        Set(value As String)
            ' Visibility is recomputed only when Set reports a change.
            If MyBase.Set(mSelectedProject, value) Then
                ' The "(Other)" entry shows the free-text renter project field. The comparison is
                ' exact and case-sensitive, matching the entry that Login_Execute inserts.
                RenterProjectVisibility = If(String.Equals(value, "(Other)", StringComparison.Ordinal),
                                             Visibility.Visible, Visibility.Collapsed)
            End If
        End Set
    End Property

    Private Property DownloadFinishedCallback As Action(Of FileImportResultCollection)

#End Region 'Properties

#Region "Commands"

    Private _Login As New RelayCommand(AddressOf Login_Execute, AddressOf Login_CanExecute, False)

    Public ReadOnly Property Login() As RelayCommand
        Get
            Return _Login
        End Get
    End Property

    ''' <summary>
    ''' Each check runs only if the previous one passed: a nonblank username, then an absolute
    ''' well-formed server URI, then a nonempty password.
    ''' </summary>
    Public Function Login_CanExecute() As Boolean
        Dim lResult = Not String.IsNullOrWhiteSpace(Username)
        If lResult Then
            lResult = Uri.IsWellFormedUriString(Server, UriKind.Absolute)
        End If
        If lResult Then
            lResult = Password IsNot Nothing AndAlso Password.Length > 0
        End If
        Return lResult
    End Function

    Private _ListSessions As New RelayCommand(AddressOf ListSessions_Execute, AddressOf ListSessions_CanExecute, False)

    Public ReadOnly Property ListSessions() As RelayCommand
        Get
            Return _ListSessions
        End Get
    End Property

    ''' <summary>
    ''' Requires a signed-in downloader, a project and a date range. Owners pick from Projects and
    ''' need RenterProject only for "(Other)"; everyone else always needs RenterProject. A StopDate
    ''' equal to StartDate is allowed and covers a single day.
    ''' </summary>
    Public Function ListSessions_CanExecute() As Boolean
        Dim lResult = Downloader.IsAuthenticated
        If lResult Then
            If IsOwner Then
                lResult = Not String.IsNullOrWhiteSpace(SelectedProject)
                If lResult AndAlso SelectedProject = "(Other)" Then
                    lResult = Not String.IsNullOrWhiteSpace(RenterProject)
                End If
            Else
                lResult = Not String.IsNullOrWhiteSpace(RenterProject)
            End If
            If lResult Then
                lResult = StopDate >= StartDate
            End If
        End If
        If lResult Then
            ' Listing is blocked while a download runs.
            lResult = CancelSource Is Nothing
        End If
        Return lResult
    End Function

    Private _DownloadCommand As New RelayCommand(AddressOf Download_Execute, AddressOf Download_CanExecute, False)

    Public ReadOnly Property DownloadCommand() As RelayCommand
        Get
            Return _DownloadCommand
        End Get
    End Property

    ''' <summary>
    ''' True only when at least one session is checked and no download runs; an empty Sessions list
    ''' makes Any return False.
    ''' </summary>
    Public Function Download_CanExecute() As Boolean
        Dim lResult As Boolean
        If Projects IsNot Nothing Then
            lResult = Sessions.Any(Function(value) value.IsChecked)
        End If
        If lResult Then
            lResult = CancelSource Is Nothing
        End If
        Return lResult
    End Function

    Private _CancelCommand As New RelayCommand(AddressOf Cancel_Execute, AddressOf Cancel_CanExecute, False)

    Public ReadOnly Property CancelCommand() As RelayCommand
        Get
            Return _CancelCommand
        End Get
    End Property

    Public Function Cancel_CanExecute() As Boolean
        Return CancelSource IsNot Nothing
    End Function

    ''' <summary>
    ''' This only signals the token; the import task has to observe it, and CancelSource is cleared
    ''' in Download_Execute's Finally, not here.
    ''' </summary>
    Public Sub Cancel_Execute()
        CancelSource.Cancel()
        Status = Strings.Canceling
    End Sub

#End Region 'Commands

#Region "Methods"

    Private Sub ReceiveMessage(obj As StatusMessage)
        Status = obj.Message
    End Sub

    Private Sub AddToCoordinateSystems(ByVal aoSpatialReference As SpatialReferenceSystem,
                                       ByVal asGroup As String)
        ' Each item shows the reference's short name under asGroup, which sorts the list into
        ' sections.
        Dim loItem As New ListItem(Of SpatialReferenceSystem)(aoSpatialReference.FriendlyShortName,
                                                              aoSpatialReference)
        loItem.Group = asGroup
        CoordinateSystems.Add(loItem)
    End Sub

    ''' <summary>
    ''' The downloader was constructed with this same model instance, so the values written here are
    ''' in place before RetrieveProjects runs.
    ''' </summary>
    Public Async Sub Login_Execute()
        Status = "Signing in..."
        Model.Username.SetValue(Username)
        ' Password is non-Nothing here because Login_CanExecute requires it. The old model
        ' password is disposed and replaced by a fresh copy, so model and view model never share
        ' one instance.
        If Model.Password IsNot Nothing Then Model.Password.Dispose()
        Model.Password = Password.Copy()
        Model.Server.SetValue(Server)
        Try
            ' ConfigureAwait(True) resumes on the captured UI context, which the following updates
            ' to bound collections and properties need.
            Dim result = Await Downloader.RetrieveProjects(CancellationToken.None).ConfigureAwait(True)

            If (result) Then
                IsOwner = Downloader.IsOwner
                OwnerProjectVisibility = If(IsOwner, Visibility.Visible, Visibility.Collapsed)
                ' The list is rebuilt on each sign-in with "(Other)" first, so an empty project
                ' list from the server still leaves one entry.
                Projects.Clear()
                Projects.Add("(Other)")
                For Each item In Downloader.Projects
                    Projects.Add(item)
                Next

                ' An earlier selection survives a repeat sign-in. On the first sign-in "(Other)"
                ' is selected, which also shows the renter field.
                If String.IsNullOrEmpty(SelectedProject) Then SelectedProject = Projects.First
                Status = String.Empty
            Else
                Status = Downloader.ErrorMessage
            End If

        Catch ex As FaultException
            Status = "Could not retrieve projects. Check date range."
        Catch ex As MessageSecurityException
            Status = "Username, password, or domain incorrect."
        Catch ex As SecurityNegotiationException
            Status = "Error connecting to server."
        Catch ex As Exception
            ' Any failure not matched by the more specific catches above gets this general
            ' message.
            Status = "Unknown error. Server or network access may be unavailable."
        End Try
        ' Runs after success and failure alike, because IsAuthenticated may have changed and List
        ' depends on it.
        ListSessions.RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' The owner's list choice is used unless it is "(Other)"; in that case, and for non-owners,
    ''' the free-text RenterProject goes to the model.
    ''' </summary>
    Public Async Sub ListSessions_Execute()
        If IsOwner Then
            If SelectedProject = "(Other)" Then
                Model.Project.SetValue(RenterProject)
            Else
                Model.Project.SetValue(SelectedProject)
            End If
        Else
            Model.Project.SetValue(RenterProject)
        End If
        Model.StartDate.SetValue(StartDate)
        ' Extends the stop date to the last second of its day so that day's sessions are included.
        ' For example, a StopDate at midnight becomes 23:59:59 of the same day, while StartDate
        ' keeps its own time.
        Model.StopDate.SetValue(StopDate.Add(New TimeSpan(23, 59, 59)))
        Dim result = Await Downloader.RetrieveSessions(CancellationToken.None).ConfigureAwait(True)

        If (result) Then
            ' Sessions is rebuilt on each listing, so earlier check marks are lost.
            Sessions.Clear()
            For Each loSession In Downloader.Sessions
                ' Later sessions that repeat an ID already added are skipped, so each ID appears
                ' once and the first one wins.
                If Not Sessions.Any(Function(item) item.ID = loSession.ID) Then
                    Sessions.Add(New McaSessionVM(loSession))
                End If
            Next

            Status = String.Empty
        Else
            Status = Downloader.ErrorMessage
        End If
    End Sub

    Public Async Sub Download_Execute()
        ' The selected coordinate system is read on the UI thread before the worker task starts.
        Dim loInitializationData As New FileInitialization With {
            .PrimarySRS = SelectedCoordinateSystem.Value
        }
        CurrentProject.ServerKey.SetValue(Model.Key)

        Dim loResults As FileImportResultCollection
        ' Only the checked sessions are queued, by ID, on the downloader that
        ' CurrentProject.AddFiles then consumes.
        Downloader.AddFiles(Sessions.Where(Function(loSession) loSession.IsChecked).Select(Function(loSession) loSession.ID))
        ' The property setter raises Cancel's CanExecuteChanged so Cancel becomes available, and
        ' List and Download now report False.
        CancelSource = New CancellationTokenSource
        Try
            ' The import runs on a thread-pool task. ConfigureAwait(True) brings the callback and
            ' Status updates back to the UI context. A failure, or a cancellation that surfaces as
            ' an exception, skips the callback and shows the exception's message.
            loResults = Await Task.Run(Function() CurrentProject.AddFiles(Downloader, loInitializationData, CancelSource.Token)).ConfigureAwait(True)
            If DownloadFinishedCallback IsNot Nothing Then DownloadFinishedCallback.Invoke(loResults)

            Status = String.Empty
        Catch ex As Exception
            Status = ex.Message
        Finally
            ' Clearing the source disposes it and re-enables List and Download.
            CancelSource = Nothing
            ' A Dispose during the download leaves the downloader for release here.
            If disposedValue AndAlso Downloader IsNot Nothing Then Downloader.Dispose()
        End Try
    End Sub

#End Region 'Methods

End Class
