' Declares an analysis view model that adds no members to ContentVM.
Imports Norrilia.Reports

Public NotInheritable Class AnalysisOverallVM
   Inherits ContentVM
End Class
