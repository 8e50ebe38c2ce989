''' <summary>
''' Adds a pass count to the target view model. UpdateData on a compactor target first runs the base
''' target update, then stores the target's PassCount in Pass through the base Set helper.
''' </summary>
Public NotInheritable Class SpecTargetSinglePassVM
  Inherits SpecTargetVM

#Region "Properties"

  Private mPass As Integer
  Public Property Pass() As Integer
    Get
      Return mPass
    End Get
    Private Set(ByVal value As Integer)
      [Set](Of Integer)(mPass, value, NameOf(Pass))
    End Set
  End Property

#End Region

#Region "Constructors"

  Public Sub New()
  End Sub

#End Region

#Region "Methods"

  Public Overloads Sub UpdateData(ByVal aoTarget As Common.SpecTargetCompactor)
    UpdateData(CType(aoTarget, Common.SpecTarget))

    Pass = aoTarget.PassCount
  End Sub

#End Region

End Class
