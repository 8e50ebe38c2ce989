' Gives typed access to an integer array property: each element is stored as an Integer and read
' or written as an eDataSource by casting.
Imports LORDATIX.Properties
Imports Norrilia.Readers

Public NotInheritable Class MeasurementArray
    Inherits TGInt32Array

    Public Sub New(aiID As Integer)
        Me.New(aiID, String.Empty)
    End Sub
    Friend Sub New(aiID As Integer, asName As String)
        MyBase.New(aiID, asName)
    End Sub

    Public Shadows Function GetValue(Index As Integer) As eDataSource
        Return CType(MyBase.GetValue(Index), eDataSource)
    End Function

    Public Shadows Sub SetValue(Value As eDataSource, Index As Integer)
        MyBase.SetValue(CType(Value, Integer), Index)
    End Sub

End Class
