' Holds settings for a server kind that needs a user name, domain and date range, stored as typed
' entries in the shared Properties store, plus a separately held password. The constructor
' registers the entries, fixes Key to ID and defaults both dates to today. ExportCleanedSettings
' writes a copy without the user name, and Dispose frees the password before the base cleanup.
Imports LORDATIX.Properties

Public NotInheritable Class TelvorixServer
    Inherits ServerBase

#Region "Constants"

    ''' <summary>
    ''' Copied from the production Catalog.xml
    ''' </summary>
    Public Const ID As String = "1"

#End Region 'Constants

#Region "Fields"

    Private _Password As Security.SecureString
    ''' <summary>
    ''' Each member is the id under which an entry is registered and fetched.
    ''' </summary>
    Private Enum eProperty
        Username = 1
        Domain = 2
        StartDate = 3
        StopDate = 4
    End Enum

#End Region 'Fields

#Region "Properties"

    ''' <summary>
    ''' Returns the stored entry itself; set its value through SetValue rather than replacing it.
    ''' </summary>
    Public ReadOnly Property Username As TGString
        Get
            Return Properties.ItemAsString(eProperty.Username)
        End Get
    End Property

    Public ReadOnly Property Domain As TGString
        Get
            Return Properties.ItemAsString(eProperty.Domain)
        End Get
    End Property

    Public ReadOnly Property StartDate As TGDateTime
        Get
            Return Properties.ItemAsDateTime(eProperty.StartDate)
        End Get
    End Property

    Public ReadOnly Property StopDate As TGDateTime
        Get
            Return Properties.ItemAsDateTime(eProperty.StopDate)
        End Get
    End Property

    Public Property Password As Security.SecureString
        Get
            Return _Password
        End Get
        Set(value As Security.SecureString)
            _Password = value
        End Set
    End Property

#End Region 'Properties

#Region "Constructor"

    Public Sub New()
        MyBase.New()

        Properties.Add(eProperty.Username, eProperty.Username.ToString, LORDATIX.Properties.eDataType.String)
        Properties.Add(eProperty.Domain, eProperty.Domain.ToString, LORDATIX.Properties.eDataType.String)
        Properties.Add(eProperty.StartDate, eProperty.StartDate.ToString, LORDATIX.Properties.eDataType.DateTime)
        Properties.Add(eProperty.StopDate, eProperty.StopDate.ToString, LORDATIX.Properties.eDataType.DateTime)

        ' Key is fixed to ID so that ServerCollection finds this server under it.
        Key = ID

        ' Date.Now.Date drops the time, so at 09:15 both dates become 00:00 of the current local
        ' day.
        StartDate.SetValue(Date.Now.Date)
        StopDate.SetValue(Date.Now.Date)
    End Sub

#End Region 'Constructor

#Region "Methods"

    Protected Overrides Sub Dispose(disposing As Boolean)

        If Password IsNot Nothing Then Password.Dispose()

        MyBase.Dispose(disposing)

    End Sub

    Public Overrides Sub ExportCleanedSettings(aoWriter As System.Xml.XmlWriter)
        ' A temporary XML round trip builds a separate instance and leaves this one's user name
        ' intact.
        Using loStream As New IO.MemoryStream
            ' The writer is disposed before rewinding, so all of its output has reached the
            ' stream.
            Using loTempWriter As System.Xml.XmlWriter = Xml.XmlWriter.Create(loStream, aoWriter.Settings)
                Write(loTempWriter)
            End Using
            loStream.Position = 0
            Dim loDoc As Xml.XPath.XPathDocument
            Using loTempReader As Xml.XmlReader = Xml.XmlReader.Create(loStream)
                loDoc = New Xml.XPath.XPathDocument(loTempReader)
            End Using
            Dim loNav As Xml.XPath.XPathNavigator = loDoc.CreateNavigator()
            loNav.MoveToFirstChild()

            Using loServer As New TelvorixServer
                loServer.Read(loNav)

                ' Domain and dates are kept; only the user name is blanked in the exported copy.
                loServer.Username.SetValue(String.Empty)

                loServer.Write(aoWriter)
            End Using
        End Using
    End Sub

#End Region 'Methods

End Class
