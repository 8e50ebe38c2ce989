''' <summary>
''' Available price adjustment methods.
''' </summary>
Public Enum PriceAdjustmentType
  ''' <summary>
  ''' Numbering starts at 1, so the default value 0 matches no member, not even None.
  ''' </summary>
  None = 1
  FixedRate = 2
  Linear = 3
End Enum
