Option Explicit On
Option Infer Off
Option Strict On

Imports LORDATIX.UI.Win

''' <summary>
''' One row of the project list. Text is the generated Pave_ name and Value is the server
''' project ID.
''' </summary>
Public NotInheritable Class TelvorixProjectSetting
    Inherits ListItem(Of String)

#Region "Private Declarations"
    Private mIsChecked As Boolean

    ''' <summary>
    ''' Changes are raised through Set so bound checkboxes update. Download_CanExecute reads
    ''' this flag.
    ''' </summary>
    Public Property IsChecked As Boolean
        Get
            Return mIsChecked
        End Get
        Set(value As Boolean)
            [Set](mIsChecked, value)
        End Set
    End Property

    ''' <summary>
    ''' Roadway
    ''' </summary>
    ''' <returns>Roadway ID</returns>
    Public Property Roadway As String

    ''' <summary>
    ''' Start time in GMT
    ''' </summary>
    ''' <returns>Start time in GMT</returns>
    Public Property StartTime As String

    ''' <summary>
    ''' Last modified time
    ''' </summary>
    ''' <returns>Last modified time in GMT</returns>
    Public Property LastModified As String

    ''' <summary>
    ''' Vehicle start location
    ''' </summary>
    ''' <returns>Vehicle start location description</returns>
    Public Property StartLocation As String

    ''' <summary>
    ''' User comment
    ''' </summary>
    ''' <returns>User comment describing survey route</returns>
    Public Property Comment As String

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="asText">Lookup table text</param>
    ''' <param name="aoValue">Lookup table value</param>
    Public Sub New(asText As String, aoValue As String)
        ' The ListItem base class stores both the display text and the key.
        MyBase.New(asText, aoValue)
    End Sub

#End Region


End Class
