''' <summary>
''' Available offset positions.
''' </summary>
Public Enum eOffsetPosition
  ''' <summary>
  ''' Each enum in this file starts with Undefined as 0, its default value.
  ''' </summary>
  Undefined
  Left
  Right
End Enum

''' <summary>
''' Available travel directions.
''' </summary>
Public Enum eTravelDirection
  Undefined
  NB
  SB
  EB
  WB
  ' Long names used by the AASHTO naming view.
  None = Undefined
  NorthBound = NB
  SouthBound = SB
  EastBound = EB
  WestBound = WB
End Enum

''' <summary>
''' Available differential categories.
''' </summary>
Public Enum eDifferentialCategory
  Undefined
  Low
  Moderate
  Severe
End Enum
