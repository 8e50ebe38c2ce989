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

	' Names the callers use for the same charts: QualityControlCharts (e...) and Norrilia.WPFContent QCSublotsVM.
	eTemperature = Temperature
	eSpeed = Speed
	eSemivariogram = Segregation
	TSI = Segregation
	eDifferential = Differential
	DifferentialSegregation = Differential

End Enum
