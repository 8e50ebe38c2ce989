' Builds per-filter-group summary tables and pie-chart data from machine analysis results, in two
' parallel families: one reads each result's Differentials category (DRS) and the other its
' TransverseSemivariogram TSI category. Every function keeps only analyses whose source filter
' group is in the given collection and whose group folder ID equals a fixed key, then walks each
' sublot's paver-coverage thermal-profile-index results. The report functions build one
' FilterGroupSpecStats per group, append a "Total" row computed from those rows, and copy
' everything into a DataTable whose columns follow the threshold order. The chart functions
' instead return one pie series per group, with one percentage point per threshold. No state is
' kept between calls; each function works only from its arguments.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports LORDATIX.Common
Imports LORDATIX.UI.Win
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Readers

''' <summary>
''' Holds only shared functions, so callers pass every input on each call and nothing is cached
''' between reports.
''' </summary>
Public NotInheritable Class LiftReports

  ''' <summary>
  ''' Returns one DataTable row per matching filter group, followed by a final Total row. Threshold
  ''' i in aoSpec drives the columns Count{i} and Percent{i}, and the four price columns exist only
  ''' when pricing is enabled.
  ''' </summary>
  Public Shared Function CreateDrsReport(aoFilterGroups As KeyedCollection(Of String, FilterGroup),
          aoAnalyses As IReadOnlyCollection(Of MachineAnalysis),
          aoSpec As SpecThresholdCollection,
          aoPricing As SpecPricingCollection,
          aoDisplayUnits As UnitInformation) As DataTable

    Dim rsi = New RegionInfo(CultureInfo.CurrentCulture.Name)
    ' The pricing flag is read once and gates both the accumulation of price adjustments and the
    ' creation of the price columns, so the rows and the columns always agree.
    Dim enablePricing As Boolean = aoPricing.IsEnabled.GetValue()
    Dim maxPricePerLength As Double
    Dim baseLengthUnit =
          aoDisplayUnits.LocationUnit

    If enablePricing Then
      ' The highest base price among the pricing entries; the same value is passed to
      ' CalculateAdjustments for each group row and for the total.
      maxPricePerLength = aoPricing.Max(Function(item) item.BasePrice.GetValue())
    End If

    Dim targetMetric As eUnit
    Dim lengthHeader As String
    Dim pricePerHeader As String

    ' A metric display unit makes lengths report in kilometers, and any other unit makes them
    ' report in miles; the headers are labelled to match, using the currency symbol of the current
    ' culture's region.
    If UnitConversion.Units(baseLengthUnit).Metric Then
      targetMetric = eUnit.KILOMETERS
      lengthHeader = "Lane kilometers"
      pricePerHeader = String.Format("Adjustment per lane km ({0})", rsi.CurrencySymbol)
    Else
      targetMetric = eUnit.MILES
      lengthHeader = "Lane miles"
      pricePerHeader = String.Format("Adjustment per lane mile ({0})", rsi.CurrencySymbol)
    End If

    Dim stats As List(Of FilterGroupSpecStats) = New List(Of FilterGroupSpecStats)(aoAnalyses.Count)
    ' Analyses whose SourceFilterGroupKey is not in the collection are filtered out first, so the
    ' keyed lookup on the next line always finds its group.
    For Each lobjA As MachineAnalysis In aoAnalyses.Where(Function(item) aoFilterGroups.Contains(item.SourceFilterGroupKey))
      Dim lobjFG As FilterGroup = aoFilterGroups(lobjA.SourceFilterGroupKey)
      ' Only groups in the folder with this fixed ID produce a row; all other groups are skipped
      ' and are also left out of the Total row.
      If lobjFG.FolderID.GetValue() = "1649ECBF6950445BB3F1F50C257E270C" Then
        Dim row = New FilterGroupSpecStats(aoSpec.Count)
        row.Name = lobjFG.Name

        For Each lobjSub In lobjA.Sublots.Values
          Dim rdaReader As AnalysisResultsCollection = Nothing
          ' Sublots without a paver-coverage thermal-profile-index analysis contribute nothing to
          ' counts, length or price.
          If lobjSub.TryGetAnalysis(eCoverageType.PaverCoverage, eDataSource.ThermalProfileIndex, rdaReader) Then
            ' SublotCount counts only results that have a non-empty category key, whereas length
            ' and price below sum every result that has Differentials, categorised or not. The
            ' percentages are therefore shares of the categorised results only.
            row.SublotCount += CInt((From itm In rdaReader Where itm.Differentials IsNot Nothing AndAlso itm.Differentials.CategoryKey.Length > 0).LongCount)

            row.SublotLength += (From item In rdaReader Where item.Differentials IsNot Nothing
                                 Select item.Differentials.Length.GetValue(baseLengthUnit)).Sum

            ' Index i follows the order of aoSpec, and the same index later names the Count{i} and
            ' Percent{i} columns.
            For i = 0 To aoSpec.Count - 1
              Dim rs = aoSpec(i)
              ' When Differentials is Nothing, the null-conditional comparison yields Nothing,
              ' which Where treats as false, so such results are not counted for any threshold.
              row.CategoryCounts(i) += CInt((From itm In rdaReader Where itm.Differentials?.CategoryKey.GetValue() = rs.Key).LongCount)
            Next

            If enablePricing Then
              row.PriceAdjustment += (From item In rdaReader Where item.Differentials IsNot Nothing
                                      Select item.Differentials.PriceAdjustment).Sum
            End If
          End If
        Next

        ' For example, 3 of 12 categorised results gives CSng(100.0 * (3 / 12)) = 25.0. VB's / on
        ' two Integers returns a Double, so nothing is truncated. A zero count gives 0 instead of
        ' dividing by zero.
        For i = 0 To aoSpec.Count - 1
          If row.SublotCount = 0 Then
            row.CategoryPercents(i) = 0.0F
          Else
            row.CategoryPercents(i) = CSng(100.0 * (row.CategoryCounts(i) / row.SublotCount))
          End If
        Next

        Dim calcPct As Single
        ' Converts the summed length from the display location unit to kilometers or miles. If the
        ' conversion fails, both lengths are set to 0. SublotLength and PricingLaneLength receive
        ' the same converted value.
        If UnitConversion.ConvertScalar(row.SublotLength, calcPct, baseLengthUnit, targetMetric) Then
          row.SublotLength = calcPct
          row.PricingLaneLength = calcPct
        Else
          row.SublotLength = 0
          row.PricingLaneLength = 0
        End If

        If enablePricing Then
          ' Runs only after the lengths have been converted, so it sees the row's final lane
          ' length in the reported unit.
          row.CalculateAdjustments(maxPricePerLength)
        End If

        stats.Add(row)
      End If
    Next

    'Totals row
    Dim totalRow As FilterGroupSpecStats = New FilterGroupSpecStats(aoSpec.Count) With {.Name = "Total"}
    ' The totals add up values that are already converted, so the total length is also in
    ' kilometers or miles. The percentages are recomputed from the summed counts rather than
    ' averaged. For example, 1 of 2 in one group and 9 of 10 in another gives 10 / 12 = 83.3, not
    ' 70.
    totalRow.SublotCount = (From item In stats Select item.SublotCount).Sum
    totalRow.SublotLength = (From item In stats Select item.SublotLength).Sum
    totalRow.PricingLaneLength = totalRow.SublotLength

    For i = 0 To aoSpec.Count - 1
      totalRow.CategoryCounts(i) = (From item In stats Select item.CategoryCounts(i)).Sum

      If totalRow.SublotCount = 0 Then
        totalRow.CategoryPercents(i) = 0.0F
      Else
        totalRow.CategoryPercents(i) = CSng(100.0 * (totalRow.CategoryCounts(i) / totalRow.SublotCount))
      End If
    Next

    If enablePricing Then
      ' The total adjustment is the sum of the group adjustments, and CalculateAdjustments is then
      ' applied to the totals with the same maximum price.
      totalRow.PriceAdjustment = (From itm In stats Select itm.PriceAdjustment).Sum
      totalRow.CalculateAdjustments(maxPricePerLength)
    End If

    stats.Add(totalRow)

    'Create report
    Dim table = New DataTable() With {.Locale = CultureInfo.CurrentCulture}
    ' The column names (Name, Count{i}, Percent{i}, LotLength and the price names) are the keys
    ' used when the rows are filled. Captions carry the display text, and the "format" extended
    ' property stores a format string for consumers: f1 for one decimal place, c for currency.
    table.Columns.Add("Name", GetType(String)).Caption = Strings.FilterGroupName
    For i = 0 To aoSpec.Count - 1
      table.Columns.Add(String.Format("Count{0}", i), GetType(Integer)).Caption = aoSpec(i).Name.GetValue()
    Next

    For i = 0 To aoSpec.Count - 1
      Dim pctCol = table.Columns.Add(String.Format("Percent{0}", i), GetType(Single))
      pctCol.Caption = aoSpec(i).Name.GetValue() & " (%)"
      pctCol.ExtendedProperties.Add("format", "f1")
    Next

    Dim lenCol = table.Columns.Add("LotLength", GetType(Single))
    lenCol.Caption = lengthHeader
    lenCol.ExtendedProperties.Add("format", "f1")

    If enablePricing Then
      Dim rptSPLCol = table.Columns.Add("PriceAdjustmentPerLength", GetType(Single))
      rptSPLCol.Caption = pricePerHeader
      rptSPLCol.ExtendedProperties.Add("format", "c")

      Dim rptSACol = table.Columns.Add("PriceAdjustment", GetType(Single))
      rptSACol.Caption = String.Format("Adjustment ({0})", rsi.CurrencySymbol)
      rptSACol.ExtendedProperties.Add("format", "c")

      Dim rptSMCol = table.Columns.Add("MaxPossibleAdjustment", GetType(Single))
      rptSMCol.Caption = String.Format("Max possible ({0})", rsi.CurrencySymbol)
      rptSMCol.ExtendedProperties.Add("format", "c")

      Dim rptSPACol = table.Columns.Add("PercentAdjustment", GetType(Single))
      rptSPACol.Caption = "Percent achieved (%)"
      rptSPACol.ExtendedProperties.Add("format", "f1")
    End If

    ' This is only a capacity hint. The number of rows actually added can be smaller after
    ' filtering, plus one for the total.
    table.MinimumCapacity = aoAnalyses.Count

    ' The stats list holds the group rows in analysis order, with the Total row last, and table
    ' rows are added in that same order.
    For Each summaryRow As FilterGroupSpecStats In stats
      Dim row As DataRow = table.NewRow()
      row("Name") = summaryRow.Name

      For i = 0 To aoSpec.Count - 1
        row(String.Format("Count{0}", i)) = summaryRow.CategoryCounts(i)
        row(String.Format("Percent{0}", i)) = summaryRow.CategoryPercents(i)
        row("LotLength") = summaryRow.SublotLength
        If enablePricing Then
          row("PriceAdjustment") = summaryRow.PriceAdjustment
          row("PriceAdjustmentPerLength") = summaryRow.PriceAdjustmentPerLength
          row("MaxPossibleAdjustment") = summaryRow.MaxPriceAdjustmentPossible
          row("PercentAdjustment") = summaryRow.PercentOfMaxAdjustment
        End If
      Next

      table.Rows.Add(row)
    Next

    Return table
  End Function

  ''' <summary>
  ''' Returns one pie series per matching filter group, named after the group, with one point per
  ''' threshold in aoSpec order, coloured from that threshold.
  ''' </summary>
  Public Shared Function CreateDrsChartData(aoFilterGroups As KeyedCollection(Of String, FilterGroup),
          aoAnalyses As IReadOnlyCollection(Of MachineAnalysis),
          aoSpec As SpecThresholdCollection) As IReadOnlyCollection(Of ChartPieSeries)

    Dim series As List(Of ChartPieSeries) =
          New List(Of ChartPieSeries)(aoAnalyses.Count)

    ' With no thresholds there would be no points, so an empty list is returned before any
    ' analysis is read.
    If aoSpec.Count = 0 Then
      Return series
    End If

    For Each lobjA As MachineAnalysis In aoAnalyses.Where(Function(item) aoFilterGroups.Contains(item.SourceFilterGroupKey))
      Dim lobjFG As FilterGroup = aoFilterGroups(lobjA.SourceFilterGroupKey)
      If lobjFG.FolderID.GetValue() = "1649ECBF6950445BB3F1F50C257E270C" Then
        Dim points As List(Of ChartPiePoint) =
              New List(Of ChartPiePoint)(aoSpec.Count)
        ' For each threshold, every sublot's results are scanned again, so the work grows with the
        ' number of thresholds times the number of results.
        For Each rs In aoSpec
          Dim categoryCount As Integer = 0
          Dim totalCount As Integer = 0
          For Each lobjSub In lobjA.Sublots.Values
            Dim rdaReader As AnalysisResultsCollection = Nothing
            If lobjSub.TryGetAnalysis(eCoverageType.PaverCoverage, eDataSource.ThermalProfileIndex, rdaReader) Then
              For Each lobjR In rdaReader
                ' Only results with a non-empty category key count toward totalCount, which is the
                ' same denominator the DRS report uses for SublotCount.
                If lobjR.Differentials IsNot Nothing AndAlso
                      lobjR.Differentials.CategoryKey.Length > 0 Then
                  totalCount += 1
                  If lobjR.Differentials.CategoryKey.GetValue() = rs.Key Then
                    categoryCount += 1
                  End If
                End If
              Next
            End If
          Next
          ' Each point holds the percentage of categorised results that carry this threshold's
          ' key, or 0 when there are none. For example, 5 of 20 gives 25. The points add up to 100
          ' only when every category key matches some threshold.
          Dim powerSect = New ChartPiePoint(rs.Name.GetValue(), If(totalCount = 0, 0, 100 * categoryCount / totalCount), rs.Color.GetValue().ToMediaColor())
          points.Add(powerSect)
        Next
        Dim powerSummaryP As ChartPieSeries = New ChartPieSeries(lobjFG.Name, points)
        series.Add(powerSummaryP)
      End If
    Next

    Return series
  End Function

  ''' <summary>
  ''' Follows the same steps and table layout as CreateDrsReport, but reads TransverseSemivariogram
  ''' and its TsiCategoryKey. It computes the price figures inline instead of calling
  ''' CalculateAdjustments, and it does not set PricingLaneLength.
  ''' </summary>
  Public Shared Function CreateTsiReport(aoFilterGroups As KeyedCollection(Of String, FilterGroup),
          aoAnalyses As IReadOnlyCollection(Of MachineAnalysis),
          aoSpec As SpecThresholdCollection,
          aoPricing As SpecPricingCollection,
          aoDisplayUnits As UnitInformation) As DataTable
    Dim rsi = New RegionInfo(CultureInfo.CurrentCulture.Name)
    Dim enablePricing As Boolean = aoPricing.IsEnabled.GetValue()
    Dim maxPricePerLength As Double
    If enablePricing Then
      maxPricePerLength = aoPricing.Max(Function(item) item.BasePrice.GetValue())
    End If

    Dim baseLengthUnit As eUnit = aoDisplayUnits.LocationUnit

    Dim targetMetric As eUnit
    Dim lengthHeader As String
    Dim pricePerHeader As String
    If UnitConversion.Units(baseLengthUnit).Metric Then
      targetMetric = eUnit.KILOMETERS
      lengthHeader = "Lane kilometers"
      pricePerHeader = String.Format("Adjustment per lane km ({0})", rsi.CurrencySymbol)
    Else
      targetMetric = eUnit.MILES
      lengthHeader = "Lane miles"
      pricePerHeader = String.Format("Adjustment per lane mile ({0})", rsi.CurrencySymbol)
    End If

    Dim stats As List(Of FilterGroupSpecStats) = New List(Of FilterGroupSpecStats)(aoAnalyses.Count)
    For Each lobjA As MachineAnalysis In aoAnalyses.Where(Function(item) aoFilterGroups.Contains(item.SourceFilterGroupKey))
      Dim lobjFG As FilterGroup = aoFilterGroups(lobjA.SourceFilterGroupKey)
      If lobjFG.FolderID.GetValue() = "1649ECBF6950445BB3F1F50C257E270C" Then
        Dim row = New FilterGroupSpecStats(aoSpec.Count)
        row.Name = lobjFG.Name

        For Each lobjSub In lobjA.Sublots.Values
          Dim rdaReader As AnalysisResultsCollection = Nothing
          If lobjSub.TryGetAnalysis(eCoverageType.PaverCoverage, eDataSource.ThermalProfileIndex, rdaReader) Then
            ' SublotCount counts only results with a non-empty TsiCategoryKey, while length and
            ' price sum every result that has a TransverseSemivariogram.
            row.SublotCount += CInt((From itm In rdaReader Where itm.TransverseSemivariogram IsNot Nothing AndAlso itm.TransverseSemivariogram.TsiCategoryKey.Length > 0).LongCount)

            row.SublotLength += (From item In rdaReader Where item.TransverseSemivariogram IsNot Nothing
                                 Select item.TransverseSemivariogram.Length.GetValue(baseLengthUnit)).Sum

            For i = 0 To aoSpec.Count - 1
              Dim rs = aoSpec(i)
              ' A result with no TransverseSemivariogram produces a Nothing comparison, which
              ' Where treats as false, so it matches no threshold.
              row.CategoryCounts(i) += CInt((From itm In rdaReader Where itm.TransverseSemivariogram?.TsiCategoryKey.GetValue() = rs.Key).LongCount)
            Next

            If enablePricing Then
              row.PriceAdjustment += (From item In rdaReader Where item.TransverseSemivariogram IsNot Nothing
                                      Select item.TransverseSemivariogram.PriceAdjustment).Sum
            End If
          End If
        Next

        For i = 0 To aoSpec.Count - 1
          If row.SublotCount = 0 Then
            row.CategoryPercents(i) = 0.0F
          Else
            row.CategoryPercents(i) = CSng(100.0 * (row.CategoryCounts(i) / row.SublotCount))
          End If
        Next

        Dim calcPct As Single
        ' The summed length is converted to kilometers or miles, or set to 0 if the conversion
        ' fails; the per-length price below divides by this value.
        If UnitConversion.ConvertScalar(row.SublotLength, calcPct, baseLengthUnit, targetMetric) Then
          row.SublotLength = calcPct
        Else
          row.SublotLength = 0
        End If

        If enablePricing Then
          ' The adjustment per length divides by the converted lane length. The maximum possible
          ' adjustment is the highest base price times the categorised result count, and the
          ' percent achieved is clamped at 0. For example, an adjustment of 300 with a maximum
          ' base price of 50 and 12 results gives a maximum of 600 and 50 percent.
          row.PriceAdjustmentPerLength = row.PriceAdjustment / row.SublotLength
          row.MaxPriceAdjustmentPossible = maxPricePerLength * row.SublotCount
          row.PercentOfMaxAdjustment = Math.Max(0, 100.0 * (row.PriceAdjustment / row.MaxPriceAdjustmentPossible))
        End If

        stats.Add(row)
      End If
    Next

    'Totals row
    Dim totalRow As FilterGroupSpecStats = New FilterGroupSpecStats(aoSpec.Count) With {.Name = "Total"}
    totalRow.SublotCount = (From item In stats Select item.SublotCount).Sum
    ' The total length sums the converted group lengths, and the counts and percentages follow the
    ' same rules as the group rows.
    totalRow.SublotLength = (From item In stats Select item.SublotLength).Sum

    For i = 0 To aoSpec.Count - 1
      totalRow.CategoryCounts(i) = (From item In stats Select item.CategoryCounts(i)).Sum

      If totalRow.SublotCount = 0 Then
        totalRow.CategoryPercents(i) = 0.0F
      Else
        totalRow.CategoryPercents(i) = CSng(100.0 * (totalRow.CategoryCounts(i) / totalRow.SublotCount))
      End If
    Next

    If enablePricing Then
      totalRow.PriceAdjustment = (From item In stats Select item.PriceAdjustment).Sum()
      ' The totals reuse the group formulas, applied to the summed adjustment, length and count.
      totalRow.PriceAdjustmentPerLength = totalRow.PriceAdjustment / totalRow.SublotLength
      totalRow.MaxPriceAdjustmentPossible = maxPricePerLength * totalRow.SublotCount
      totalRow.PercentOfMaxAdjustment = Math.Max(0, 100.0 * (totalRow.PriceAdjustment / totalRow.MaxPriceAdjustmentPossible))
    End If

    stats.Add(totalRow)

    'Create report
    Dim table = New DataTable() With {.Locale = CultureInfo.CurrentCulture}
    table.Columns.Add("Name", GetType(String)).Caption = Strings.FilterGroupName
    For i = 0 To aoSpec.Count - 1
      table.Columns.Add(String.Format("Count{0}", i), GetType(Integer)).Caption = aoSpec(i).Name.GetValue()
    Next

    For i = 0 To aoSpec.Count - 1
      Dim pctCol = table.Columns.Add(String.Format("Percent{0}", i), GetType(Single))
      pctCol.Caption = aoSpec(i).Name.GetValue() & " (%)"
      pctCol.ExtendedProperties.Add("format", "f1")
    Next

    Dim lenCol = table.Columns.Add("LotLength", GetType(Single))
    lenCol.Caption = lengthHeader
    lenCol.ExtendedProperties.Add("format", "f1")

    If enablePricing Then
      Dim rptSPLCol = table.Columns.Add("PriceAdjustmentPerLength", GetType(Single))
      rptSPLCol.Caption = pricePerHeader
      rptSPLCol.ExtendedProperties.Add("format", "c")

      Dim rptSACol = table.Columns.Add("PriceAdjustment", GetType(Single))
      rptSACol.Caption = String.Format("Adjustment ({0})", rsi.CurrencySymbol)
      rptSACol.ExtendedProperties.Add("format", "c")

      Dim rptSMCol = table.Columns.Add("MaxPossibleAdjustment", GetType(Single))
      rptSMCol.Caption = String.Format("Max possible ({0})", rsi.CurrencySymbol)
      rptSMCol.ExtendedProperties.Add("format", "c")

      Dim rptSPACol = table.Columns.Add("PercentAdjustment", GetType(Single))
      rptSPACol.Caption = "Percent achieved (%)"
      rptSPACol.ExtendedProperties.Add("format", "f1")
    End If

    table.MinimumCapacity = aoAnalyses.Count
    For Each summaryRow As FilterGroupSpecStats In stats
      Dim row As DataRow = table.NewRow()
      row("Name") = summaryRow.Name

      For i = 0 To aoSpec.Count - 1
        row(String.Format("Count{0}", i)) = summaryRow.CategoryCounts(i)
        row(String.Format("Percent{0}", i)) = summaryRow.CategoryPercents(i)
        row("LotLength") = summaryRow.SublotLength
        If enablePricing Then
          row("PriceAdjustment") = summaryRow.PriceAdjustment
          row("PriceAdjustmentPerLength") = summaryRow.PriceAdjustmentPerLength
          row("MaxPossibleAdjustment") = summaryRow.MaxPriceAdjustmentPossible
          row("PercentAdjustment") = summaryRow.PercentOfMaxAdjustment
        End If
      Next

      table.Rows.Add(row)
    Next

    Return table
  End Function

  ''' <summary>
  ''' Mirrors CreateDrsChartData but classifies results by TransverseSemivariogram.TsiCategoryKey.
  ''' </summary>
  Public Shared Function CreateTsiChartData(aoFilterGroups As KeyedCollection(Of String, FilterGroup),
          aoAnalyses As IReadOnlyCollection(Of MachineAnalysis),
          aoSpec As SpecThresholdCollection) As IReadOnlyCollection(Of ChartPieSeries)

    Dim series As List(Of ChartPieSeries) =
          New List(Of ChartPieSeries)(aoAnalyses.Count)

    If aoSpec.Count = 0 Then
      Return series
    End If

    For Each lobjA As MachineAnalysis In aoAnalyses.Where(Function(item) aoFilterGroups.Contains(item.SourceFilterGroupKey))
      Dim lobjFG As FilterGroup = aoFilterGroups(lobjA.SourceFilterGroupKey)
      If lobjFG.FolderID.GetValue() = "1649ECBF6950445BB3F1F50C257E270C" Then
        Dim points As List(Of ChartPiePoint) =
         New List(Of ChartPiePoint)(aoSpec.Count)
        For Each rs In aoSpec
          Dim categoryCount As Integer = 0
          Dim totalCount As Integer = 0
          For Each lobjSub In lobjA.Sublots.Values
            Dim rdaReader As AnalysisResultsCollection = Nothing
            If lobjSub.TryGetAnalysis(eCoverageType.PaverCoverage, eDataSource.ThermalProfileIndex, rdaReader) Then
              For Each lobjR In rdaReader
                ' When TransverseSemivariogram is Nothing, the lifted comparison yields Nothing,
                ' which If treats as false, so such results are skipped, just as with the explicit
                ' Nothing check in the DRS chart.
                If lobjR.TransverseSemivariogram?.TsiCategoryKey.Length > 0 Then
                  totalCount += 1
                  If lobjR.TransverseSemivariogram.TsiCategoryKey.GetValue() = rs.Key Then
                    categoryCount += 1
                  End If
                End If
              Next
            End If
          Next

          ' The percentage of TSI-categorised results matching this threshold, or 0 when no result
          ' in the group was categorised.
          Dim powerSect = New ChartPiePoint(rs.Name.GetValue(), If(totalCount = 0, 0, 100 * categoryCount / totalCount), rs.Color.GetValue().ToMediaColor())
          points.Add(powerSect)
        Next
        Dim powerSummaryP As ChartPieSeries = New ChartPieSeries(lobjFG.Name, points)
        series.Add(powerSummaryP)
      End If
    Next

    Return series
  End Function

End Class
