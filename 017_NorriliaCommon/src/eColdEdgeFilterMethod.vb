''' <summary>
''' Available cold edge filter methods.
''' </summary>
Public Enum eColdEdgeFilterMethod
  ''' <summary>
  ''' Undefined is 0, and Slope1 is the only method listed.
  ''' </summary>
  Undefined
  Slope1
End Enum
