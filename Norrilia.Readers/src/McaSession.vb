''' <summary>
''' Represents a recording session.
''' </summary>
Public NotInheritable Class McaSession

#Region " Constructor "

   ''' <summary>
   ''' Initializes a new instance of the <see cref="McaSession"/> class.
   ''' </summary>
   Public Sub New()

      ' A new key is made for every instance. It is independent of the settable SessionID and
      ' ProjectID, and it cannot be changed afterwards.
      Me._ID = ReaderUtils.CreateKey()

   End Sub

#End Region  ' Constructor

#Region " Public Properties "

   ''' <summary>
   ''' Gets the ID.
   ''' </summary>
   Public ReadOnly Property ID As String

   ''' <summary>
   ''' Gets or sets the Session ID.
   ''' </summary>
   Public Property SessionID As String

   ''' <summary>
   ''' Gets or sets the Project ID.
   ''' </summary>
   Public Property ProjectID As String

   ''' <summary>
   ''' Gets or sets the Creation Date.
   ''' </summary>
   Public Property CreationDate As Date

   ''' <summary>
   ''' Gets or sets the Last Updated date.
   ''' </summary>
   Public Property LastUpdated As Date

   ''' <summary>
   ''' Gets or sets the Machine Name.
   ''' </summary>
   Public Property MachineName As String

   ''' <summary>
   ''' Gets or sets the Data Count.
   ''' </summary>
   Public Property DataCount As Integer

#End Region ' Public Properties

End Class
