' Presents an integer-backed property as a FunctionType and labels it: Linear and Exponential get
' their own localized strings, Undefined shares the generic Undefined string, and other values get
' an empty string.
Imports LORDATIX.Properties

Public NotInheritable Class FunctionTypeProperty
    Inherits TGInt32

    Friend Sub New(aiID As Integer, asName As String)
        MyBase.New(aiID, asName)
    End Sub

    Public Shadows Function GetValue() As FunctionType
        Return CType(MyBase.InternalValue, FunctionType)
    End Function

    Public Overloads Function ToString() As String
        ' Resolves to the shared overload because GetValue returns a FunctionType.
        Return ToString(GetValue())
    End Function

    Public Overloads Shared Function ToString(Value As FunctionType) As String
        Select Case Value
            Case Common.FunctionType.Linear
                Return Languages.Strings.FunctionLinear
            Case Common.FunctionType.Exponential
                Return Languages.Strings.FunctionExponential
            Case Common.FunctionType.Undefined
                Return Languages.Strings.Undefined
            Case Else
                Return String.Empty
        End Select
    End Function
End Class
