''' <summary>
''' Result of attempting to open a project.
''' </summary>
Public Enum OpenProjectResult
  ''' <summary>
  ''' Undefined is 0, the default, so a result never assigned reads as Undefined, not Success.
  ''' </summary>
  Undefined
  Success
  EarlierVersion
  NewerVersion
  DiskFull
End Enum
