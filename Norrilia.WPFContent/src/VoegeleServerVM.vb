' Drives a dialog that downloads listed server files into a project. Download checks every line of
' Files and runs the import on a worker task, and Cancel signals that task through the shared
' cancellation source. That source also acts as the busy flag: it gates both commands and is
' cleared when the download ends. A Dispose that arrives during a download only cancels it, and
' the download routine then releases the server itself.
Imports LORDATIX.UI.Win
Imports System.Threading
Imports Norrilia.Common
Imports Norrilia.Readers
Imports GalaSoft.MvvmLight.CommandWpf
Imports GalaSoft.MvvmLight.Messaging
Imports System.IO
Imports LORDATIX
Imports Norrilia.Languages
Imports LORDATIX.GeoFramework

Public NotInheritable Class VoegeleServerVM
    Inherits ViewModelBase2
    Implements IDisposable


    Private disposedValue As Boolean

#Region "Properties"
    Private ReadOnly Property Server As FileSourceManagerVoegele
    Private ReadOnly Property Model As VoegeleServer
    Private Property CurrentProject As Project

    Private mCancelSource As CancellationTokenSource
    ''' <summary>
    ''' Setting this to Nothing disposes the current source, and every assignment makes Cancel
    ''' re-query whether it can run.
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
            Cancel.RaiseCanExecuteChanged()
        End Set
    End Property

    Private mFiles As String
    Public Property Files As String
        Get
            Return mFiles
        End Get
        Set(value As String)
            [Set](mFiles, value)
        End Set
    End Property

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
    ''' Receives the import results after each download, before canceled entries are removed from
    ''' the server.
    ''' </summary>
    Private Property DownloadFinishedCallback As Action(Of FileImportResultCollection)

#End Region

#Region "Commands"
    Public Property Download As RelayCommand

    ''' <summary>
    ''' Returns true only when at least one line is non-blank, every non-blank line yields an ID
    ''' after trimming, and no download is running. For example, two valid lines plus a blank one
    ''' pass, while a single line without an ID fails the whole list.
    ''' </summary>
    Public Function Download_CanExecute() As Boolean
        Dim lbCanDownload As Boolean

        If Not String.IsNullOrWhiteSpace(Files) Then
            Using loRdr As New StringReader(Files)
                Dim lsLine As String

                Do
                    lsLine = loRdr.ReadLine

                    If lsLine Is Nothing Then
                        Exit Do
                    End If

                    If Not String.IsNullOrWhiteSpace(lsLine) Then
                        lsLine = lsLine.Trim

                        If String.IsNullOrWhiteSpace(FileSourceManagerVoegele.IDFromURI(lsLine)) Then
                            lbCanDownload = False
                            Exit Do
                        Else
                            lbCanDownload = True
                        End If
                    End If
                Loop
            End Using
        End If

        Return lbCanDownload AndAlso CancelSource Is Nothing
    End Function

    Public Async Sub Download_Execute()
        ' This is created first, so Download_CanExecute reports false and Cancel_CanExecute
        ' reports true while the import runs.
        CancelSource = New CancellationTokenSource
        Try
            Dim loInit As New FileInitialization()
            loInit.PrimarySRS = KnownSpatialReferences.GRS80

            CurrentProject.ServerKey.SetValue(Model.Key)
            Server.AddFiles(Files)
            ' ConfigureAwait(True) resumes on the captured context, so the callback and the Status
            ' updates run back there rather than on the pool thread.
            Dim loResults = Await Task.Run(Function() CurrentProject.AddFiles(Server, loInit, CancelSource.Token)).ConfigureAwait(True)

            If DownloadFinishedCallback IsNot Nothing Then
                DownloadFinishedCallback.Invoke(loResults)
            End If

            If CancelSource.IsCancellationRequested Then
                ' The loop walks backwards so that removing an entry does not shift the indices
                ' still to be checked; each result position is used as the server file index.
                For I = loResults.Count - 1 To 0 Step -1
                    If loResults(I).Result = eFileImportResult.Canceled Then
                        Server.RemoveFile(I)
                    End If
                Next
            End If

            Status = String.Empty
        Catch ex As Exception
            Status = ex.Message
        Finally
            ' Clearing the source disposes it whether the import succeeded, failed or was
            ' canceled.
            CancelSource = Nothing
            ' A Dispose during the download leaves the server for release here.
            If disposedValue AndAlso Server IsNot Nothing Then
                Server.Dispose()
            End If
        End Try
    End Sub

    Public Property Cancel As RelayCommand

    Public Function Cancel_CanExecute() As Boolean
        Return CancelSource IsNot Nothing
    End Function

    Public Sub Cancel_Execute()
        ' This only signals the token, and the canceling text stays until the download routine
        ' overwrites Status.
        CancelSource.Cancel()
        Status = Strings.Canceling
    End Sub
#End Region

    Public Sub New(ByVal aoProject As Project, ByVal aModel As VoegeleServer, ByVal aDownloadFinishedCallback As Action(Of FileImportResultCollection))
        MyBase.New()
        Download = New RelayCommand(AddressOf Download_Execute, AddressOf Download_CanExecute, False)
        Cancel = New RelayCommand(AddressOf Cancel_Execute, AddressOf Cancel_CanExecute, False)
        CurrentProject = aoProject
        ' The view model owns this manager, which works in the workspace temp folder with the
        ' project's lookup tables.
        _Server = New FileSourceManagerVoegele(Workspace.TempPath, CurrentProject.LookupTables, aModel)
        _Model = aModel
        DownloadFinishedCallback = aDownloadFinishedCallback
        Messenger.Default.Register(Of Common.StatusMessage)(Me, AddressOf ReceiveMessage)
    End Sub

    Private Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If CancelSource IsNot Nothing Then
                    ' A download is running: Download_Execute releases the source and the server once it returns.
                    CancelSource.Cancel()
                ElseIf Server IsNot Nothing Then
                    Server.Dispose()
                End If

                Messenger.Default.Unregister(Of StatusMessage)(Me, AddressOf ReceiveMessage)
            End If
        End If
        ' The flag is set even when disposing is False, so later calls do nothing, and
        ' Download_Execute reads it to decide whether to dispose the server.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

    Private Sub ReceiveMessage(obj As StatusMessage)
        Status = obj.Message
    End Sub

End Class
