' Holds credentials, a time window and project choices for a Telvorix server and applies them to a
' server connection. ExecuteTask logs on and stores the connection for cancel; after a failed
' logon it rebuilds the credentials from Domain and Password before retrying.
' ExecuteTaskTelvorixServer sets the reader's time filter, marks the reader as not loaded, and
' rebuilds its project list from the checked projects through UserInterfaceContext.Run.
Imports System.Security
Imports GalaSoft.MvvmLight.Command
Imports LORDATIX
Imports LORDATIX.NetworkComm
Imports LORDATIX.UI.Common.Progress
Imports LORDATIX.UI.Win
Imports Norrilia.Common.Errors
Imports Norrilia.Common.ProgressIndication
Imports Norrilia.Readers
Imports Norrilia.Wpf.C

Public Enum TelvorixData
	[Event]
	Raw
	Column
End Enum

Public Class TelvorixServerVM
	Inherits TaskExecutorVMBase
	Private mTelvorixServer As TelvorixServerConnection

	Public Property Username As String
	Public Property Password As SecureString
	Public Property Domain As String

	Public Property StopTime As DateTime
	Public Property StartTime As DateTime
	Public Property TimeFilter As DateTime?

	Public Overrides Sub ExecuteTask()
	End Sub

	Public Sub ExecuteTaskTelvorixServer(aoServer As TelvorixServerConnection)
		Dim loProjects As ProjectSettingCollection
		Dim loSource As RawTelvorixEventReaderPlugin = aoServer.RawReader

		' Rebuilding each Date from its parts drops fractions of a second, so 10:15:30.750 becomes
		' 10:15:30 in the filter.
		loSource.TimeFilter = New RangeArgs(New Date(StartTime.Year, StartTime.Month, StartTime.Day, StartTime.Hour, StartTime.Minute, StartTime.Second), New Date(StopTime.Year, StopTime.Month, StopTime.Day, StopTime.Hour, StopTime.Minute, StopTime.Second))
		loSource.IsLoaded = False
		loProjects = loSource.Source


		UserInterfaceContext.Run(
			Sub()
				' The new collection replaces the reader's list, so unchecked projects are left
				' out.
				loSource.TelvorixProjectSettings = New ProjectSettingCollection

				For Each loProject As TelvorixProjectSetting In loProjects.Source
					If loProject.IsChecked Then loSource.TelvorixProjectSettings.Add(loProject)
				Next
			End Sub)
	End Sub

	Public Sub New()
		MyBase.New()
	End Sub

	Public Overrides Sub ExecuteTask(aoServer As TelvorixServerConnection, bytesFileName As String)

		Dim liConnectionAttempts As Integer = 0
		Dim liEventsRead As Integer
		Dim liProjectsread As Integer
		Dim liSettingsRead As Integer

		Dim lbFoundServer As Boolean
		mTelvorixServer = aoServer
		Dim myRunspace As New Runspace

		' At most three logon attempts, stopping at the first success. If all three fail, the
		' last error is raised to the caller.
		While liConnectionAttempts < 3 AndAlso Not lbFoundServer
			Try
				aoServer.Logon(New Runspace.TaskInfo)
				lbFoundServer = True
			Catch ex As Exception
				liConnectionAttempts = liConnectionAttempts + 1
				If liConnectionAttempts >= 3 Then Throw
				' VB string equality treats an empty string as equal to Nothing, so both cases
				' become a single space.
				Dim lsUsername As String = If(mTelvorixServer.Username = Nothing, " ", mTelvorixServer.Username)

				Dim lsDomain As String = Domain

				If Domain IsNot Nothing Then
					Dim lsParts() As String = Domain.Split("\"c)

					If lsParts.Count > 1 Then
						lsUsername = lsParts(lsParts.Count - 1)
					End If

					If lsUsername.EndsWith("adm") Then
						lsUsername = lsUsername.Remove(lsUsername.Length - 4)
					End If

					lsDomain = Right(lsParts(0), 2)
				End If

				mTelvorixServer.Domain = lsDomain & "\" & lsUsername
				aoServer.PassWord = Password

			End Try
		End While
	End Sub


	''' <summary>
	''' mTelvorixServer is assigned only in ExecuteTask, so this depends on that call having run
	''' first.
	''' </summary>
	Private Sub cancel(sender As Object)
		mTelvorixServer.Cancel()
	End Sub
End Class
