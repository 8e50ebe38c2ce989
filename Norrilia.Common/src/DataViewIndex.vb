''' <summary>
''' Selects one of three data views; All is the first member, so it has the value 0 and is the
''' default.
''' </summary>
Public Enum DataViewIndex
  All
  Filtered
  LocationTime
End Enum
