Imports System.Collections.ObjectModel
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.Properties
Imports System.Xml
Imports System.Xml.XPath
Imports System.Linq

''' <summary>
''' A collection of <see cref="TimeFilter" /> objects.
''' </summary>
Public NotInheritable Class TimeFilterCollection
    Inherits ObservableKeyedCollection(Of String, TimeFilter)

#Region "Constructors"

    Public Sub New()
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Determines if this collection contains a filter of the given name.
    ''' </summary>
    ''' <param name="asName">The name we are searching for.</param>
    ''' <returns>True if this collection contains a filter of the given name; otherwise
    ''' false.</returns>
    Public Function ContainsName(ByVal asName As String) As Boolean
        ' Names compare ordinally and ignore case, matching
        ' LocationFilterCollection.ContainsName.
        Return Me.Any(Function(item As TimeFilter) (String.Equals(item.Name.GetValue, asName, StringComparison.OrdinalIgnoreCase)))
    End Function

#End Region

#Region "Friend Methods"

    Friend Sub Read(ByVal aoXML As XPathNavigator, ByVal abCreateNewKey As Boolean)
        ' The collection is cleared first, so it holds only the filters in this XML. With no
        ' TimeFilter children it ends up empty.
        Me.Clear()

        For Each loTimeFilter As XPathNavigator In aoXML.Select("TimeFilter")
            Dim loTime As New TimeFilter
            loTime.Read(loTimeFilter, abCreateNewKey)
            Me.Add(loTime)
        Next
    End Sub

    Friend Sub Write(ByVal aoWriter As XmlWriter)
        aoWriter.WriteStartElement("TimeFilters")

        ' This collection Version is separate from each TimeFilter's own Version attribute,
        ' which is what Read checks.
        aoWriter.WriteAttributeString("Version", "1")
        For Each timeFilter As TimeFilter In Me
            timeFilter.Write(aoWriter)
        Next

        aoWriter.WriteEndElement()
    End Sub

    Friend Function Matches(ByVal aoComparison As TimeFilterCollection) As Boolean
        If aoComparison Is Nothing Then Return False

        ' Equal counts plus a match for each side in the other make the comparison independent
        ' of order.
        If Me.Count <> aoComparison.Count Then Return False

        For Each filter As TimeFilter In Me
            If aoComparison.None(Function(item As TimeFilter) (item.Matches(filter))) Then Return False
        Next

        For Each filter As TimeFilter In aoComparison
            If Me.None(Function(item As TimeFilter) (item.Matches(filter))) Then Return False
        Next

        Return True

    End Function

#End Region

End Class
