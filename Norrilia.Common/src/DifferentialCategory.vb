' Wraps an integer-backed property as an eDifferentialCategory and turns each of its four named
' values into a localized label from Languages.Strings; any value not listed gives an empty
' string.
Imports LORDATIX.Properties

Public NotInheritable Class DifferentialCategory
    Inherits TGInt32

    Public Sub New(aiID As Integer, asName As String)
        MyBase.New(aiID, asName)
    End Sub

    Public Shadows Function GetValue() As eDifferentialCategory
        Return CType(MyBase.InternalValue, eDifferentialCategory)
    End Function

    ''' <summary>
    ''' Overrides the base ToString, so a call through an Object or base reference also returns the
    ''' localized label.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return DifferentialCategory.ToString(GetValue())
    End Function

    Public Overloads Shared Function ToString(Value As eDifferentialCategory) As String
        Select Case Value
            Case eDifferentialCategory.Low
                Return Languages.Strings.Low
            Case eDifferentialCategory.Moderate
                Return Languages.Strings.Moderate
            Case eDifferentialCategory.Severe
                Return Languages.Strings.Severe
            Case eDifferentialCategory.Undefined
                Return Languages.Strings.DifferentialUndefined
            Case Else
                Return String.Empty
        End Select
    End Function
End Class
