''' <summary>
''' A filter part that can tell whether its settings are complete and usable.
''' </summary>
Public Interface IFilterValid
  ReadOnly Property IsValid As Boolean
End Interface
