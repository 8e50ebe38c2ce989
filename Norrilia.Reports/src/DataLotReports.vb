' Turns per-lot machine analyses into report tables and chart series for three views: DRS
' categories, TSI categories, and mean temperature with pass count. Every method walks the
' analyses whose source filter group is in the given keyed collection and whose group carries one
' fixed folder ID, so no other group ever yields a row or a point. The category methods count each
' sublot's results by the category key they hold. They turn those counts into percentages of the
' categorized results and, when pricing is on, sum price adjustments and scale them by lane
' length. The two category tables end with a Total row, and each chart builder returns
' ChartCategorySeries with one point per kept group, in analysis order.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports LORDATIX.UI.Win
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Readers

''' <summary>
''' Holds only shared functions; each call builds its result from its arguments and keeps no state
''' between calls.
''' </summary>
Public NotInheritable Class DataLotReports

    ''' <summary>
    ''' Builds the DRS table: one row per kept filter group plus a Total row, with a count column
    ''' and a percent column per threshold, the categorized total, the summed length, and four
    ''' pricing columns only when pricing is enabled and has entries.
    ''' </summary>
    Public Shared Function CreateDrsReport(ByVal aoFilterGroups As KeyedCollection(Of String, FilterGroup),
                                           ByVal aoAnalyses As IReadOnlyCollection(Of MachineAnalysis),
                                           ByVal aoSpec As SpecThresholdCollection,
                                           ByVal aoPricing As SpecPricingCollection,
                                           ByVal aoDisplayUnits As UnitInformation) As DataTable
        ' Pricing needs both the enabled flag and at least one pricing entry; AndAlso means the
        ' Max below runs only when there is an entry to take it over.
        Dim llIsPricingEnabled = aoPricing.IsEnabled.GetValue AndAlso aoPricing.Count > 0
        Dim lrBasePrice As Double
        ' One base price serves every row: the largest BasePrice among the entries, so entries of
        ' 400 and 500 give 500.
        If llIsPricingEnabled Then lrBasePrice = aoPricing.Max(Function(item) item.BasePrice.GetValue)
        ' Supplies the currency symbol used in the pricing captions.
        Dim lrInfo As New RegionInfo(CultureInfo.CurrentCulture.Name)
        Dim liDisplayUnit = aoDisplayUnits.LocationUnit
        Dim loStats As List(Of FilterGroupSpecStats)
        Dim loSumStats As FilterGroupSpecStats
        Dim liStatsUnit As eUnit
        Dim lsAdjustmentPerLengthColTitle As String
        ' Lengths are summed in the display unit, but pricing is expressed per lane kilometer when
        ' that unit is metric and per lane mile otherwise; liStatsUnit is the target of that
        ' conversion.
        If UnitConversion.Units(liDisplayUnit).Metric Then
            liStatsUnit = eUnit.kilometer
            lsAdjustmentPerLengthColTitle = $"Adjustment per lane km ({lrInfo.CurrencySymbol})"
        Else
            liStatsUnit = eUnit.mile
            lsAdjustmentPerLengthColTitle = $"Adjustment per lane mile ({lrInfo.CurrencySymbol})"
        End If
        ' One stats entry per kept group is added here, and the Total entry is appended after the
        ' loop.
        loStats = New List(Of FilterGroupSpecStats)(aoAnalyses.Count)
        ' Analyses whose source key is not in aoFilterGroups are dropped before the indexer lookup
        ' on the next line, so that lookup always finds its key.
        For Each loAnalysis In aoAnalyses.Where(Function(item) aoFilterGroups.Contains(item.SourceFilterGroupKey))
            Dim loFilterGroup = aoFilterGroups(loAnalysis.SourceFilterGroupKey)
            ' Only groups with this fixed folder ID produce a row; any other group is passed over
            ' without trace.
            If loFilterGroup.FolderID.GetValue() = "3363BC5ED724437287C205E58D10A277" Then
                ' A fresh stats object per group, sized so that CategoryCounts and
                ' CategoryPercents have one slot per threshold, indexed like aoSpec.
                loSumStats = New FilterGroupSpecStats(aoSpec.Count)
                loSumStats.Name = loFilterGroup.Name
                For Each loSublot In loAnalysis.Sublots.Values
                    Dim loResults As AnalysisResultsCollection = Nothing
                    ' A sublot without a paver-coverage thermal-profile analysis adds nothing to
                    ' the counts, length or adjustment.
                    If loSublot.TryGetAnalysis(eCoverageType.PaverCoverage, eDataSource.ThermalProfileIndex, loResults) Then
                        ' SublotCount counts only results whose differentials carry a non-empty
                        ' category key, and it becomes the percentage denominator; results that
                        ' have differentials but no category still add their length on the next
                        ' line.
                        loSumStats.SublotCount += loResults.LongCount(Function(item) item.Differentials IsNot Nothing AndAlso item.Differentials.CategoryKey.Length > 0)
                        loSumStats.SublotLength += loResults.Where(Function(item) item.Differentials IsNot Nothing).Sum(Function(item) item.Differentials.Length.GetValue(liDisplayUnit))
                        For lix = 0 To aoSpec.Count - 1
                            Dim loSpec = aoSpec(lix)
                            ' Each threshold is matched by key. A result whose key matches no
                            ' threshold is counted in SublotCount but in no slot, so the percents
                            ' can sum to less than 100.
                            loSumStats.CategoryCounts(lix) += loResults.LongCount(Function(item) item.Differentials?.CategoryKey.GetValue() = loSpec.Key)
                        Next

                        If llIsPricingEnabled Then
                            ' The adjustment is summed over every result that has differentials,
                            ' whether categorized or not.
                            loSumStats.PriceAdjustment += loResults.Where(Function(item) item.Differentials IsNot Nothing).Sum(Function(item) item.Differentials.PriceAdjustment)
                        End If
                    End If
                Next
                ' Per-group percentages: 3 of 12 categorized results in threshold 0 gives 25. A
                ' group with no categorized results gets 0 instead of a division by zero.
                For lix = 0 To aoSpec.Count - 1
                    If loSumStats.SublotCount = 0 Then
                        loSumStats.CategoryPercents(lix) = 0
                    Else
                        loSumStats.CategoryPercents(lix) = 100 * (loSumStats.CategoryCounts(lix) / loSumStats.SublotCount)
                    End If
                Next

                Dim lrPricingLength As Single
                ' Converts the summed display-unit length to kilometers or miles for pricing, so
                ' 2500 m shown in meters becomes 2.5 km. If ConvertScalar reports failure, the
                ' pricing length is 0.
                If UnitConversion.ConvertScalar(loSumStats.SublotLength, lrPricingLength, liDisplayUnit, liStatsUnit) Then
                    loSumStats.PricingLaneLength = lrPricingLength
                Else
                    loSumStats.PricingLaneLength = 0
                End If

                ' CalculateAdjustments is called only once this group's PriceAdjustment and
                ' PricingLaneLength are final.
                If llIsPricingEnabled Then loSumStats.CalculateAdjustments(lrBasePrice)
                loStats.Add(loSumStats)
            End If
        Next

        ' The Total row is built only from the stats already in loStats, so excluded groups add
        ' nothing to it.
        loSumStats = New FilterGroupSpecStats(aoSpec.Count)
        loSumStats.Name = "Total"
        loSumStats.SublotCount = loStats.Sum(Function(item) item.SublotCount)
        loSumStats.SublotLength = loStats.Sum(Function(item) item.SublotLength)
        loSumStats.PricingLaneLength = loStats.Sum(Function(item) item.PricingLaneLength)
        ' Total percentages come from summed counts, not averaged group percents. A group with 1
        ' of 2 and one with 9 of 10 give 10 of 12, about 83.3, where averaging 50 and 90 would
        ' give 70.
        For lix = 0 To aoSpec.Count - 1
            ' The lambda reads a loop-local copy of the index; Sum runs at once, so each pass
            ' reads its own slot.
            Dim liSpecIndex = lix
            loSumStats.CategoryCounts(lix) = loStats.Sum(Function(item) item.CategoryCounts(liSpecIndex))
            If loSumStats.SublotCount = 0 Then
                loSumStats.CategoryPercents(lix) = 0
            Else
                loSumStats.CategoryPercents(lix) = 100 * (loSumStats.CategoryCounts(lix) / loSumStats.SublotCount)
            End If
        Next

        ' The total adjustment is the sum of the group adjustments, and the derived figures are
        ' then recomputed from the totals and the same base price.
        If llIsPricingEnabled Then
            loSumStats.PriceAdjustment = loStats.Sum(Function(item) item.PriceAdjustment)
            loSumStats.CalculateAdjustments(lrBasePrice)
        End If
        loStats.Add(loSumStats)

        ' Column layout: Name, Count{i} per threshold, CountTotal, Percent{i} per threshold,
        ' LotLength, then the pricing columns. The row loop addresses them by these exact names,
        ' so both sides must change together.
        Dim loDt = New DataTable() With {.Locale = CultureInfo.CurrentCulture}
        With loDt.Columns.Add("Name", GetType(System.String))
            .Caption = Strings.FilterGroupName
        End With
        Dim liIndex As Integer = 0
        For Each loThreshold In aoSpec
            ' The i in Count{i} is the threshold's position in enumeration order, which the row
            ' loop pairs with CategoryCounts(i) by indexer position.
            With loDt.Columns.Add($"Count{liIndex}", GetType(Integer))
                .Caption = loThreshold.Name.GetValue()
            End With
            liIndex += 1
        Next

        With loDt.Columns.Add($"CountTotal", GetType(Integer))
            .Caption = "Total"
        End With

        liIndex = 0
        For Each loThreshold In aoSpec
            With loDt.Columns.Add($"Percent{liIndex}", GetType(Single))
                .Caption = $"{loThreshold.Name.GetValue}{" (%)"}"
                ' The format strings are stored only as column metadata; DataTable does not apply
                ' ExtendedProperties, so whatever renders the table has to read them.
                .ExtendedProperties.Add("format", "f1")
            End With
            liIndex += 1
        Next
        With loDt.Columns.Add($"LotLength", GetType(Single))
            ' The caption names the display location unit, because LotLength holds SublotLength in
            ' that unit rather than in the kilometer or mile unit used for pricing.
            .Caption = $"Length ({UnitConversion.Units(aoDisplayUnits.LocationUnit).ToString(UnitFormat.UnitNameOnly)})"
            .ExtendedProperties.Add("format", "f0")
        End With
        If llIsPricingEnabled Then
            With loDt.Columns.Add($"PriceAdjustmentPerLength", GetType(Single))
                .Caption = lsAdjustmentPerLengthColTitle
                .ExtendedProperties.Add("format", "c")
            End With
            With loDt.Columns.Add($"PriceAdjustment", GetType(Single))
                .Caption = $"Adjustment ({lrInfo.CurrencySymbol})"
                .ExtendedProperties.Add("format", "c")
            End With

            With loDt.Columns.Add($"MaxPossibleAdjustment", GetType(Single))
                .Caption = $"Max possible ({lrInfo.CurrencySymbol})"
                .ExtendedProperties.Add("format", "c")
            End With

            With loDt.Columns.Add($"PercentAdjustment", GetType(Single))
                .Caption = $"Percent achieved (%)"
                .ExtendedProperties.Add("format", "f1")
            End With
        End If

        Dim loRow As DataRow
        ' Only a capacity hint; the table still grows for the extra Total row.
        loDt.MinimumCapacity = aoAnalyses.Count
        ' Rows follow loStats order: the kept groups in analysis order, with Total last.
        For Each loStat In loStats
            loRow = loDt.NewRow()
            loRow("Name") = loStat.Name
            ' CountTotal, LotLength and the pricing columns are assigned on every threshold pass
            ' with the same value, so they are filled only when aoSpec has at least one threshold.
            For lix = 0 To aoSpec.Count - 1
                loRow($"Count{lix}") = loStat.CategoryCounts(lix)
                loRow($"CountTotal") = loStat.SublotCount
                loRow($"Percent{lix}") = loStat.CategoryPercents(lix)
                loRow($"LotLength") = loStat.SublotLength
                If llIsPricingEnabled Then
                    loRow($"PriceAdjustment") = loStat.PriceAdjustment
                    loRow($"PriceAdjustmentPerLength") = loStat.PriceAdjustmentPerLength
                    loRow($"MaxPossibleAdjustment") = loStat.MaxPriceAdjustmentPossible
                    loRow($"PercentAdjustment") = loStat.PercentOfMaxAdjustment
                End If
            Next
            loDt.Rows.Add(loRow)
        Next
        Return loDt
    End Function

    ''' <summary>
    ''' Builds one series per threshold, each with one point per kept group: the percent of that
    ''' group's categorized paver thermal results that fall into the threshold.
    ''' </summary>
    Public Shared Function CreateDrsChartData(ByVal aoFilterGroups As KeyedCollection(Of String, FilterGroup),
                                              ByVal aoAnalyses As IReadOnlyCollection(Of MachineAnalysis),
                                              ByVal aoSpec As SpecThresholdCollection) As IList(Of ChartCategorySeries)
        Dim loList As New List(Of ChartCategorySeries)(aoSpec.Count)
        Dim loSeries As ChartCategorySeries
        Dim loData As List(Of ChartCategoryPoint)
        ' With no thresholds there is nothing to plot, and the empty list is returned.
        If aoSpec.Count = 0 Then Return loList
        ' Each threshold rescans every sublot result of every kept group, so the work grows with
        ' thresholds times results.
        For Each loThreshold In aoSpec
            loData = New List(Of ChartCategoryPoint)(aoAnalyses.Count)
            For Each loAnalysis In aoAnalyses.Where(Function(item) aoFilterGroups.Contains(item.SourceFilterGroupKey))
                ' Both counters start at zero for each group, so each point reflects only that
                ' group's sublots.
                Dim loCount As Integer = 0
                Dim loOverallCount As Integer = 0
                Dim loFilterGroup = aoFilterGroups(loAnalysis.SourceFilterGroupKey)
                If loFilterGroup.FolderID.GetValue() = "3363BC5ED724437287C205E58D10A277" Then
                    For Each loSublot In loAnalysis.Sublots.Values
                        Dim loResults As AnalysisResultsCollection = Nothing
                        If loSublot.TryGetAnalysis(eCoverageType.PaverCoverage, eDataSource.ThermalProfileIndex, loResults) Then
                            For Each loResult In loResults
                                ' When Differentials is Nothing the comparison yields Nothing,
                                ' which If treats as false, so such results count toward neither
                                ' total.
                                If loResult.Differentials?.CategoryKey.Length > 0 Then
                                    loOverallCount += 1
                                    ' Only categorized results reach this line, so loOverallCount
                                    ' matches the SublotCount denominator used by CreateDrsReport.
                                    If loResult.Differentials.CategoryKey.GetValue() = loThreshold.Key Then loCount += 1
                                End If
                            Next
                        End If
                    Next
                    ' For example, 4 matches out of 16 categorized results plots 25, and a group
                    ' with none plots 0.
                    Dim loPoint = New ChartCategoryPoint(loFilterGroup.Name, If(loOverallCount = 0, 0, 100 * (loCount / loOverallCount)))
                    loData.Add(loPoint)
                End If
            Next
            ' The series takes its name from the threshold, and Extensions.ToMediaColor converts
            ' the threshold's stored color into the color the series needs.
            loSeries = New ChartCategorySeries(loThreshold.Name.GetValue(), Extensions.ToMediaColor(loThreshold.Color.GetValue()), loData)
            loList.Add(loSeries)
        Next
        Return loList
    End Function

    ''' <summary>
    ''' Follows the same flow and layout as CreateDrsReport, but the categories, length and
    ''' adjustment come from each result's TransverseSemivariogram and TsiCategoryKey, and the
    ''' pricing figures are computed inline.
    ''' </summary>
    Public Shared Function CreateTsiReport(ByVal aoFilterGroups As KeyedCollection(Of String, FilterGroup),
                                           ByVal aoAnalyses As IReadOnlyCollection(Of MachineAnalysis),
                                           ByVal aoSpec As SpecThresholdCollection,
                                           ByVal aoPricing As SpecPricingCollection,
                                           ByVal aoDisplayUnits As UnitInformation) As DataTable
        Dim llIsPricingEnabled = aoPricing.IsEnabled.GetValue AndAlso aoPricing.Count > 0
        Dim lrBasePrice As Double
        If llIsPricingEnabled Then lrBasePrice = aoPricing.Max(Function(item) item.BasePrice.GetValue)
        Dim lrInfo As New RegionInfo(CultureInfo.CurrentCulture.Name)
        Dim liDisplayUnit = aoDisplayUnits.LocationUnit
        Dim loStats As List(Of FilterGroupSpecStats)
        Dim loSumStats As FilterGroupSpecStats
        Dim liStatsUnit As eUnit
        Dim lsAdjustmentPerLengthColTitle As String
        If UnitConversion.Units(liDisplayUnit).Metric Then
            liStatsUnit = eUnit.kilometer
            lsAdjustmentPerLengthColTitle = $"Adjustment per lane km ({lrInfo.CurrencySymbol})"
        Else
            liStatsUnit = eUnit.mile
            lsAdjustmentPerLengthColTitle = $"Adjustment per lane mile ({lrInfo.CurrencySymbol})"
        End If
        loStats = New List(Of FilterGroupSpecStats)(aoAnalyses.Count)
        For Each loAnalysis In aoAnalyses.Where(Function(item) aoFilterGroups.Contains(item.SourceFilterGroupKey))
            Dim loFilterGroup = aoFilterGroups(loAnalysis.SourceFilterGroupKey)
            If loFilterGroup.FolderID.GetValue() = "3363BC5ED724437287C205E58D10A277" Then
                loSumStats = New FilterGroupSpecStats(aoSpec.Count)
                loSumStats.Name = loFilterGroup.Name
                For Each loSublot In loAnalysis.Sublots.Values
                    Dim loResults As AnalysisResultsCollection = Nothing
                    If loSublot.TryGetAnalysis(eCoverageType.PaverCoverage, eDataSource.ThermalProfileIndex, loResults) Then
                        ' Here the denominator counts results whose semivariogram holds a
                        ' non-empty TSI category key.
                        loSumStats.SublotCount += loResults.LongCount(Function(item) item.TransverseSemivariogram IsNot Nothing AndAlso item.TransverseSemivariogram.TsiCategoryKey.Length > 0)
                        loSumStats.SublotLength += loResults.Where(Function(item) item.TransverseSemivariogram IsNot Nothing).Sum(Function(item) item.TransverseSemivariogram.Length.GetValue(liDisplayUnit))
                        For lix = 0 To aoSpec.Count - 1
                            Dim loSpec = aoSpec(lix)
                            loSumStats.CategoryCounts(lix) += loResults.LongCount(Function(item) item.TransverseSemivariogram?.TsiCategoryKey.GetValue() = loSpec.Key)
                        Next

                        If llIsPricingEnabled Then
                            loSumStats.PriceAdjustment += loResults.Where(Function(item) item.TransverseSemivariogram IsNot Nothing).Sum(Function(item) item.TransverseSemivariogram.PriceAdjustment)
                        End If
                    End If
                Next
                ' Same zero guard as the DRS table: a group with no categorized TSI results shows
                ' 0 percent for every threshold.
                For lix = 0 To aoSpec.Count - 1
                    If loSumStats.SublotCount = 0 Then
                        loSumStats.CategoryPercents(lix) = 0
                    Else
                        loSumStats.CategoryPercents(lix) = 100 * (loSumStats.CategoryCounts(lix) / loSumStats.SublotCount)
                    End If
                Next

                Dim lrPricingLength As Single
                If UnitConversion.ConvertScalar(loSumStats.SublotLength, lrPricingLength, liDisplayUnit, liStatsUnit) Then
                    loSumStats.PricingLaneLength = lrPricingLength
                Else
                    loSumStats.PricingLaneLength = 0
                End If

                ' Inline pricing: adjustment per length is the adjustment divided by the kilometer
                ' or mile length, the maximum is the base price times the categorized count, and
                ' percent achieved is their ratio floored at 0. With a base of 500 and 4 sublots
                ' the maximum is 2000, so an adjustment of 1500 gives 75 and one of -200 gives 0.
                If llIsPricingEnabled Then
                    loSumStats.PriceAdjustmentPerLength = loSumStats.PriceAdjustment / lrPricingLength
                    loSumStats.MaxPriceAdjustmentPossible = lrBasePrice * loSumStats.SublotCount
                    ' A group with no categorized results has a maximum of zero and gets 0 percent
                    ' instead of a division by zero.
                    If loSumStats.MaxPriceAdjustmentPossible = 0 Then
                        loSumStats.PercentOfMaxAdjustment = 0
                    Else
                        loSumStats.PercentOfMaxAdjustment = Math.Max(0, 100 * (loSumStats.PriceAdjustment / loSumStats.MaxPriceAdjustmentPossible))
                    End If
                End If
                loStats.Add(loSumStats)
            End If
        Next

        ' The Total row again uses only the kept groups' stats.
        loSumStats = New FilterGroupSpecStats(aoSpec.Count)
        loSumStats.Name = "Total"
        loSumStats.SublotCount = loStats.Sum(Function(item) item.SublotCount)
        loSumStats.SublotLength = loStats.Sum(Function(item) item.SublotLength)
        loSumStats.PricingLaneLength = loStats.Sum(Function(item) item.PricingLaneLength)
        For lix = 0 To aoSpec.Count - 1
            Dim liSpecIndex = lix
            loSumStats.CategoryCounts(lix) = loStats.Sum(Function(item) item.CategoryCounts(liSpecIndex))
            If loSumStats.SublotCount = 0 Then
                loSumStats.CategoryPercents(lix) = 0
            Else
                loSumStats.CategoryPercents(lix) = 100 * (loSumStats.CategoryCounts(lix) / loSumStats.SublotCount)
            End If
        Next

        ' Total pricing divides the summed adjustment by the summed lane length and uses the base
        ' price times the total categorized count, so it weights larger groups more than an
        ' average of group percents would.
        If llIsPricingEnabled Then
            loSumStats.PriceAdjustment = loStats.Sum(Function(item) item.PriceAdjustment)
            loSumStats.PriceAdjustmentPerLength = loSumStats.PriceAdjustment / loSumStats.PricingLaneLength
            loSumStats.MaxPriceAdjustmentPossible = lrBasePrice * loSumStats.SublotCount
            If loSumStats.MaxPriceAdjustmentPossible = 0 Then
                loSumStats.PercentOfMaxAdjustment = 0
            Else
                loSumStats.PercentOfMaxAdjustment = Math.Max(0, 100 * (loSumStats.PriceAdjustment / loSumStats.MaxPriceAdjustmentPossible))
            End If
        End If
        loStats.Add(loSumStats)

        Dim loDt = New DataTable() With {.Locale = CultureInfo.CurrentCulture}
        With loDt.Columns.Add("Name", GetType(System.String))
            .Caption = Strings.FilterGroupName
        End With
        Dim liIndex As Integer = 0
        For Each loThreshold In aoSpec
            With loDt.Columns.Add($"Count{liIndex}", GetType(Integer))
                .Caption = loThreshold.Name.GetValue()
            End With
            liIndex += 1
        Next

        With loDt.Columns.Add($"CountTotal", GetType(Integer))
            .Caption = "Total"
        End With

        liIndex = 0
        For Each loThreshold In aoSpec
            With loDt.Columns.Add($"Percent{liIndex}", GetType(Single))
                .Caption = $"{loThreshold.Name.GetValue}{" (%)"}"
                .ExtendedProperties.Add("format", "f1")
            End With
            liIndex += 1
        Next

        With loDt.Columns.Add($"LotLength", GetType(Single))
            ' The caption appends the abbreviated display-unit name directly after "Length".
            .Caption = $"Length{UnitConversion.Units(aoDisplayUnits.LocationUnit).ToString(UnitFormat.UnitNameOnlyAbbreviated)}"
            .ExtendedProperties.Add("format", "f0")
        End With
        If llIsPricingEnabled Then
            With loDt.Columns.Add($"PriceAdjustmentPerLength", GetType(Single))
                .Caption = lsAdjustmentPerLengthColTitle
                .ExtendedProperties.Add("format", "c")
            End With
            With loDt.Columns.Add($"PriceAdjustment", GetType(Single))
                .Caption = $"Adjustment ({lrInfo.CurrencySymbol})"
                .ExtendedProperties.Add("format", "c")
            End With

            With loDt.Columns.Add($"MaxPossibleAdjustment", GetType(Single))
                .Caption = $"Max possible ({lrInfo.CurrencySymbol})"
                .ExtendedProperties.Add("format", "c")
            End With

            With loDt.Columns.Add($"PercentAdjustment", GetType(Single))
                .Caption = $"Percent achieved (%)"
                .ExtendedProperties.Add("format", "f1")
            End With
        End If

        Dim loRow As DataRow
        ' Only a capacity hint; the extra Total row still fits.
        loDt.MinimumCapacity = aoAnalyses.Count
        For Each loStat In loStats
            loRow = loDt.NewRow()
            loRow("Name") = loStat.Name
            For lix = 0 To aoSpec.Count - 1
                loRow($"Count{lix}") = loStat.CategoryCounts(lix)
                loRow($"CountTotal") = loStat.SublotCount
                loRow($"Percent{lix}") = loStat.CategoryPercents(lix)
                loRow($"LotLength") = loStat.SublotLength
                If llIsPricingEnabled Then
                    loRow($"PriceAdjustment") = loStat.PriceAdjustment
                    loRow($"PriceAdjustmentPerLength") = loStat.PriceAdjustmentPerLength
                    loRow($"MaxPossibleAdjustment") = loStat.MaxPriceAdjustmentPossible
                    loRow($"PercentAdjustment") = loStat.PercentOfMaxAdjustment
                End If
            Next
            loDt.Rows.Add(loRow)
        Next
        Return loDt
    End Function

    ''' <summary>
    ''' Builds the TSI chart series the way CreateDrsChartData builds the DRS ones, but the caller
    ''' picks the coverage type and data source, and all thresholds are counted in one pass over
    ''' each group's results.
    ''' </summary>
    Public Shared Function CreateTsiChartData(ByVal aoFilterGroups As KeyedCollection(Of String, FilterGroup),
                                              ByVal aoAnalyses As IReadOnlyCollection(Of MachineAnalysis),
                                              ByVal aiCoverage As eCoverageType,
                                              ByVal aiDataSource As eDataSource,
                                              ByVal aoSpec As SpecThresholdCollection) As IList(Of ChartCategorySeries)
        Dim loSeries As ChartCategorySeries
        ' One point list per threshold, indexed by aoSpec position. Each kept group appends
        ' exactly one point to every list, so all series share the same group order and length.
        Dim loAllData As New List(Of List(Of ChartCategoryPoint))(aoSpec.Count)
        For Each loThreshold In aoSpec
            loAllData.Add(New List(Of ChartCategoryPoint)(aoAnalyses.Count))
        Next
        For Each loAnalysis In aoAnalyses.Where(Function(item) aoFilterGroups.Contains(item.SourceFilterGroupKey))
            Dim loFilterGroup = aoFilterGroups(loAnalysis.SourceFilterGroupKey)
            If loFilterGroup.FolderID.GetValue() = "3363BC5ED724437287C205E58D10A277" Then
                ' Here FilterGroupSpecStats serves only as a counter; no length or pricing is
                ' gathered.
                Dim loSumStats = New FilterGroupSpecStats(aoSpec.Count)
                loSumStats.Name = loFilterGroup.Name
                For Each loSublot In loAnalysis.Sublots.Values
                    Dim loResults As AnalysisResultsCollection = Nothing
                    If loSublot.TryGetAnalysis(aiCoverage, aiDataSource, loResults) Then
                        loSumStats.SublotCount += loResults.LongCount(Function(item) item.TransverseSemivariogram IsNot Nothing AndAlso item.TransverseSemivariogram.TsiCategoryKey.Length > 0)

                        For lix = 0 To aoSpec.Count - 1
                            Dim loSpec = aoSpec(lix)
                            loSumStats.CategoryCounts(lix) += loResults.LongCount(Function(item) item.TransverseSemivariogram?.TsiCategoryKey.GetValue() = loSpec.Key)
                        Next
                    End If
                Next
                For lix = 0 To aoSpec.Count - 1
                    ' lrSpecPercent is assigned in both branches, so no value carries over from
                    ' the previous threshold.
                    Dim lrSpecPercent As Single
                    If loSumStats.SublotCount = 0 Then
                        lrSpecPercent = 0
                    Else
                        lrSpecPercent = 100 * (loSumStats.CategoryCounts(lix) / loSumStats.SublotCount)
                    End If
                    Dim loPoint = New ChartCategoryPoint(loSumStats.Name, lrSpecPercent)
                    loAllData(lix).Add(loPoint)
                Next
            End If
        Next
        Dim loList As New List(Of ChartCategorySeries)(aoSpec.Count)
        For lix = 0 To aoSpec.Count - 1
            ' The series are built after every group is scanned, pairing each point list with its
            ' threshold's name and color by position.
            loSeries = New ChartCategorySeries(aoSpec(lix).Name.GetValue(), Extensions.ToMediaColor(aoSpec(lix).Color.GetValue()), loAllData(lix))
            loList.Add(loSeries)
        Next
        Return loList
    End Function

    ''' <summary>
    ''' Builds a table with one row per kept group holding its overall paver thermal mean and, when
    ''' any analysis has pass-count results, its mean pass count. It adds no Total row.
    ''' </summary>
    Public Shared Function CreateIcTemperaturePassCountReport(ByVal aoFilterGroups As KeyedCollection(Of String, FilterGroup),
                                                              aoAnalyses As IReadOnlyCollection(Of MachineAnalysis),
                                                              aoDisplayUnits As UnitInformation) As DataTable
        Dim loCol As DataColumn = Nothing
        Dim loDt = New DataTable() With {.Locale = CultureInfo.CurrentCulture}
        With loDt.Columns.Add("Name", GetType(String))
            .Caption = Strings.FilterGroupName
        End With
        With loDt.Columns.Add($"AvgTemperature", GetType(Single))
            ' The caption appends the abbreviated name of the display unit configured for
            ' thermal-profile data.
            .Caption = $"Mean Temperature{UnitConversion.Units(aoDisplayUnits.Units(eDataSource.ThermalProfileIndex)).ToString(UnitFormat.UnitNameOnlyAbbreviated)}"
            .ExtendedProperties.Add("format", "f0")
        End With
        ' The pass-count column is created only if some analysis has paver pass-count results,
        ' including analyses filtered out later. loCol stays Nothing otherwise and doubles as the
        ' flag for filling that column.
        If aoAnalyses.Any(Function(item) item.OverallResults.GetItem(eCoverageType.PaverCoverage, eDataSource.PassCount) IsNot Nothing) Then
            loCol = loDt.Columns.Add($"AvgPassCount", GetType(Integer))
            loCol.Caption = "Mean Pass Count"
        End If

        loDt.MinimumCapacity = aoAnalyses.Count
        Dim loOverallResults As AnalysisResults = Nothing
        Dim loRow As DataRow
        For Each loAnalysis In aoAnalyses.Where(Function(item) aoFilterGroups.Contains(item.SourceFilterGroupKey))
            ' Cleared before each group's lookups so that no earlier group's results are reused.
            loOverallResults = Nothing
            Dim loFilterGroup = aoFilterGroups(loAnalysis.SourceFilterGroupKey)
            If loFilterGroup.FolderID.GetValue() = "3363BC5ED724437287C205E58D10A277" Then
                loRow = loDt.NewRow()
                loRow("Name") = loFilterGroup.Name
                If loAnalysis.OverallResults.TryGetValue(eCoverageType.PaverCoverage, eDataSource.ThermalProfileIndex, loOverallResults) Then
                    loRow("AvgTemperature") = loOverallResults.Statistics.Mean.GetValue()
                Else
                    ' A group without thermal results shows NaN instead of a number.
                    loRow("AvgTemperature") = Single.NaN
                End If
                If loCol IsNot Nothing Then
                    If loAnalysis.OverallResults.TryGetValue(eCoverageType.PaverCoverage, eDataSource.PassCount, loOverallResults) AndAlso loOverallResults.Statistics IsNot Nothing Then
                        ' CInt rounds the mean to the nearest integer, with halves going to the
                        ' even number, so 2.5 becomes 2 and 3.5 becomes 4.
                        loRow(loCol) = CInt(loOverallResults.Statistics.Mean.GetValue())
                    Else
                        ' Missing pass-count results or statistics show 0, whereas missing
                        ' temperature shows NaN.
                        loRow(loCol) = 0
                    End If
                End If
                loDt.Rows.Add(loRow)
            End If
        Next
        Return loDt
    End Function

    ''' <summary>
    ''' Returns up to two series, mean temperature and then mean pass count, each with one point per
    ''' kept group. A series is added only if some analysis has that kind of paver result.
    ''' </summary>
    Public Shared Function CreateIcTemperatureChartData(ByVal aoFilterGroups As KeyedCollection(Of String, FilterGroup),
                                                        ByVal aoAnalyses As IReadOnlyCollection(Of MachineAnalysis),
                                                        ByVal aoDisplayUnits As UnitInformation) As IList(Of ChartCategorySeries)
        Dim loSeries As ChartCategorySeries
        Dim loData As List(Of ChartCategoryPoint)
        Dim loOverallResults As AnalysisResults = Nothing

        Dim loList = New List(Of ChartCategorySeries)(2)
        ' This check spans every analysis, not just the kept ones, so the series may hold only NaN
        ' points.
        If aoAnalyses.Any(Function(item) item.OverallResults.GetItem(eCoverageType.PaverCoverage, eDataSource.ThermalProfileIndex) IsNot Nothing) Then
            loData = New List(Of ChartCategoryPoint)(aoAnalyses.Count)
            For Each loAnalysis In aoAnalyses.Where(Function(item) aoFilterGroups.Contains(item.SourceFilterGroupKey))
                Dim loFilterGroup = aoFilterGroups(loAnalysis.SourceFilterGroupKey)
                If loFilterGroup.FolderID.GetValue() = "3363BC5ED724437287C205E58D10A277" Then
                    Dim loPoint As ChartCategoryPoint
                    If loAnalysis.OverallResults.TryGetValue(eCoverageType.PaverCoverage, eDataSource.ThermalProfileIndex, loOverallResults) Then
                        loPoint = New ChartCategoryPoint(loFilterGroup.Name, loOverallResults.Statistics.Mean.GetValue)
                    Else
                        ' NaN still adds a point for the group, so group positions line up across
                        ' both series.
                        loPoint = New ChartCategoryPoint(loFilterGroup.Name, Double.NaN)
                    End If
                    loData.Add(loPoint)
                End If
            Next
            ' The title puts the thermal display unit's default string form in parentheses.
            Dim lsChartTitle = $"Mean Temperature ({UnitConversion.Units(aoDisplayUnits.Units(eDataSource.ThermalProfileIndex))})"
            loSeries = New ChartCategorySeries(lsChartTitle, System.Windows.Media.Colors.Blue, loData)
            loList.Add(loSeries)
        End If

        If aoAnalyses.Any(Function(item) item.OverallResults.GetItem(eCoverageType.PaverCoverage, eDataSource.PassCount) IsNot Nothing) Then
            loData = New List(Of ChartCategoryPoint)(aoAnalyses.Count)
            For Each loAnalysis In aoAnalyses.Where(Function(item) aoFilterGroups.Contains(item.SourceFilterGroupKey))
                Dim loFilterGroup = aoFilterGroups(loAnalysis.SourceFilterGroupKey)
                If loFilterGroup.FolderID.GetValue() = "3363BC5ED724437287C205E58D10A277" Then
                    Dim loPoint As ChartCategoryPoint
                    ' A result and its Statistics must both exist before the mean is read. The
                    ' chart plots the unrounded mean, while the table rounds it with CInt.
                    If loAnalysis.OverallResults.TryGetValue(eCoverageType.PaverCoverage, eDataSource.PassCount, loOverallResults) AndAlso loOverallResults.Statistics IsNot Nothing Then
                        loPoint = New ChartCategoryPoint(loFilterGroup.Name, loOverallResults.Statistics.Mean.GetValue)
                    Else
                        loPoint = New ChartCategoryPoint(loFilterGroup.Name, Double.NaN)
                    End If
                    loData.Add(loPoint)
                End If
            Next
            ' The series name is DataSourceType's text for PassCount.
            loSeries = New ChartCategorySeries(DataSourceType.ToString(eDataSource.PassCount), System.Windows.Media.Colors.Orange, loData)
            loList.Add(loSeries)
        End If
        Return loList
    End Function

End Class
