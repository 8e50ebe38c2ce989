''' <summary>
''' Operational state of the filter system.
''' </summary>
Public Enum ePassState As Byte
  ''' <summary>
  ''' One or more conditions failed.
  ''' </summary>
  Failed = 0

  ''' <summary>
  ''' Passed All condition tests.
  ''' </summary>
  PassedAll = 1

End Enum
