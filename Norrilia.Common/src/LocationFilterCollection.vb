Imports System.Collections.ObjectModel
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.Properties
Imports System.Xml
Imports System.Xml.XPath
Imports System.Linq

''' <summary>
''' A collection of <see cref="LocationFilter" />.
''' </summary>
Public NotInheritable Class LocationFilterCollection
  Inherits ObservableKeyedCollection(Of String, LocationFilter)

#Region "Public Methods"

  ''' <summary>
  ''' Determines if this collection contains a filter of the given name
  ''' </summary>
  ''' <param name="asName"></param>
  ''' <returns></returns>
  Public Function ContainsName(ByVal asName As String) As Boolean
    ' Names compare ordinally and ignore case, so "North" and "north" count as the same name.
    Return Me.Any(Function(item As LocationFilter) (String.Equals(item.Name.GetValue, asName, StringComparison.OrdinalIgnoreCase)))
  End Function

#End Region

#Region "Friend Methods"

  Friend Sub Read(ByVal aoXML As XPathNavigator, ByVal abCreateNewKey As Boolean)
    ' The collection is cleared first, so it holds only the filters in this XML. With no
    ' LocationFilter children it ends up empty.
    Me.Clear()

    For Each loLocationFilter As XPathNavigator In aoXML.Select("LocationFilter")
      Dim loLocation As New LocationFilter
      loLocation.Read(loLocationFilter, abCreateNewKey)
      Me.Add(loLocation)
    Next
  End Sub

  Friend Sub Write(ByVal aoWriter As XmlWriter)
    aoWriter.WriteStartElement("LocationFilters")

    aoWriter.WriteAttributeString("Version", "1")
    For Each locationFilter As LocationFilter In Me
      locationFilter.Write(aoWriter)
    Next

    aoWriter.WriteEndElement()
  End Sub

  ''' <summary>
  ''' Gets the included location filter.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks>The current business logic states there can only be one included filter.
  ''' The rest must be excluded.</remarks>
  Public Function Inclusion() As LocationFilter
    ' Returns the first filter that is not an exclusion, or Nothing when the collection is empty
    ' or every filter is an exclusion.
    Return (From item As LocationFilter In Me
            Where item.IsExclusion.GetValue = False).FirstOrDefault
  End Function

  Public Function Exclusions() As IEnumerable(Of LocationFilter)
    Return From aoFilter As LocationFilter In Me Where aoFilter.IsExclusion.GetValue = True
  End Function

  Friend Function Matches(ByVal aoComparison As LocationFilterCollection) As Boolean
    If aoComparison Is Nothing Then Return False

    ' Equal counts plus a match for each side in the other make the comparison independent of
    ' order.
    If Me.Count <> aoComparison.Count Then Return False

    For Each filter As LocationFilter In Me
      If aoComparison.None(Function(item) item.Matches(filter)) Then Return False
    Next

    For Each filter As LocationFilter In aoComparison
      If Me.None(Function(item) item.Matches(filter)) Then Return False
    Next

    Return True

  End Function

#End Region

End Class
