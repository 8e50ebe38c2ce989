' Holds the data for one spot test marker on a map: its key, position, tooltip text, brushes and
' shape.
Imports Norrilia.Common
Imports System.Windows.Media
Imports Telerik.Windows.Controls.Map

Public NotInheritable Class SpotTestMapVM

    Public Property Key As String

    Public Property Location As Location

    Public Property Tooltip As String

    Public Property FillBrush As Brush

    Public Property OutlineBrush As Brush

    Public Property Shape As SpotTestShape

End Class
