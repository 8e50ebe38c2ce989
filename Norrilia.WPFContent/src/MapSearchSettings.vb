''' <summary>
''' What a map's data search starts from: the point picked on the map (in the project's display
''' coordinates), and whether and which group of spot tests is searched too.
''' </summary>
Public NotInheritable Class MapSearchSettings
    Public Property InitialNorthing As Double = Double.NaN
    Public Property InitialEasting As Double = Double.NaN
    Public Property IncludeSpotTests As Boolean
    Public Property SpotTestGroupKey As String = String.Empty
End Class
