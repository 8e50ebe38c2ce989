' Holds no code of its own beyond the class declaration.
Imports System.Windows.Markup

Public NotInheritable Class PieChartV

End Class
