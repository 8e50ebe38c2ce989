' Report content view model that adds nothing to its base.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Xml.XPath
Imports System.Windows

Public NotInheritable Class AnalysisThermalProfileVM

    Inherits Norrilia.Reports.ContentVM





End Class
