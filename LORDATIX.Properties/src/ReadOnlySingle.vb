Imports LORDATIX.Units

''' <summary>Reads and writes to a single Single value but does not allow changes once it
''' has been set. The value can be read once it has been set. It can have an optional unit.</summary>
Public Class ReadOnlySingle
  Inherits ReadOnlyNumericProperty(Of Single)

  Public Sub New()
  End Sub

  ''' <summary>
  ''' With a unit, None is accepted only if the stored unit is None, and a failed conversion
  ''' throws ArithmeticException. Without a unit, only None is accepted.
  ''' </summary>
  Public Overloads Function GetValue(ByVal aiUnitID As eUnit) As Single
    If HasUnit Then
      If aiUnitID = eUnit.None Then
        If Unit.ID = eUnit.None Then
          Return InternalValue
        Else
          Throw New ArgumentException("None not allowed.", NameOf(aiUnitID))
        End If
      Else
        Dim lfValue As Single
        If UnitConversion.ConvertScalar(InternalValue, lfValue, Unit.ID, aiUnitID) Then
          Return lfValue
        Else
          Throw New ArithmeticException()
        End If
      End If
    ElseIf aiUnitID = eUnit.None Then
      Return InternalValue
    Else
      Throw New ArgumentException("Unit not allowed.", NameOf(aiUnitID))
    End If
  End Function

End Class
