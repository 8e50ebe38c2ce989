''' <summary>
''' Declares a sealed view class that adds no members or behavior.
''' </summary>
Public NotInheritable Class SearchResultHeatLossV

End Class
