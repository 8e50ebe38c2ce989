' Keeps server settings keyed by each item's Key and moves them to and from XML. Read merges
' Server elements into existing entries or into new ServerBase items, and Write emits every item
' under one versioned Servers element.
Imports System.Xml.XPath

Public NotInheritable Class ServerCollection
    Inherits System.Collections.ObjectModel.KeyedCollection(Of String, ServerBase)

#Region "Methods"

    Protected Overrides Function GetKeyForItem(item As ServerBase) As String
        If item Is Nothing Then Throw New ArgumentNullException("item")

        Return item.Key

    End Function

    Public Sub Read(aoXML As XPathNavigator)
        If aoXML Is Nothing Then Return

        For Each loNavAP As XPathNavigator In aoXML.Select("Server")
            ' A Server element with no Key attribute gives Nothing here, so reading Value throws.
            Dim lsKey As String = loNavAP.SelectSingleNode("@Key").Value
            Dim loServer As ServerBase
            ' Existing entries are updated in place, so entries that are held but absent from the
            ' XML stay as they were.
            If Contains(lsKey) Then
                loServer = Me(lsKey)
            Else
                loServer = New ServerBase
                Add(loServer)
            End If
            loServer.Read(loNavAP)
        Next

    End Sub

    Public Sub Write(aoWriter As System.Xml.XmlWriter)
        If aoWriter Is Nothing Then Throw New ArgumentNullException("aoWriter")

        aoWriter.WriteStartElement("Servers")
        aoWriter.WriteAttributeString("Version", "1")
        For Each loServer As ServerBase In Me
            loServer.Write(aoWriter)
        Next
        aoWriter.WriteEndElement()

    End Sub

    Public Function TryGetValue(asKey As String) As ServerBase
        ' Returns Nothing instead of throwing when the key is missing.
        If Contains(asKey) Then Return Me(asKey)
        Return Nothing
    End Function

#End Region 'Methods

End Class ' class_ServerCollection
