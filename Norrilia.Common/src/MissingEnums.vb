''' <summary>Index of a boundary point in a location filter's definition arrays.</summary>
Public Enum eBoundaryPoint
  Start = 0
  [Stop] = 1
End Enum

''' <summary>Design (data lot) index of a data filter; None when no single design is selected.</summary>
Public Enum eDesignName
  None = 0
End Enum

''' <summary>How a location filter excludes data (see LocationFilter.ExclusionType); the default excludes machine data points.</summary>
Public Enum eExclusionType
  ExcludeMachineDataPoint = 0
  ExcludeFilterPortion = 1
End Enum
