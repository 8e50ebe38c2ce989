''' <summary>
''' An enumeration of available options settings in Norrilia.
''' </summary>
Public Enum eOption
  ''' <summary>
  ''' None is 0 and names no option. Real settings start at Metric, which is 1.
  ''' </summary>
  None
  Metric
  LCID
  LocationUnit
  MaxCacheSize
  DefaultProjectPath
End Enum
