' This view model collects credentials and a date range, asks a FileSourceManagerTelvorixServer
' for matching projects, and shows them as checkable TelvorixProjectSetting rows. The checked rows
' are then downloaded into the current project on a background task that can be cancelled, and the
' results go to a callback. ListProjects_Execute has to run before a download, because only it
' fills Projects. CancelSource is set only while a download runs, and it gates both the Download
' and Cancel commands. Status is written by the commands and by any StatusMessage sent through the
' default Messenger.
#Region "Option Statements"

Option Explicit On
Option Infer Off
Option Strict On

#End Region

#Region "Imports Statements"

Imports System.ServiceModel
Imports System.ServiceModel.Security
Imports Telvorix.PaveIR.Ppm.Cloud.DraraRenWebServiceV4
Imports LORDATIX
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Readers
Imports System.Threading

#End Region

''' <summary>
''' View model for TELVORIX Server
''' </summary>
Public NotInheritable Class TelvorixServerVM
	Inherits ViewModelBase2
	Implements IDisposable

#Region "Private Declarations"

	Private disposedValue As Boolean
	Private ReadOnly Property Server As FileSourceManagerTelvorixServer

	Private ReadOnly Property Model As TelvorixServer

	Private Property CurrentProject As Norrilia.Common.Project
       Private mCancelSource As CancellationTokenSource

       ''' <summary>
       ''' Setting this to Nothing disposes the held source, which is how Download_Execute's Finally
       ''' releases it. Every assignment re-evaluates the Cancel button.
       ''' </summary>
       Private Property CancelSource As CancellationTokenSource
		Get
			Return mCancelSource
		End Get
		Set(value As CancellationTokenSource)
			If value Is Nothing AndAlso mCancelSource IsNot Nothing Then
				mCancelSource.Dispose()
			End If

			mCancelSource = value
			CancelCommand.RaiseCanExecuteChanged()
		End Set
	End Property

#End Region

#Region "Public Properties"

	''' <summary>
	''' Status of command
	''' </summary>
	Private mStatus As String

       Public Property Status As String
           Get
               Return mStatus
           End Get
           Set(value As String)
               [Set](mStatus, value)
           End Set
       End Property

	''' <summary>
	''' Username
	''' </summary>
	Private mUsername As String

       Public Property Username As String
           Get
               Return mUsername
           End Get
           Set(value As String)
               [Set](mUsername, value)
           End Set
       End Property

	''' <summary>
	''' Domain
	''' </summary>
	Private mDomain As String

       Public Property Domain As String
           Get
               Return mDomain
           End Get
           Set(value As String)
               [Set](mDomain, value)
           End Set
       End Property

	''' <summary>
	''' Start date
	''' </summary>
	Private mStartDate As Date

       Public Property StartDate As Date
           Get
               Return mStartDate
           End Get
           Set(value As Date)
               [Set](mStartDate, value)
           End Set
       End Property

	''' <summary>
	''' Stop date
	''' </summary>
	Private mStopDate As Date

       Public Property StopDate As Date
           Get
               Return mStopDate
           End Get
           Set(value As Date)
               [Set](mStopDate, value)
           End Set
       End Property

	''' <summary>
	''' Password
	''' </summary>
	Property Password As System.Security.SecureString

	''' <summary>
	''' List of projects 
	''' </summary>
	Private mProjects As ObjectModel.ObservableCollection(Of TelvorixProjectSetting)

       Public Property Projects As ObjectModel.ObservableCollection(Of TelvorixProjectSetting)
           Get
               Return mProjects
           End Get
           Private Set(value As ObjectModel.ObservableCollection(Of TelvorixProjectSetting))
               [Set](mProjects, value)
           End Set
       End Property

       Public Property ListProjectsCommand As GalaSoft.MvvmLight.CommandWpf.RelayCommand
       Public Property DownloadCommand As GalaSoft.MvvmLight.CommandWpf.RelayCommand
       Public Property CancelCommand As GalaSoft.MvvmLight.CommandWpf.RelayCommand
       Private Property DownloadFinishedCallback As Action(Of FileImportResultCollection)
#End Region

