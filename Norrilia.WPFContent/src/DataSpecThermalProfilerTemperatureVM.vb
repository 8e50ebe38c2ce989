' Wraps a DataSpecTemperature model for a view. The constructor builds view models for the overall
' and QC targets and three acceptance-and-pricing editors, for coverage, DRS and TSI. Each editor
' is tied to its own pair of model collections and set up to allow certain edits, and then the
' constructor calls Refresh. Refresh loads the model's current values into all five child view
' models.
Imports Norrilia.Reports

Public NotInheritable Class DataSpecThermalProfilerTemperatureVM
  Inherits ContentVM

  ''' <summary>
  ''' Set once in the constructor and never Nothing afterwards, because of the guard there.
  ''' </summary>
  Private Property Model As Norrilia.Common.DataSpecTemperature

  Public ReadOnly Property SpecTargetSingle As SpecTargetVM
  Public ReadOnly Property SpecTargetSingleQC As SpecTargetSingleQCVM

  Public ReadOnly Property TsiSpec As SpecAcceptanceAndPricingVM
  Public ReadOnly Property DrsSpec As SpecAcceptanceAndPricingVM
  Public ReadOnly Property CoverageSpec As SpecAcceptanceAndPricingVM

  Public Sub New(ByVal aoTarget As Norrilia.Common.DataSpecTemperature)
    MyBase.New()

    If aoTarget Is Nothing Then
      Throw New ArgumentNullException("aoTarget")
    End If

    Me.Model = aoTarget

    Me._SpecTargetSingle = New SpecTargetVM()
    Me._SpecTargetSingleQC = New SpecTargetSingleQCVM()


    ' Coverage and DRS let users add, remove, rename and recolor thresholds; TSI sets only its
    ' name, note, color lock and pricing options, leaving the other Acceptance flags at their
    ' defaults.
    Me._CoverageSpec = New SpecAcceptanceAndPricingVM(Me.Model.CoverageThresholds, Me.Model.CoveragePricing)
    Me.CoverageSpec.Acceptance.AllowAddRemove = True
    Me.CoverageSpec.Acceptance.CanEditThresholdInfo = True
    Me.CoverageSpec.Acceptance.CanEditColor = True
    Me.CoverageSpec.Acceptance.CanRename = True
    Me.CoverageSpec.Acceptance.IsNameVisible = True
    Me.CoverageSpec.Acceptance.Name = "Coverage  Specification"
    Me.CoverageSpec.ThresholdName = Languages.Strings.Coverage
    Me.CoverageSpec.Pricing.AllowAddRemove = True

    Me._DrsSpec = New SpecAcceptanceAndPricingVM(Me.Model.DifferentialThresholds, Me.Model.DifferentialPricing)
    Me.DrsSpec.Acceptance.AllowAddRemove = True
    Me.DrsSpec.Acceptance.CanEditThresholdInfo = True
    Me.DrsSpec.Acceptance.CanRename = True
    Me.DrsSpec.Acceptance.CanEditColor = True
    Me.DrsSpec.Acceptance.IsNameVisible = True
    Me.DrsSpec.ThresholdName = "DRS"
    Me.DrsSpec.Pricing.AllowAddRemove = True
    Me.DrsSpec.Pricing.AllowLinearAdjustment = True

    Me._TsiSpec = New SpecAcceptanceAndPricingVM(Me.Model.Semivariogram.TsiSpecification, Me.Model.Semivariogram.TsiPricing)
    Me.TsiSpec.Acceptance.Name = "TSI Specification"
    Me.TsiSpec.Acceptance.IsNoteVisible = True
    Me.TsiSpec.Acceptance.CanEditColor = False
    Me.TsiSpec.Acceptance.Note = Languages.Strings.TransverseSemivariogramCategoriesNote
    Me.TsiSpec.ThresholdName = Languages.Strings.ThermalSegregationIndex
    Me.TsiSpec.Pricing.AllowAddRemove = True
    Me.TsiSpec.Pricing.AllowLinearAdjustment = True

    ' Called last, because Refresh uses all five children and each must exist first.
    Me.Refresh()

  End Sub


  Public Overrides Sub Refresh()
    Me.SpecTargetSingle.UpdateData(Me.Model.Overall)
    Me.SpecTargetSingleQC.UpdateData(Me.Model.QualityControl)
    Me.CoverageSpec.Refresh
    Me.DrsSpec.Refresh
    Me.TsiSpec.Refresh
  End Sub

End Class
