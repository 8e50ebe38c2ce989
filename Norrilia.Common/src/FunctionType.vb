''' <summary>
''' Chooses Linear or Exponential; None shares Undefined's value 0, so the two compare equal.
''' </summary>
Public Enum FunctionType
  Undefined
  Linear
  Exponential
  None = Undefined
End Enum
