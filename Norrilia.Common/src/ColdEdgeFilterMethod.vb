' Wraps an integer-backed property so it reads as an eColdEdgeFilterMethod and gives a label: Off
' gives "Off", Slope1 gives "On", and any other value gives an empty string.
Imports LORDATIX.Properties

Public NotInheritable Class ColdEdgeFilterMethod
    Inherits TGInt32

    Friend Sub New(aiID As Integer, asName As String)
        MyBase.New(aiID, asName)
    End Sub

    Public Shadows Function GetValue() As eColdEdgeFilterMethod
        Return CType(MyBase.InternalValue, eColdEdgeFilterMethod)
    End Function

    ''' <summary>
    ''' Declared Overloads, not Overrides, so a call through a base or Object reference does not
    ''' reach this label.
    ''' </summary>
    Public Overloads Function ToString() As String
        Return ColdEdgeFilterMethod.ToString(GetValue())
    End Function

    Public Overloads Shared Function ToString(Value As eColdEdgeFilterMethod) As String
        Select Case Value
            Case eColdEdgeFilterMethod.Off
                Return "Off"
            Case eColdEdgeFilterMethod.Slope1
                Return "On"
            Case Else
                Return String.Empty
        End Select
    End Function
End Class
