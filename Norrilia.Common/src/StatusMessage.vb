''' <summary>
'''     Class used to encapsulate a status message
''' </summary>
Public NotInheritable Class StatusMessage

#Region " Fields "

    ''' <summary>
    ''' Set only in the constructor, so a message never changes after creation. Nothing is
    ''' stored as given, so Message can return Nothing.
    ''' </summary>
    Private _Message As String

#End Region 'Fields

#Region " Properties "

    ''' <summary>
    '''     Message describing the status change
    ''' </summary>
    Public ReadOnly Property Message() As String
        Get
            Return _Message
        End Get
    End Property

#End Region 'Properties

#Region " Methods "

    ''' <summary>
    '''     Creates a new instance of this class
    ''' </summary>
    ''' <param name="aMessage">Message</param>
    Public Sub New(ByVal aMessage As String)
        _Message = aMessage
    End Sub

#End Region 'Methods

End Class
