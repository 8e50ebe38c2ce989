''' <summary>
''' Nests BeginUpdate/EndUpdate with a stack whose bottom True entry is never popped. Each
''' BeginUpdate pushes False and each EndUpdate pops one. Once the outermost EndUpdate leaves Ready
''' true, a pending Changed flag is cleared and ProcessChange runs once.
''' </summary>
Public MustInherit Class BatchController

  Private ReadOnly moReady As New Stack(Of Boolean)(New Boolean() {True})

  Protected Property Changed() As Boolean

  Public Property AllowNotifications() As Boolean = True

  Protected Property Ready As Boolean
    Get
      Return moReady.Peek()
    End Get
    Set(value As Boolean)
      If (value = True) Then
        If (moReady.Peek() = False) Then
          moReady.Pop()
        End If
      Else
        moReady.Push(False)
      End If
    End Set
  End Property

  Public Sub BeginUpdate()
    Ready = False
  End Sub

  Public Sub EndUpdate()
    Ready = True
    If (Ready AndAlso Changed) Then
      Changed = False
      ProcessChange()
    End If
  End Sub

  Protected MustOverride Sub ProcessChange()
End Class
