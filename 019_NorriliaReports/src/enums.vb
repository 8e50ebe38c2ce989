''' <summary>
''' Members are column positions 0, 1, 2; reordering moves columns.
''' </summary>
Public Enum eSavedResultsColumnIndex

	Key
	Name
	Timestamp

End Enum

Public Enum eQualityControlChart

	None
	Temperature
	Speed
	Segregation
	Differential

End Enum
