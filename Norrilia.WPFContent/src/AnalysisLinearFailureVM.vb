' Declares a sealed content view model with no members beyond those it inherits from ContentVM.
Imports Norrilia.Reports

Public NotInheritable Class AnalysisLinearFailureVM
	Inherits ContentVM
End Class
