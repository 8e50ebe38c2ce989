' A keyed, observable collection of OperationFilter items that adds case-insensitive lookup by
' name.
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.Properties

Public NotInheritable Class OperationFilterCollection
  Inherits ObservableKeyedCollection(Of String, OperationFilter)

  ''' <summary>
  ''' True when any item's Name equals asName, ignoring case.
  ''' </summary>
  Public Function ContainsName(ByVal asName As String) As Boolean
    Return Me.Any(Function(item As OperationFilter) As Boolean
                    Return String.Equals(item.Name.GetValue(), asName, StringComparison.OrdinalIgnoreCase)
                  End Function)
  End Function

  ''' <summary>
  ''' Scans the items in order and compares names with OrdinalIgnoreCase; returns the first match,
  ''' or Nothing.
  ''' </summary>
  Friend Default ReadOnly Property ItemByName(ByVal asName As String) As OperationFilter
    Get
      For Each item As OperationFilter In Me
        If String.Equals(item.Name.GetValue(), asName, StringComparison.OrdinalIgnoreCase) Then Return item
      Next item
      Return Nothing
    End Get
  End Property

End Class
