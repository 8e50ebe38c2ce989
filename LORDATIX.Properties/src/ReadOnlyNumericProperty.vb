' Wraps a write-once value with an optional unit, which is recorded only by the SetValue overload
' here.
Imports LORDATIX.Units

Public Class ReadOnlyNumericProperty(Of T As IEquatable(Of T))
  Inherits ReadOnlyValueProperty(Of T)

  Public Sub New()
  End Sub

  Public Property Unit As Unit
    Get
      Return mUnit
    End Get
    Private Set(ByVal value As Unit)
      mUnit = value
    End Set
  End Property
  Private mUnit As Unit

  Public Property HasUnit As Boolean
    Get
      Return mHasUnit
    End Get
    Private Set(ByVal value As Boolean)
      mHasUnit = value
    End Set
  End Property
  Private mHasUnit As Boolean

  Public Overloads Sub SetValue(ByVal aoValue As T, ByVal aiUnit As eUnit)
    ' Writing through InternalValue throws on a second write before any unit is set; eUnit 0
    ' leaves HasUnit False.
    MyBase.InternalValue = aoValue
    If aiUnit Then
      Me.Unit = UnitConversion.Units(aiUnit)
      Me.HasUnit = True
    End If
  End Sub

End Class
