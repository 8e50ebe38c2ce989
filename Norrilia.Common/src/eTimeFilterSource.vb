''' <summary>
''' Determines the type of Time filter used.
''' </summary>
Public Enum eTimeFilterSource
  ''' <summary>
  ''' None is 0, so an unset source means no time filter type.
  ''' </summary>
  None
  SpecificDate
  Range
  ExcludeDate
  ExcludeRange
End Enum
