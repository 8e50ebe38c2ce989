' Holds settings for a server kind with an account, a site, a date range and several JSON text
' entries, stored as typed entries in the shared Properties store. A password and a task-to-layer
' map are kept outside that store. The constructor registers all nine entries, fixes Key to ID and
' defaults the dates with notifications off, and the getters return the stored entry objects.
' ExportCleanedSettings writes a copy with account id and user name blanked.
Imports LORDATIX.Properties

Public NotInheritable Class TopconServer
    Inherits ServerBase

#Region "Constants"

    ''' <summary>
    ''' Copied from the production Catalog.xml
    ''' </summary>
    Public Const ID As String = "2"

#End Region 'Constants

#Region "Fields"

    Private _Password As Security.SecureString

    ''' <summary>
    ''' Created once with the object and never replaced, so every caller of TaskToLayer shares and
    ''' edits this same dictionary; it is not a registered entry.
    ''' </summary>
    Private _TaskToLayer As New Generic.Dictionary(Of Integer, Integer)

    ''' <summary>
    ''' Each member is the id an entry is registered under in the constructor and looked up by in
    ''' its getter.
    ''' </summary>
    Private Enum eProperty
        Username = 1
        AccountID = 2
        SiteID = 3
        StartDate = 4
        StopDate = 5
        SelectedSiteJSON = 6
        LayersJSON = 7
        TasksJSON = 8
        UnselectedFiles = 9
    End Enum

#End Region 'Fields

#Region "Properties"

    Public ReadOnly Property Username As TGString
        Get
            Return Properties.ItemAsString(eProperty.Username)
        End Get
    End Property ' prop_Username_System.String

    Public ReadOnly Property AccountID As TGString
        Get
            Return Properties.ItemAsString(eProperty.AccountID)
        End Get
    End Property ' prop_AccountID_System.String

    Public ReadOnly Property SiteID As TGString
        Get
            Return Properties.ItemAsString(eProperty.SiteID)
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

    ''' <summary>
    ''' Stores JSON as plain text; nothing here parses it.
    ''' </summary>
    Public ReadOnly Property SelectedSiteJSON As TGString
        Get
            Return Properties.ItemAsString(eProperty.SelectedSiteJSON)
        End Get
    End Property

    ''' <summary>
    ''' Set only after the access token is retrieved
    ''' </summary>
    Public ReadOnly Property TasksJSON As TGString
        Get
            Return Properties.ItemAsString(eProperty.TasksJSON)
        End Get
    End Property

    Public ReadOnly Property LayersJSON As TGString
        Get
            Return Properties.ItemAsString(eProperty.LayersJSON)
        End Get
    End Property

    Public ReadOnly Property UnselectedFiles As LORDATIX.Properties.TGStringArray
        Get
            Return Properties.ItemAsStringArray(eProperty.UnselectedFiles)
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

    ''' <summary>
    ''' TaskId, LayerId
    ''' </summary>
    Public ReadOnly Property TaskToLayer As Generic.Dictionary(Of Integer, Integer)
        Get
            Return _TaskToLayer
        End Get
    End Property

#End Region 'Properties

#Region "Constructor"

    Public Sub New()
        MyBase.New()

        Properties.Add(eProperty.Username, eProperty.Username.ToString, LORDATIX.Properties.eDataType.String)
        Properties.Add(eProperty.AccountID, eProperty.AccountID.ToString, LORDATIX.Properties.eDataType.String)
        Properties.Add(eProperty.SiteID, eProperty.SiteID.ToString, LORDATIX.Properties.eDataType.String)
        Properties.Add(eProperty.StartDate, eProperty.StartDate.ToString, LORDATIX.Properties.eDataType.DateTime)
        Properties.Add(eProperty.StopDate, eProperty.StopDate.ToString, LORDATIX.Properties.eDataType.DateTime)
        Properties.Add(eProperty.SelectedSiteJSON, eProperty.SelectedSiteJSON.ToString, LORDATIX.Properties.eDataType.String)
        Properties.Add(eProperty.LayersJSON, eProperty.LayersJSON.ToString, LORDATIX.Properties.eDataType.String)
        Properties.Add(eProperty.TasksJSON, eProperty.TasksJSON.ToString, LORDATIX.Properties.eDataType.String)
        Properties.Add(eProperty.UnselectedFiles, eProperty.UnselectedFiles.ToString, LORDATIX.Properties.eDataType.StringArray)

        ' Key is fixed to ID so that ServerCollection finds this server under it.
        Key = ID

        ' Defaults are assigned with notifications off, which are switched back on afterwards; the
        ' site, account and JSON entries get no default here.
        Properties.AllowNotifications = False
        ' Date.Now.Date keeps only the day, so a current time of 16:40 gives 00:00 of that local
        ' day.
        StartDate.SetValue(Date.Now.Date)
        StopDate.SetValue(Date.Now.Date)
        Properties.AllowNotifications = True
    End Sub ' New

#End Region 'Constructor

#Region "Methods"

    Protected Overrides Sub Dispose(disposing As Boolean)

        ' The password is not in Properties, so it is released here before the base cleanup.
        If Password IsNot Nothing Then Password.Dispose()

        MyBase.Dispose(disposing)

    End Sub

    Public Overrides Sub ExportCleanedSettings(aoWriter As System.Xml.XmlWriter)
        Using loStream As New IO.MemoryStream
            ' Writes this instance to memory; the inner Using must end first so the writer flushes
            ' before the stream is rewound.
            Using loTempWriter As System.Xml.XmlWriter = Xml.XmlWriter.Create(loStream, aoWriter.Settings)
                Write(loTempWriter)
            End Using
            loStream.Position = 0
            Dim loDoc As Xml.XPath.XPathDocument
            Using loTempReader As Xml.XmlReader = Xml.XmlReader.Create(loStream)
                loDoc = New Xml.XPath.XPathDocument(loTempReader)
            End Using
            Dim loNav As Xml.XPath.XPathNavigator = loDoc.CreateNavigator()
            ' Moves from the document root to the element Write produced, so that the fresh
            ' instance reads it.
            loNav.MoveToFirstChild()

            ' Filling a fresh instance keeps this object's own account id and user name untouched.
            Using loServer As New TopconServer
                loServer.Read(loNav)

                ' Site, JSON and file selections are exported as stored; only account id and user
                ' name are blanked.
                loServer.AccountID.SetValue(String.Empty)
                loServer.Username.SetValue(String.Empty)

                loServer.Write(aoWriter)
            End Using
        End Using
    End Sub

#End Region 'Methods

End Class
