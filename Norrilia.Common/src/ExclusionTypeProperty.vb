' Presents an integer-backed property as an ExclusionTypeValue and maps each of the six named
' exclusion types to its localized filter-review label, with an empty string for anything else.
Imports LORDATIX.Properties

Public NotInheritable Class ExclusionTypeProperty
    Inherits TGInt32

    Friend Sub New(aiID As Integer, asName As String)
        MyBase.New(aiID, asName)
    End Sub

    Public Shadows Function GetValue() As ExclusionTypeValue
        Return CType(MyBase.InternalValue, ExclusionTypeValue)
    End Function

    ''' <summary>
    ''' Declared Overloads rather than Overrides, so only calls made on an ExclusionTypeProperty
    ''' reference get the label.
    ''' </summary>
    Public Overloads Function ToString() As String
        ' The argument is typed ExclusionTypeValue, so this call resolves to the shared overload
        ' below, not back to itself.
        Return ToString(GetValue())
    End Function

    Public Overloads Shared Function ToString(Value As ExclusionTypeValue) As String
        Select Case Value
            Case Common.ExclusionTypeValue.Permanent
                Return Languages.Strings.FilterReviewExclusionTypePermanent
            Case Common.ExclusionTypeValue.SystemFailure
                Return Languages.Strings.FilterReviewExclusionTypeSystemFailure
            Case Common.ExclusionTypeValue.Taper
                Return Languages.Strings.FilterReviewExclusionTypeTaper
            Case Common.ExclusionTypeValue.Temporary
                Return Languages.Strings.FilterReviewExclusionTypeTemporary
            Case Common.ExclusionTypeValue.Undefined
                Return Languages.Strings.FilterReviewExclusionTypeUndefined
            Case Common.ExclusionTypeValue.Waived
                Return Languages.Strings.FilterReviewExclusionTypeWaived
            Case Else
                Return String.Empty
        End Select
    End Function
End Class
