''' <summary>
''' Columns that are available in the Filter settings grid.
''' </summary>
Public Enum eFilterTableColumn
  ''' <summary>
  ''' Values 0 to 4 follow declaration order, so inserting or reordering members renumbers later
  ''' columns.
  ''' </summary>
  Enabled
  Variable
  Comparison
  Value
  Unit
End Enum
