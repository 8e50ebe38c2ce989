' Holds the results of a correlation as an intercept, a coefficient, an R-squared value, fitted
' values and named test statistics. Each property returns the instance created with the object, so
' code in this assembly fills these values in place rather than replacing them.
Imports LORDATIX
Imports LORDATIX.Properties

Public NotInheritable Class CorrelationResults

#Region " Declarations "

  Private _Intercept As New TGSingle
  Private _Coefficient As New TGSingle
  Private _RSquared As New TGSingle
  Private _FittedValues As New TGSingleArray
  ''' <summary>
  ''' Starts empty and is returned as is, so entries are added through TestStats under string keys
  ''' chosen by whoever fills the results.
  ''' </summary>
  Private _TestStats As Generic.IDictionary(Of String, Statistics) = New Generic.Dictionary(Of String, Statistics)

#End Region

#Region " Properties "

  Public ReadOnly Property Intercept As TGSingle
    Get
      Return (Me._Intercept)
    End Get
  End Property

  Public ReadOnly Property Coefficient As TGSingle
    Get
      Return (Me._Coefficient)
    End Get
  End Property

  Public ReadOnly Property RSquared As TGSingle
    Get
      Return (Me._RSquared)
    End Get
  End Property

  Public ReadOnly Property FittedValues As TGSingleArray
    Get
      Return (Me._FittedValues)
    End Get
  End Property

  Public ReadOnly Property TestStats As Generic.IDictionary(Of String, Statistics)
    Get
      Return (Me._TestStats)
    End Get
  End Property

#End Region

  ''' <summary>
  ''' Friend, so only code in this assembly creates results.
  ''' </summary>
  Friend Sub New()
  End Sub

End Class
