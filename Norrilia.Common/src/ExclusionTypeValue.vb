''' <summary>
''' Lists the kinds of exclusion, each tagged with an EnumDescription text. Permanent through Waived
''' take the implicit values 1 to 5, while Machine through Contaminant are fixed at 100 to 104.
''' </summary>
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
    <Readers.EnumDescription("Machine")> Machine = 100
    <Readers.EnumDescription("Task")> Task = 101
    <Readers.EnumDescription("Product")> Product = 102
    <Readers.EnumDescription("Fertilizer")> Fertilizer = 103
    <Readers.EnumDescription("Contaminant")> Contaminant = 104
End Enum
