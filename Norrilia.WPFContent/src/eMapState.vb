''' <summary>
''' Names the states a map can report, starting with Undefined.
''' </summary>
Public Enum eMapState
    Undefined
    Success
    NoFilterMatches
    NothingSelected
    FilterOutdated
    EmptyProject
    Drawing
End Enum
