' Turns coverage results into report data: a summary table with one row per operation filter, and
' a pie chart of how the covered area splits across pass-count bins. Both paths name bins with
' CreateBinNames, so table captions and chart slices use the same text. CreateSummaryTable decides
' which columns to add from flags checked across all results, then fills each row. DrawPieChart
' builds a private per-bin table with CreateViewForChart, hands a copy to the chart, and colours
' each slice from the legend.
Imports LORDATIX
Imports LORDATIX.Units
Imports System.Globalization
Imports Norrilia.Common
Imports System.Resources
Imports Norrilia.Languages
Imports Norrilia.Readers

Public NotInheritable Class CoverageReports

  ''' <summary>
  ''' Names and positions of the chart view's columns. The order must match the order in which
  ''' CreateViewForChart adds them, because rows are read back by converting these members to column
  ''' indexes.
  ''' </summary>
  Private Enum eCoverageDetailsTableColumn
    BinName
    Percentage
    Area
  End Enum

  ''' <summary>
  ''' There are only shared members, so the class is never instantiated.
  ''' </summary>
  Private Sub New()
  End Sub

  ''' <summary>
  ''' Generate bin names from coverage results.
  ''' </summary>
  Friend Shared Function CreateBinNames(ByVal aoResults As CoverageResults) As String()
    ' Expects BinLowerPassCount and BinUpperPassCount to hold a value for every BinCompactionArea
    ' index. An upper count of -1 marks an open-ended bin, so lower 3 and upper -1 gives "3+ "
    ' followed by Passes. Lower 2 and upper 4 gives "2 ", then HelperTo, then "4".
    Dim strBinName As String
    Dim lowerPassCount, upperPassCount As Integer
    With aoResults
      Dim sCaption(.BinCompactionArea.Length - 1) As String
      For liBin As Integer = 0 To .BinCompactionArea.Length - 1
        lowerPassCount = .BinLowerPassCount.GetValue(liBin)
        upperPassCount = .BinUpperPassCount.GetValue(liBin)
        ' Both counts at zero is checked first, so an empty bin never falls into the equal-count
        ' branch.
        If lowerPassCount = 0 AndAlso upperPassCount = 0 Then
          strBinName = Strings.NoPasses
        ElseIf lowerPassCount = upperPassCount Then
          If lowerPassCount = 1 Then
            strBinName = lowerPassCount.ToString(CultureInfo.CurrentCulture) & " " & Strings.Pass
          Else
            strBinName = lowerPassCount.ToString(CultureInfo.CurrentCulture) & " " & Strings.Passes
          End If
        ElseIf upperPassCount = -1 Then
          strBinName = lowerPassCount.ToString(CultureInfo.CurrentCulture) & "+ " & Strings.Passes
        Else
          strBinName = lowerPassCount.ToString(CultureInfo.CurrentCulture) & " " & Strings.HelperTo & upperPassCount.ToString(CultureInfo.CurrentCulture)
        End If
        sCaption(liBin) = strBinName
      Next
      Return sCaption
    End With
  End Function

  ''' <summary>
  ''' Creates a table containing coverage data.
  ''' </summary>
  Public Shared Function CreateSummaryTable(ByVal aoResults As IDictionary(Of String, CoverageResults), ByVal aoOperationFilters As OperationFilterCollection, ByVal abIncludePercent As Boolean, ByVal abIncludeArea As Boolean, ByVal abSingleLineCaption As Boolean) As DataTable
    Dim loRow As DataRow = Nothing
    Dim loTable As DataTable = Nothing
    Dim nBins As String() = Nothing
    Dim loNumberFormatInfo As NumberFormatInfo = Nothing
    ' Each flag is true if any result qualifies, so a column appears when at least one filter has
    ' data for it.
    Dim lbIncludeBins As Boolean = aoResults.Any(Function(aoResult) aoResult.Value.BinCompactionArea.Length > 0)
    Dim lbIncludeArea As Boolean = aoResults.Any(Function(aoResult) aoResult.Value.SelectionArea.GetValue() > 0)
    Dim lbIncludeLength As Boolean = aoResults.Any(Function(aoResult) aoResult.Value.Length.GetValue() > 0)
    Dim sAreaUnit As String = ""
    ' A single-line caption joins the name and unit with a space, otherwise with a line break.
    Dim sCompoundSeparator As String
    If abSingleLineCaption Then
      sCompoundSeparator = " "
    Else
      sCompoundSeparator = vbCrLf
    End If
    Try
      loTable = New DataTable
      loTable.Locale = CultureInfo.CurrentCulture
      loTable.Columns.Add("Key", GetType(String))
      loTable.Columns.Add("Name", GetType(String))
      If lbIncludeBins Then
        Dim loResult As KeyValuePair(Of String, CoverageResults) = aoResults.First
        ' Bin captions, and therefore the bin column count, come from the first result only. Other
        ' results are assumed to have no more bins than that.
        nBins = CreateBinNames(loResult.Value)
      End If
      If abIncludeArea Then
        If aoResults.Count > 0 Then
          Dim loResult As KeyValuePair(Of String, CoverageResults) = aoResults.First
          ' The area unit is read once from the first result and reused in every area caption.
          sAreaUnit = loResult.Value.SelectionAreaCovered.NumericInfo.Unit.ToString(UnitFormat.unitShortText)
        End If
        loNumberFormatInfo = ReportUtils.CreateNumberFormatInfo(0)
        ' The covered-area column depends only on abIncludeArea, while the filter-area and percent
        ' columns also need some result with a selection area above zero.
        Dim loCol As DataColumn = loTable.Columns.Add("CoveredArea", GetType(Single))
        loCol.Caption = Strings.CoverageCoveredArea & sCompoundSeparator & sAreaUnit
        ' Extended property 0 carries the number format that report output uses for the column.
        ' The argument to CreateNumberFormatInfo is 0 for areas and 1 for percentages and lengths.
        loCol.ExtendedProperties.Add(0, loNumberFormatInfo)
      End If
      If abIncludePercent Then
        If lbIncludeArea Then
          loNumberFormatInfo = ReportUtils.CreateNumberFormatInfo(1)
          Dim loCol As DataColumn = loTable.Columns.Add("CoveredPercent", GetType(Single))
          loCol.Caption = "Covered" & sCompoundSeparator & "(%)"
          loCol.ExtendedProperties.Add(0, loNumberFormatInfo)
        End If
      End If
      If abIncludeArea Then
        If lbIncludeArea Then
          loNumberFormatInfo = ReportUtils.CreateNumberFormatInfo(0)
          Dim loCol As DataColumn = loTable.Columns.Add("FilterArea", GetType(Single))
          loCol.Caption = Strings.CoverageFilterArea & sCompoundSeparator & sAreaUnit
          loCol.ExtendedProperties.Add(0, loNumberFormatInfo)
        End If
        If lbIncludeBins Then
          For liBin As Integer = 0 To nBins.Length - 1
            ' Column names use invariant digits, so the row loop can rebuild them, as in BinArea0
            ' and BinArea1.
            Dim loCol As DataColumn = loTable.Columns.Add("BinArea" & liBin.ToString(CultureInfo.InvariantCulture), GetType(Single))
            loCol.Caption = nBins(liBin) & sCompoundSeparator & sAreaUnit
            loCol.ExtendedProperties.Add(0, loNumberFormatInfo)
          Next
        End If
      End If
      If abIncludePercent Then
        If lbIncludeArea Then
          If lbIncludeBins Then
            loNumberFormatInfo = ReportUtils.CreateNumberFormatInfo(1)
            For liBin As Integer = 0 To nBins.Length - 1
              Dim loCol As DataColumn = loTable.Columns.Add("BinPercent" & liBin.ToString(CultureInfo.InvariantCulture), GetType(Single))
              loCol.Caption = nBins(liBin) & sCompoundSeparator & "(%)"
              loCol.ExtendedProperties.Add(0, loNumberFormatInfo)
            Next
          End If
        End If
      End If
      If lbIncludeLength Then
        loNumberFormatInfo = ReportUtils.CreateNumberFormatInfo(1)
        Dim loCol As DataColumn = loTable.Columns.Add("Length", GetType(Single))
        loCol.Caption = "Data length" & sCompoundSeparator & aoResults.First.Value.Length.NumericInfo.Unit.ToString(UnitFormat.unitShortText)
        loCol.ExtendedProperties.Add(0, loNumberFormatInfo)
      End If
      ' Null and empty keys are excluded here, and each remaining key must exist in
      ' aoOperationFilters so its name can be used for sorting.
      Dim loSortedKeys As IOrderedEnumerable(Of String) = (From lsKey As String In New List(Of String)(aoResults.Keys) Where Not String.IsNullOrEmpty(lsKey) Order By aoOperationFilters(lsKey).Name.GetValue())
      Dim loSortedResults As New List(Of String)(loSortedKeys)
      ' The empty key holds the overall result. It is added after the named filters, so that row
      ' is always last.
      If aoResults.ContainsKey("") Then
        loSortedResults.Add("")
      End If
      For Each lsFilter As String In loSortedResults
        Dim loResult As CoverageResults = aoResults(lsFilter)
        loRow = loTable.Rows.Add()
        loRow("Key") = lsFilter
        If lsFilter.Length = 0 Then
          loRow("Name") = Strings.OverallResults
        Else
          loRow("Name") = aoOperationFilters(lsFilter).Name.GetValue
        End If
        If abIncludeArea Then
          loRow("CoveredArea") = loResult.SelectionAreaCovered.GetValue()
          If lbIncludeArea Then
            loRow("FilterArea") = loResult.SelectionArea.GetValue()
          End If
          If lbIncludeBins Then
            ' This loop runs over the row's own bin count, which must not exceed the columns made
            ' from the first result.
            For liBin As Integer = 0 To loResult.BinCompactionArea.Length - 1
              loRow("BinArea" & liBin.ToString(CultureInfo.InvariantCulture)) = loResult.BinCompactionArea.GetValue(liBin)
            Next
          End If
        End If
        If abIncludePercent Then
          If lbIncludeArea Then
            loRow("CoveredPercent") = loResult.SelectionPercentCovered.GetValue()
            ' No bin flag is checked here. When no result has bins, every BinCompactionArea is
            ' empty and the loop does nothing.
            For liBin As Integer = 0 To loResult.BinCompactionArea.Length - 1
              loRow("BinPercent" & liBin.ToString(CultureInfo.InvariantCulture)) = loResult.BinPercentage.GetValue(liBin)
            Next
          End If
        End If
        If lbIncludeLength Then
          loRow("Length") = loResult.Length.GetValue()
        End If
      Next
    Catch ex As Exception
      ' On failure the partial table is disposed, the exception is recorded against this class,
      ' and the exception is rethrown unchanged.
      If loTable IsNot Nothing Then loTable.Dispose()
      Instrumentation.AddException(Of CoverageReports)(ex)
      Throw
    End Try
    Return loTable
  End Function

  ''' <summary>
  ''' Draws one pie slice per coverage bin (its share of the covered area), named as in the tables
  ''' and coloured by the legend level that holds the bin's lower pass count, under the title.
  ''' </summary>
  Public Shared Sub DrawPieChart(ByVal aoChart As DXChartEx, ByVal aoResults As CoverageResults, ByVal aoLegend As DataLegend, ByVal asTitle As String)
    ' Earlier data and titles are cleared first, so redrawing does not stack series or titles.
    aoChart.ClearData()
    aoChart.Titles.Clear()
    Using loTable As DataTable = CreateViewForChart(aoResults)
      ' The chart keeps its own copy as its data, which the chart toolbar copies or saves.
      aoChart.DataSource = loTable.Copy()
      Dim loSeries As New DevExpress.XtraCharts.Series(Strings.Coverage, DevExpress.XtraCharts.ViewType.Pie)
      For liBin As Integer = 0 To loTable.Rows.Count - 1
        Dim loPoint As New DevExpress.XtraCharts.SeriesPoint(CStr(loTable.Rows(liBin)(eCoverageDetailsTableColumn.BinName)), CDbl(loTable.Rows(liBin)(eCoverageDetailsTableColumn.Percentage)))
        If aoLegend IsNot Nothing Then
          ' Takes the first level, in list order, whose lower bound does not exceed the bin's
          ' lower pass count, so the result depends on how the levels are ordered. With levels 5,
          ' 2 and 0 in that order and a count of 3, the level with bound 2 is chosen. With no
          ' match, the point keeps the chart's default colour.
          Dim loLevel As DataLegendLevel = aoLegend.Levels.FirstOrDefault(Function(item) item.LowerBound.GetValue() <= aoResults.BinLowerPassCount.GetValue(liBin))
          If loLevel IsNot Nothing Then loPoint.Color = loLevel.Color.GetValue()
        End If
        loSeries.Points.Add(loPoint)
      Next
      aoChart.Series.Add(loSeries)
    End Using
    ' The title is docked at the top and wraps, so a long title does not widen the chart.
    aoChart.Titles.Add(New DevExpress.XtraCharts.ChartTitle() With {.Text = asTitle, .Dock = DevExpress.XtraCharts.ChartTitleDockStyle.Top, .WordWrap = True, .Font = New System.Drawing.Font(System.Drawing.FontFamily.GenericSansSerif, 12.0F)})
  End Sub

  ''' <summary>
  ''' Builds one row per BinPercentage index, holding the bin name, the percentage and the area.
  ''' BinCompactionArea and the name array must have at least that many entries.
  ''' </summary>
  Private Shared Function CreateViewForChart(ByVal aoResults As CoverageResults) As DataTable
    Dim loTable As DataTable = Nothing
    Try
      loTable = New DataTable
      loTable.Locale = CultureInfo.CurrentCulture
      loTable.Columns.Add(eCoverageDetailsTableColumn.BinName.ToString, GetType(String))
      loTable.Columns.Add(eCoverageDetailsTableColumn.Percentage.ToString, GetType(Single))
      loTable.Columns.Add(eCoverageDetailsTableColumn.Area.ToString, GetType(Single))
      loTable.Columns(eCoverageDetailsTableColumn.Percentage).Caption = Strings.Coverage & " (%)"
      loTable.Columns(eCoverageDetailsTableColumn.Percentage).ExtendedProperties.Add(0, ReportUtils.CreateNumberFormatInfo(1))
      ' The unit's long text follows the caption string directly, with no separator added.
      loTable.Columns(eCoverageDetailsTableColumn.Area).Caption = Strings.AreaCovered & aoResults.BinCompactionArea.NumericInfo.Unit.ToString(UnitFormat.unitLongText)
      loTable.Columns(eCoverageDetailsTableColumn.Area).ExtendedProperties.Add(0, ReportUtils.CreateNumberFormatInfo(0))
      Dim sBinName As String() = CreateBinNames(aoResults)
      With aoResults
        ' Reserving capacity for the known bin count avoids the table growing while rows are
        ' added.
        loTable.MinimumCapacity = .BinPercentage.Length
        For iBin As Integer = 0 To .BinPercentage.UpperBound
          Dim loRow As DataRow = loTable.Rows.Add()
          loRow(0) = sBinName(iBin)
          loRow(1) = .BinPercentage.GetValue(iBin)
          loRow(2) = .BinCompactionArea.GetValue(iBin)
        Next
      End With
    Catch ex As Exception
      loTable.Dispose()
      Instrumentation.AddException(Of CoverageReports)(ex)
      Throw
    End Try
    Return loTable
  End Function

End Class
