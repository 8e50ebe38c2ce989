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
  ''' <summary>
  ''' The file holds no project data this version can read (an old format or not a project).
  ''' </summary>
  VeryOldVersion
  ' Names the WinForms home view uses.
  ErrorNone = Success
  ErrorDiskFull = DiskFull
  OldVersion = EarlierVersion
End Enum
