''' <summary>
''' Available cold edge filter methods.
''' </summary>
Public Enum eColdEdgeFilterMethod
  ''' <summary>
  ''' Undefined is 0, and Slope1 is the only method listed.
  ''' </summary>
  Undefined
  Slope1
  ' Other names for the same two states: no filtering, or the slope filter excluding cold edges.
  None = Undefined
  Off = Undefined
  Exclude = Slope1
  ExcludeAboveThreshold = Slope1
End Enum
