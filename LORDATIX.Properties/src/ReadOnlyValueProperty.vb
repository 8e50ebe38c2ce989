''' <summary>
''' Holds one value that can be written only once: the InternalValue setter throws after the first
''' write and sets HasData, and GetValue and SetValue simply pass through to it.
''' </summary>
Public Class ReadOnlyValueProperty(Of T)

  Public Sub New()
  End Sub

  Protected Property HasData As Boolean
    Get
      Return Me.mHasData
    End Get
    Private Set(ByVal value As Boolean)
      Me.mHasData = value
    End Set
  End Property
  Private mHasData As Boolean

  Protected Property InternalValue As T
    Get
      Return Me.mInternalValue
    End Get
    Set(ByVal aoValue As T)
      If Me.HasData Then Throw New InvalidOperationException("Cannot write to property that already has data.")
      Me.mInternalValue = aoValue
      Me.HasData = True
    End Set
  End Property
  Private mInternalValue As T

  Public Function GetValue() As T
    Return Me.InternalValue
  End Function

  Public Sub SetValue(ByVal aoValue As T)
    Me.InternalValue = aoValue
  End Sub

  ''' <summary>
  ''' Compares using the stored value's Equals; an unwritten property compares its default value.
  ''' </summary>
  Public Function ValueMatches(ByVal aoComparison As ValueProperty(Of T)) As Boolean
    Return Me.InternalValue.Equals(aoComparison.GetValue)
  End Function

End Class
