''' <summary>
''' Source of the Location filter.
''' </summary>
Public Enum eLocationFilterSource
  ''' <summary>
  ''' None is 0, so a filter whose source was never set has no location source.
  ''' </summary>
  None
  Custom
  AlignmentDrawingCopy
  AlignmentDrawingPortion
  Offset
    GagePoints = 100
    CustomPoints = 101
    PavementBoundariesCustomPoints = 102
End Enum
