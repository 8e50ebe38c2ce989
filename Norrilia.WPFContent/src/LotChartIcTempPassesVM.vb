Imports Norrilia.Reports

''' <summary>
''' The data lot IC chart: the IC/temperature series and, when there is one, the pass-count series.
''' </summary>
Public NotInheritable Class LotChartIcTempPassesVM

    Public ReadOnly Property IcSeries As ChartCategorySeries
    Public ReadOnly Property PassesSeries As ChartCategorySeries

    Public ReadOnly Property HasPasses As Boolean
        Get
            Return PassesSeries IsNot Nothing
        End Get
    End Property

    Public Sub New(aoIcSeries As ChartCategorySeries, aoPassesSeries As ChartCategorySeries)
        IcSeries = aoIcSeries
        PassesSeries = aoPassesSeries
    End Sub

End Class
