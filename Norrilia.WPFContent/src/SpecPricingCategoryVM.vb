' Wraps one pricing model item as an editable table row. Each setter stores its value and writes
' it through to the matching model field only when SetProperty reports a change, so assigning the
' current value leaves the model untouched. The constructor does not read the model. Whoever
' creates the row must assign its properties, and doing so also writes them back.
Imports Norrilia.Readers
Imports Norrilia.Common
Imports LORDATIX.UI.Win

Public NotInheritable Class SpecPricingCategoryVM
  Inherits ViewModelBase2

  Private mComparison As ListItem(Of eComparison)
  Public Property Comparison() As ListItem(Of eComparison)
    Get
      Return mComparison
    End Get
    Set(ByVal value As ListItem(Of eComparison))
      If SetProperty(mComparison, value, NameOf(Comparison)) Then
        Model.Comparison.SetValue(Comparison.Value)
      End If
    End Set
  End Property

  Private mThreshold As Single
  Public Property Threshold() As Single
    Get
      Return mThreshold
    End Get
    Set(ByVal value As Single)
      If SetProperty(mThreshold, value, NameOf(Threshold)) Then
        Model.Threshold.SetValue(value)
      End If
    End Set
  End Property

  Private mAdjustmentValue As Double
  Public Property AdjustmentValue() As Double
    Get
      Return mAdjustmentValue
    End Get
    Set(ByVal value As Double)
      If SetProperty(mAdjustmentValue, value, NameOf(AdjustmentValue)) Then
        ' The adjustment is stored in the model's BasePrice field.
        Model.BasePrice.SetValue(value)
      End If
    End Set
  End Property

  Private mAdjustmentIsLinear As Boolean
  Public Property AdjustmentIsLinear() As Boolean
    Get
      Return mAdjustmentIsLinear
    End Get
    Set(ByVal value As Boolean)
      If SetProperty(mAdjustmentIsLinear, value, NameOf(AdjustmentIsLinear)) Then
        Model.IsLinear.SetValue(value)
      End If
    End Set
  End Property

  Friend ReadOnly Property Model() As SpecPricing

#Region "Constructor"

  Public Sub New(aoModel As SpecPricing)
    ' A missing model is rejected at once, because every setter writes into it.
    If aoModel Is Nothing Then Throw New ArgumentNullException(NameOf(aoModel))

    _Model = aoModel

  End Sub

#End Region

End Class
