''' <summary>
''' A server class for the ServerBase class to hold the information of the Voegele Server
''' </summary>
Public NotInheritable Class VoegeleServer
    Inherits ServerBase

#Region "Constants"

    ''' <summary>
    ''' Copied from the production Catalog.xml
    ''' </summary>
    Public Const ID As String = "4"

#End Region 'Constants

#Region "Constructor"

    Public Sub New()
        MyBase.New()
        ' Only the key is set here; this server adds no settings and no export override of its
        ' own.
        Key = ID

    End Sub ' New

#End Region 'Constructor

End Class
