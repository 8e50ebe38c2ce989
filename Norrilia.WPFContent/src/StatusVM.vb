Imports System.Threading
Imports GalaSoft.MvvmLight.CommandWpf
Imports GalaSoft.MvvmLight.Messaging
Imports LORDATIX

Imports Norrilia.Common

''' <summary>
''' Provides messages the user can understand about what is happening in a long running process.
''' </summary>
Public NotInheritable Class StatusVM
    Inherits ObservableObject
    Implements IDisposable

#Region "Properties"
#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls
#End Region 'IDisposable

    ''' <summary>
    ''' A token that can be used to cancel the tasks.
    ''' </summary>
    Public ReadOnly Property CancelSource As CancellationTokenSource

    Private mMessage As String = ""
    Private mCancelVisibility As Windows.Visibility = Windows.Visibility.Collapsed

    ''' <summary>
    ''' Contains the message to be displayed.
    ''' </summary>
    Public Property Message As String
        Get
            Return mMessage
        End Get
        Set(value As String)
            [Set](mMessage, value, "Message")
        End Set
    End Property

    ''' <summary>
    ''' Controls the visibility of the 'Cancel' button.
    ''' </summary>
    Public Property CancelVisibility As Windows.Visibility
        Get
            Return mCancelVisibility
        End Get
        Set(value As Windows.Visibility)
            [Set](mCancelVisibility, value, "CancelVisibility")
        End Set
    End Property

    ''' <summary>
    ''' Command to cancel the underlying task
    ''' </summary>
    Public ReadOnly Property Cancel As New RelayCommand(AddressOf CancelExecute, AddressOf CancelCanExecute)

    ''' <summary>
    ''' False when built without a source, so the button stays disabled, and false once cancel was
    ''' requested, so cancel runs only once.
    ''' </summary>
    Public Function CancelCanExecute() As Boolean
        Return CancelSource IsNot Nothing AndAlso Not CancelSource.IsCancellationRequested
    End Function

    Public Sub CancelExecute()
        ' Any exception from Cancel is swallowed so the Canceling message below is still shown.
        Try
            CancelSource.Cancel()
        Catch
        End Try
        Message = Norrilia.Languages.Strings.Canceling
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Creates an instance of a StatusVM with no cancellation support. 
    ''' Use this constructor when the task being executed cannot be canceled.
    ''' </summary>
    Public Sub New()
        'Listen for status messages.
        Messenger.Default.Register(Of StatusMessage)(Me, AddressOf ReceiveMessage)
    End Sub

    ''' <summary>
    ''' Creates an instance with cancellation support. The aoCancelSource is the token that can be used
    ''' to cancel the underlying task.
    ''' </summary>
    ''' <param name="aoCancelSource"></param>
    Public Sub New(aoCancelSource As CancellationTokenSource)
        'Listen for status messages.
        Messenger.Default.Register(Of StatusMessage)(Me, AddressOf ReceiveMessage)

        ' Only this constructor sets CancelSource and shows the button; the parameterless one
        ' leaves it Nothing and Collapsed.
        _CancelSource = aoCancelSource         'Store the cancellation token.
        CancelVisibility = Windows.Visibility.Visible 'Show the cancel button.
    End Sub

    ''' <summary>
    ''' Receives messages.
    ''' </summary>
    ''' <param name="obj">StatusMessage contains the message to receive.</param>
    Private Sub ReceiveMessage(obj As StatusMessage)
        ' Every live instance registered with the default messenger receives each StatusMessage,
        ' whoever sent it.
        Message = obj.Message
    End Sub

    ''' <summary>
    ''' Private Dispose method
    ''' </summary>
    ''' <param name="disposing"></param>
    Private Sub Dispose(disposing As Boolean)
        ' Unregistering happens only on the first call; without it this instance keeps receiving
        ' messages after disposal.
        If Not disposedValue Then
            If disposing Then
                ' call the dispose of any managed resources.
                Messenger.Default.Unregister(Of StatusMessage)(Me, AddressOf ReceiveMessage)
            End If

        End If
        disposedValue = True
    End Sub

    ''' <summary>
    '''   Dispose of any resources attached to this object.
    ''' </summary>
    Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
