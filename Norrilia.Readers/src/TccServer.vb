' Holds the settings for one server kind as typed entries in the shared Properties store, plus a
' password kept outside that store. The constructor registers each entry and seeds defaults. The
' getters return the stored entry objects, which callers read or set. ExportCleanedSettings writes
' a copy with organization and user name blanked. Dispose releases the password before the base
' cleanup.
Imports LORDATIX.Properties

Public NotInheritable Class TccServer
    Inherits ServerBase

#Region "Constants"

    ''' <summary>
    ''' Copied from the production Catalog.xml
    ''' </summary>
    Public Const ID As String = "3"

#End Region 'Constants

#Region "Fields"

    Private _Password As Security.SecureString
    ''' <summary>
    ''' Each member is the id an entry is registered under in the constructor and looked up by in
    ''' its getter; 6 has no member here.
    ''' </summary>
    Private Enum eProperty
        Organization = 1
        Username = 2
        Filespace = 3
        StartDate = 4
        StopDate = 5
        UnselectedKeys = 7
    End Enum

#End Region 'Fields

#Region "Properties"

    ''' <summary>
    ''' Returns the stored entry object, not a plain string; callers change its value through
    ''' SetValue on it.
    ''' </summary>
    Public ReadOnly Property Username As TGString
        Get
            Return Properties.ItemAsString(eProperty.Username)
        End Get
    End Property ' prop_Username_System.String

    Public ReadOnly Property Organization As TGString
        Get
            Return Properties.ItemAsString(eProperty.Organization)
        End Get
    End Property ' prop_Organization_System.String

    Public ReadOnly Property Filespace As TGString
        Get
            Return Properties.ItemAsString(eProperty.Filespace)
        End Get
    End Property ' prop_Filespace_System.String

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

    Public ReadOnly Property UnselectedKeys As LORDATIX.Properties.TGStringArray
        Get
            Return Properties.ItemAsStringArray(eProperty.UnselectedKeys)
        End Get
    End Property

    Public Property Password As Security.SecureString
        Get
            Return _Password
        End Get
        Set(value As Security.SecureString)
            _Password = value
        End Set
    End Property ' prop_Password_System.Security.SecureString

#End Region 'Properties

#Region "Constructor"

    Public Sub New()
        MyBase.New()
        Properties.Add(eProperty.Username, eProperty.Username.ToString, LORDATIX.Properties.eDataType.String)
        Properties.Add(eProperty.Organization, eProperty.Organization.ToString, LORDATIX.Properties.eDataType.String)
        Properties.Add(eProperty.Filespace, eProperty.Filespace.ToString, LORDATIX.Properties.eDataType.String)
        Properties.Add(eProperty.StartDate, eProperty.StartDate.ToString, LORDATIX.Properties.eDataType.DateTime)
        Properties.Add(eProperty.StopDate, eProperty.StopDate.ToString, LORDATIX.Properties.eDataType.DateTime)
        Properties.Add(eProperty.UnselectedKeys, eProperty.UnselectedKeys.ToString, LORDATIX.Properties.eDataType.StringArray)
        ' The fixed ID becomes the Key that ServerCollection uses to find this server.
        Key = ID
        ' Defaults are assigned while notifications are switched off, and notifications are
        ' switched back on afterwards for later changes.
        Properties.AllowNotifications = False
        ' Date.Now.Date keeps only the local day, so a current time of 14:30 gives 00:00 of that
        ' day for both start and stop.
        StartDate.SetValue(Date.Now.Date)
        StopDate.SetValue(Date.Now.Date)
        Filespace.SetValue("Project Library")
        Properties.AllowNotifications = True

    End Sub ' New

#End Region 'Constructor

#Region "Methods"

    Protected Overrides Sub Dispose(disposing As Boolean)

        If Password IsNot Nothing Then Password.Dispose()

        MyBase.Dispose(disposing)

    End Sub

    Public Overrides Sub ExportCleanedSettings(aoWriter As System.Xml.XmlWriter)
        ' Round-trips this instance through XML into a fresh one, so blanking fields never touches
        ' this object's own values.
        Using loStream As New IO.MemoryStream
            ' The inner Using must end before rewinding, since disposing the writer flushes its
            ' output into the stream.
            Using loTempWriter As System.Xml.XmlWriter = Xml.XmlWriter.Create(loStream, aoWriter.Settings)
                Write(loTempWriter)
            End Using
            loStream.Position = 0
            Dim loDoc As Xml.XPath.XPathDocument
            Using loTempReader As Xml.XmlReader = Xml.XmlReader.Create(loStream)
                loDoc = New Xml.XPath.XPathDocument(loTempReader)
            End Using
            Dim loNav As Xml.XPath.XPathNavigator = loDoc.CreateNavigator()
            ' Moves from the document root to the first top-level node, which is the element Write
            ' produced.
            loNav.MoveToFirstChild()

            Using loServer As New TccServer
                loServer.Read(loNav)

                ' Organization and user name are cleared in the copy only; every other entry is
                ' exported as stored.
                loServer.Organization.SetValue(String.Empty)
                loServer.Username.SetValue(String.Empty)

                loServer.Write(aoWriter)
            End Using
        End Using
    End Sub

#End Region 'Methods

End Class
