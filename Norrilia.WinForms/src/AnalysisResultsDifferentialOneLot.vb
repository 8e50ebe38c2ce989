''' <summary>
''' Shows one lot's differentials in a single grid. UpdateData builds a table from the
''' differentials, threshold categories and pricing, binds it with redraw suspended and sizes the
''' columns. ClearData unbinds the grid. The constructor sets the grid styles once, after the
''' components are created.
''' </summary>
Public Class AnalysisResultsDifferentialOneLot
    Implements IDataContainer
    ''' <param name="aoLotDifferentials">lot differentials for different pairs of grids</param>
    ''' <param name="aoDifferentialCategories">categories to aggregate differentials</param>
    Friend Sub UpdateData(ByVal aoLotDifferentials As Norrilia.Common.DifferentialResults, _
    ByVal aoDifferentialCategories As Norrilia.Common.SpecThresholdCollection, _
    ByVal aPricing As Common.SpecPricingCollection)

        Me.grdDifferentials.Redraw = False
        Me.grdDifferentials.DataSource = Norrilia.Reports.DifferentialReports.LotToTable(aoLotDifferentials, _
            aoDifferentialCategories, aPricing)
        Me.grdDifferentials.AutoSizeCols()
        Me.grdDifferentials.Redraw = True
    End Sub

    Public Sub ClearData() Implements IDataContainer.ClearData

        Me.grdDifferentials.DataSource = Nothing

    End Sub
    Public Sub New()

        Me.InitializeComponent()
        Me.grdDifferentials.InitializeStyles(False)

    End Sub
End Class