#Region "Constructor"

	''' <summary>
	''' Constructor
	''' </summary>
	Sub New(aoProject As Norrilia.Common.Project, aoModel As TelvorixServer, aDownloadFinishedCallback As Action(Of Readers.FileImportResultCollection))
		CurrentProject = aoProject
		' Each view model builds its own server client from the workspace temp path and the
		' project's lookup tables. Dispose or Download_Execute releases it.
		_Server = New FileSourceManagerTelvorixServer(Workspace.TempPath, CurrentProject.LookupTables)
		_Model = aoModel
		' The editable fields start from the values last saved on the model.
		Username = Model.Username.GetValue
		Domain = Model.Domain.GetValue()
		StartDate = Model.StartDate.GetValue()
		StopDate = Model.StopDate.GetValue()

		If Model.Password IsNot Nothing Then
			' Copy gives the view model its own SecureString, separate from the model's instance.
			Password = Model.Password.Copy
		End If

		CancelCommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf Cancel_Execute, AddressOf Cancel_CanExecute)
		DownloadCommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf Download_Execute, AddressOf Download_CanExecute)
		ListProjectsCommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf ListProjects_Execute, AddressOf ListProjects_CanExecute)

		DownloadFinishedCallback = aDownloadFinishedCallback

		' Routes StatusMessage broadcasts into Status until Dispose unregisters.
		GalaSoft.MvvmLight.Messaging.Messenger.Default.Register(Of StatusMessage)(Me, AddressOf ReceiveMessage)

	End Sub
#End Region

#Region "Private Methods"

	''' <summary>
	''' If a download is running, this only cancels it. Download_Execute's Finally sees
	''' disposedValue and disposes the server after the task returns. Otherwise the server is
	''' disposed here. disposedValue is set even on repeated calls.
	''' </summary>
	Public Sub Dispose(disposing As Boolean)
		If Not disposedValue Then
			If disposing Then
				'dispose managed state (managed objects).

				If CancelSource IsNot Nothing Then
					' A download is running: Download_Execute releases the source and the server once it
					' returns.
					CancelSource.Cancel()
				ElseIf Server IsNot Nothing Then
					Server.Dispose()
				End If

				GalaSoft.MvvmLight.Messaging.Messenger.Default.Unregister(Of StatusMessage)(Me, AddressOf ReceiveMessage)
			End If
		End If
		disposedValue = True
	End Sub

	''' <summary>
	''' Display message to user
	''' </summary>
	''' <param name="obj"></param>
       Private Sub ReceiveMessage(obj As StatusMessage)
		Status = obj.Message
	End Sub
#End Region

#Region "Public Methods"
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
	End Sub
#End Region

