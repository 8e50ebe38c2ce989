' Coordinates an acceptance-threshold editor and a pricing editor, each built over its own model
' collection, and drives one chart from both. The constructor wraps each model in its view model,
' runs Refresh, and then subscribes to collection and property changes so that any later edit
' redraws the chart. Refresh raises IsUpdating while both editors rebuild their rows. The change
' events they fire meanwhile are ignored, and the chart is drawn once at the end. ThresholdName
' supplies one caption to both editors and to the chart's x axis.
Imports GalaSoft.MvvmLight
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports Norrilia.Common
Imports LORDATIX.Units

Public NotInheritable Class SpecAcceptanceAndPricingVM

#Region "Properties"

  Private _ThresholdName As String = ""

  Public Property ThresholdName() As String
    Get
      Return _ThresholdName
    End Get
    Friend Set(ByVal value As String)
      If _ThresholdName = value Then
        Exit Property
      End If
      _ThresholdName = value

      ' ThresholdName already returns the new value here. With no unit set, the caption is the
      ' bare name; otherwise the unit text is appended in brackets, so a name N becomes "N
      ' (unit)".
      Dim mpCaption = If(AcceptanceModel.ThresholdUnit = eUnit.NotSet, value, String.Format("{0} ({1})", ThresholdName, UnitConversion.Units(AcceptanceModel.ThresholdUnit)))

      Acceptance.ThresholdCaption = mpCaption
      Pricing.ThresholdCaption = mpCaption

      ChartVM.XAxisTitle = mpCaption
    End Set
  End Property

  Private Property IsUpdating As Boolean

  Private _Acceptance As SpecThresholdsVM
  Public ReadOnly Property Acceptance() As SpecThresholdsVM
    Get
      Return _Acceptance
    End Get
  End Property
  Private ReadOnly Property AcceptanceModel() As SpecThresholdCollection

  Private _Pricing As SpecPricingVM
  Public ReadOnly Property Pricing() As SpecPricingVM
    Get
      Return _Pricing
    End Get
  End Property

  Private _ChartVM As Reports.AcceptanceAndPricingChartVM
  Public ReadOnly Property ChartVM() As Reports.AcceptanceAndPricingChartVM
    Get
      Return _ChartVM
    End Get
  End Property

  Private ReadOnly Property PricingModel() As SpecPricingCollection

#End Region

#Region "Constructor"

  Public Sub New(aAcceptanceM As SpecThresholdCollection, aPricingModel As SpecPricingCollection)
    _AcceptanceModel = aAcceptanceM
    _PricingModel = aPricingModel

    _Acceptance = New SpecThresholdsVM(aAcceptanceM)
    _Pricing = New SpecPricingVM(aPricingModel)
    _ChartVM = New Reports.AcceptanceAndPricingChartVM(0, 100)

    'set the default pricing adjustment min and max
    ChartVM.YAxisMin = -50.0
    ChartVM.YAxisMax = 50.0


    ' Refresh must run before the titles are read, because it is what sets the pricing adjustment
    ' caption.
    Refresh()

    ChartVM.XAxisTitle = Pricing.ThresholdCaption
    ChartVM.YAxisTitle = Pricing.AdjustmentValueCaption

    AddHandler Acceptance.Categories.CollectionChanged, AddressOf CategoriesChangedHandler
    AddHandler Pricing.Categories.CollectionChanged, AddressOf CategoriesChangedHandler
    AddHandler AcceptanceModel.PropertyChanged, AddressOf PropertyChangedHandler
    AddHandler PricingModel.PropertyChanged, AddressOf PropertyChangedHandler
  End Sub

#End Region

#Region "Methods"

  Private Sub CategoriesChangedHandler(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
    ' Events raised while Refresh rebuilds the editors are skipped, since Refresh draws the chart
    ' itself at the end.
    If IsUpdating Then
      Exit Sub
    End If
    RefreshChart()
  End Sub

  Private Sub PropertyChangedHandler(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
    If IsUpdating Then
      Exit Sub
    End If
    RefreshChart()
  End Sub

  Friend Sub Refresh()
    IsUpdating = True
    Acceptance.Refresh()
    Pricing.Refresh()
    RefreshChart()
    IsUpdating = False
  End Sub

  ''' <summary>
  ''' Draws from the model collections, not from the editor rows, and only when at least one editor
  ''' is enabled. With both disabled, the chart is hidden and not drawn.
  ''' </summary>
  Private Sub RefreshChart()
    If Acceptance.IsEnabled OrElse Pricing.IsEnabled Then
      ChartVM.DrawChart(AcceptanceModel, PricingModel)
      ChartVM.Visibility = Windows.Visibility.Visible
    Else
      ChartVM.Visibility = Windows.Visibility.Collapsed
    End If
  End Sub

#End Region

End Class
