' Observable list of MachineProject items with lookups by category and by string key; each lookup
' scans the whole list.
Imports System.Collections.ObjectModel
Imports LORDATIX
Imports Norrilia.Readers


Public NotInheritable Class MachineProjectCollection
  Inherits ObservableCollection(Of MachineProject)


  Default Public ReadOnly Property ItemByCategory(ByVal aiCategory As eMachineCategory) As MachineProject
    Get
      ' Returns Nothing when no item has the category, and throws if two items share it.
      Return Me.SingleOrDefault(Function(item) item.Category = aiCategory)
    End Get
  End Property


  Public Shadows ReadOnly Property Item(ByVal asKey As String) As MachineProject
    Get
      Return Me.SingleOrDefault(Function(value) value.Key = asKey)
    End Get
  End Property


  Public Function Contains(ByVal aiKey As eMachineCategory) As Boolean
    ' Any returns True even for duplicate categories that would make ItemByCategory throw.
    Return Me.Any(Function(item) item.Category = aiKey)
  End Function


End Class