#Region "Command Methods"

	''' <summary>
	''' Check to see if ListProjectsCommand can execute
	''' </summary>
	''' <returns></returns>
	Public Function ListProjects_CanExecute() As Boolean

		' Each check runs only if the previous one passed. A stop date equal to the start date
		' still passes, because the comparison is >=.
		Dim lbResult As Boolean = Username.Length > 0

		If lbResult Then
			lbResult = Password IsNot Nothing AndAlso Password.Length > 0
		End If

		If lbResult Then
			lbResult = Domain.Length > 0
		End If

		If lbResult Then
			lbResult = StopDate >= StartDate
		End If

		Return lbResult
	End Function

	''' <summary>
	''' Check to see if DownloadCommand can execute
	''' </summary>
	''' <returns></returns>
	Public Function Download_CanExecute() As Boolean

		Dim lbResult As Boolean

		If Projects IsNot Nothing Then
			' At least one row must be checked and no download may be in progress, so Download
			' stays disabled while CancelSource is set.
			lbResult = Projects.Any(Function(value) value.IsChecked)
		End If

		If lbResult Then
			lbResult = CancelSource Is Nothing
		End If

		Return lbResult
	End Function

	''' <summary>
	''' Check to see if CancelCommand can execute
	''' </summary>
	''' <returns></returns>
	Public Function Cancel_CanExecute() As Boolean

		Return CancelSource IsNot Nothing

	End Function

	''' <summary>
	''' Code executed when CancelCommand is invoked
	''' </summary>
	Public Sub Cancel_Execute()
		' The command is enabled only while a download's source exists, so CancelSource is not
		' Nothing here.
		CancelSource.Cancel()

		Status = Strings.Canceling
	End Sub

	''' <summary>
	''' Code executed when ListProjectsCommand is invoked
	''' </summary>
	Public Async Sub ListProjects_Execute()
		' The server receives the stop day's last tick, so a stop date at midnight becomes
		' 23:59:59.9999999 of that day and the whole day is searched. The model saves the
		' unadjusted StopDate.
		Server.Domain = Domain
		' The server gets a copy, while the model below keeps the view model's own instance.
		Server.Password = Password.Copy()
		Server.Username = Username
		Server.StartDate = StartDate
		Server.StopDate = StopDate.AddDays(1).AddTicks(-1)

		Model.Domain.SetValue(Domain)
		Model.StartDate.SetValue(StartDate)
		Model.StopDate.SetValue(StopDate)
		Model.Username.SetValue(Username)
		Model.Password = Password

		Status = "Retrieving projects..."

		Dim msDateTimeFormat As String

		' Cultures without a PM designator get a 24-hour clock, and the others get hh with tt.
		' Invariant culture is used, so month names and AM/PM stay English.
		If Globalization.CultureInfo.CurrentCulture.DateTimeFormat.PMDesignator.Length = 0 Then
			msDateTimeFormat = "MMM dd, yyyy HH:mm"
		Else
			msDateTimeFormat = "MMM dd, yyyy hh:mm tt"
		End If

		' The list is replaced before the call, so a failed request leaves an empty list and
		' disables Download.
		Projects = New ObjectModel.ObservableCollection(Of TelvorixProjectSetting)

		Dim lbResult As Boolean

		Try
			lbResult = Await Server.ListProjects().ConfigureAwait(True)

			If lbResult Then

				For Each item As ProjectSetting In Server.ProjectSettings
					' The reported time is converted to UTC and then shifted by its offset. For
					' example, an offset of -300 moves it back five hours.
					Dim ldTelvorixStart As Date = item.startTime.DateTime.ToUniversalTime().AddMinutes(item.startTime.OffsetMinutes)
					' Text is the invariant "Pave_..." timestamp and Value is the project ID.
					' Download_Execute sends them as project key and server key.
					Dim loDisplayLine As New TelvorixProjectSetting(ldTelvorixStart.ToString("Pave_yyyy_MM_dd_hh_mm_ss_tt", Globalization.CultureInfo.InvariantCulture), item.projectID) With
						{
						.Roadway = item.roadwayID,
						.StartTime = ldTelvorixStart.ToString(msDateTimeFormat, Globalization.CultureInfo.InvariantCulture),
						.LastModified = item.lastModifiedDateTime.DateTime.ToUniversalTime().AddMinutes(item.lastModifiedDateTime.OffsetMinutes).ToString(msDateTimeFormat, Globalization.CultureInfo.InvariantCulture),
						.Comment = item.comment,
						.StartLocation = item.startLocation,
						.IsChecked = True
					}

					Projects.Add(loDisplayLine)
				Next
			End If
		Catch exServer As FaultException
			' Specific WCF faults are caught before the general Exception handler. lbResult stays
			' False, so the count message below does not overwrite these errors.
			Status = "Could not retrieve projects. Check date range."
		Catch exAuthentication As MessageSecurityException
			Status = "Username, password, or domain incorrect."
		Catch exNegotiation As SecurityNegotiationException
			Status = "Error connecting to server."
		Catch ex As Exception
			Status = "Unknown error. Server or network access may be unavailable."
		End Try

		' A count is reported only when the server call succeeded, including "0 projects found."
		If lbResult Then
			If Projects.Count = 1 Then
				Status = "1 project found."
			Else
				Status = String.Format(Globalization.CultureInfo.CurrentCulture, "{0} projects found.", Projects.Count.ToString(Globalization.CultureInfo.CurrentCulture))
			End If
		End If

       End Sub

	''' <summary>
	''' Code executed when DownloadCommand is invoked
	''' </summary>
       Public Async Sub Download_Execute()
           ' Downloaded files are set up with GRS80 as the primary spatial reference.
           Dim loInitialization As New FileInitialization With
               {
               .PrimarySRS = LORDATIX.GeoFramework.KnownSpatialReferences.GRS80
               }
           CurrentProject.ServerKey.SetValue(Model.Key)

           ' Projects.Count is only an upper bound on capacity, since just the checked rows are
           ' added as (Value, Text) pairs.
           Dim laServers As New List(Of (serverKey As String, projectKey As String))(Projects.Count)
		For Each item As TelvorixProjectSetting In Projects.Where(Function(value) value.IsChecked)
			laServers.Add((item.Value, item.Text))
		Next

		Server.AddFiles(laServers)

		' Setting the source before the task starts disables Download and enables Cancel. The task
		' reads CancelSource.Token when it begins.
		CancelSource = New CancellationTokenSource()

           Try
               ' The import runs on the thread pool. ConfigureAwait(True) resumes on the calling
               ' context, so the callback and the Status updates run back there.
               Dim loResults As FileImportResultCollection = Await Task.Run(Function() CurrentProject.AddFiles(Server, loInitialization, CancelSource.Token)).ConfigureAwait(True)

               If DownloadFinishedCallback IsNot Nothing Then
                   DownloadFinishedCallback.Invoke(loResults)
               End If

               Status = String.Empty
           Catch ex As Exception
               ' Any exception from the import or the callback is shown as its message instead of
               ' being rethrown out of the Async Sub.
               Status = ex.Message
           Finally
               ' Clearing the source disposes it and re-enables Download.
               CancelSource = Nothing
               ' A Dispose during the download leaves the server for release here.
               If disposedValue AndAlso Server IsNot Nothing Then Server.Dispose()
           End Try

       End Sub

#End Region
End Class
