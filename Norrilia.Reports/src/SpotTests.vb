' SpotTests has a private constructor and only holds eColumnIndex, which numbers spot-test columns
' from Name as 0 and uses Unknown as -1.
Imports Norrilia.Common

Public NotInheritable Class SpotTests

    Private Sub New()
    End Sub

#Region "Types"

    Public Enum eColumnIndex
        Unknown = -1
        [Name] = 0
        TestDate
        Pass
        Latitude
        Longitude
        Type
        ''' <summary>
        ''' Counting up by one from Name, Value is 6 and StationOffset is 14.
        ''' </summary>
        [Value]
        AlignmentFile
        Alignment
        AlignmentLine
        StationFile
        StationAlignment
        StationRegion
        StationLocation
        StationOffset
    End Enum

#End Region

End Class
