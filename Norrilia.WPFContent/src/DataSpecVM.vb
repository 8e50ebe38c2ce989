' Shows the overall and quality-control targets of a generic data spec. UpdateData loads the
' Overall section, using the two-argument form only for the TelvorixBigMeter source. It sets
' QCAllowed from whether the spec has a QC section and passes that section, or Nothing, to the QC
' view model.
Imports Norrilia.Reports

Public NotInheritable Class DataSpecVM
  Inherits ContentVM

  Public ReadOnly Property SpecTargetSingle As SpecTargetVM
  Public ReadOnly Property SpecTargetSingleQC As SpecTargetSingleQCVM


  Public Sub New()

    MyBase.New()

    Me._SpecTargetSingle = New SpecTargetVM()
    Me._SpecTargetSingleQC = New SpecTargetSingleQCVM()

  End Sub

  Public Sub UpdateData(ByVal aoTarget As Norrilia.Common.DataSpec)
    ' Only the TelvorixBigMeter source passes True as the second argument.
    If aoTarget.Key = Norrilia.Readers.eDataSource.TelvorixBigMeter Then
      Me.SpecTargetSingle.UpdateData(aoTarget.Overall, True)
    Else
      Me.SpecTargetSingle.UpdateData(aoTarget.Overall)
    End If

    ' Set before the QC update, so the flag already reflects this spec when the QC view model is
    ' refreshed.
    Me.QCAllowed = aoTarget.QualityControl IsNot Nothing
    If Me.QCAllowed Then
      Me.SpecTargetSingleQC.UpdateData(aoTarget.QualityControl)
    Else
      Me.SpecTargetSingleQC.UpdateData(Nothing)
    End If
  End Sub

  ''' <summary>
  ''' Only UpdateData can change this, through the private setter.
  ''' </summary>
  Public Property QCAllowed As Boolean
    Get
      Return Me.mQCAllowed
    End Get
    Private Set(ByVal Value As Boolean)
      ' Stores the value through the base class's SetProperty, passing the backing field and the
      ' property name.
      MyBase.SetProperty(Of Boolean)(Me.mQCAllowed, Value, "QCAllowed")
    End Set
  End Property


  Private mQCAllowed As Boolean

End Class
