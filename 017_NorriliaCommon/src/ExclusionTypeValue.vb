Public Enum ExclusionTypeValue
  ''' <summary>
  ''' Undefined is first, so it is the zero default value.
  ''' </summary>
  Undefined
  <Readers.EnumDescription("Permanent")> Permanent
  <Readers.EnumDescription("Temporary")> Temporary
  <Readers.EnumDescription("System Failure")> SystemFailure
  <Readers.EnumDescription("Taper")> Taper
  <Readers.EnumDescription("Waived")> Waived
End Enum
