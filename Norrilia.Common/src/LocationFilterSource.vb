' Presents an integer-backed property as an eLocationFilterSource and maps each of its five listed
' members to a localized label; values outside the list give an empty string.
Imports LORDATIX.Properties

Public NotInheritable Class LocationFilterSource
    Inherits TGInt32

    Friend Sub New(aiID As Integer, asName As String)
        MyBase.New(aiID, asName)
    End Sub

    Public Shadows Function GetValue() As eLocationFilterSource
        Return CType(MyBase.InternalValue, eLocationFilterSource)
    End Function

    ''' <summary>
    ''' Declared Overloads, so calls through a base or Object reference skip this label; the inner
    ''' call binds to the shared overload by its argument type.
    ''' </summary>
    Public Overloads Function ToString() As String
        Return ToString(GetValue())
    End Function

    Public Overloads Shared Function ToString(Value As eLocationFilterSource) As String
        Select Case Value
            Case Common.eLocationFilterSource.AlignmentDrawingCopy
                Return Languages.Strings.LocationFilterSourceAlignmentDrawingCopy
            Case Common.eLocationFilterSource.AlignmentDrawingPortion
                Return Languages.Strings.LocationFilterSourceAlignmentDrawingPortion
            Case Common.eLocationFilterSource.Custom
                Return Languages.Strings.LocationFilterSourceCustom
            Case Common.eLocationFilterSource.None
                Return Languages.Strings.LocationFilterSourceNone
            Case Common.eLocationFilterSource.Offset
                Return Languages.Strings.LocationFilterSourceOffset
            Case Else
                Return String.Empty
        End Select
    End Function
End Class
