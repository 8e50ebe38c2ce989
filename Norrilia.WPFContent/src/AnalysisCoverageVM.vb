' Declares an empty, sealed content view model deriving from Reports.ContentVM.
Option Strict On
Option Explicit On

Public NotInheritable Class AnalysisCoverageVM
  Inherits Reports.ContentVM

End Class
