Imports LORDATIX.Units

''' <summary>Reads and writes to an array of values that are Single values, but does
''' not allow changes once it is set.</summary>
Public NotInheritable Class ReadOnlySingleArray
  Inherits ReadOnlyNumericArray(Of Single)

  Public Overloads Function GetValues(ByVal aiUnitID As eUnit) As Single()
    Dim loValues() As Single = MyBase.GetValues

    ' None returns the stored values unconverted. A failed conversion returns an empty array
    ' instead of throwing.
    If aiUnitID = eUnit.None OrElse UnitConversion.ConvertArray(loValues, Me.Unit.ID, _
        aiUnitID) Then
      Return loValues
    Else
      Return Array.Empty(Of Single)
    End If
  End Function

  Public Sub New()
  End Sub

End Class
