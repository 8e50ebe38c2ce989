' Exposes an integer-backed property as an eDataSource value by casting the stored integer; it
' gives no label.
Imports LORDATIX.Properties
Imports Norrilia.Readers

Public NotInheritable Class Measurement
    Inherits TGInt32

    Public Sub New(aiID As Integer, asName As String)
        MyBase.New(aiID, asName)
    End Sub

    Public Shadows Function GetValue() As eDataSource
        Return CType(MyBase.InternalValue, eDataSource)
    End Function

End Class
