' Turns differential analysis results into report tables and a chart, and defines a holder for
' per-lot specification statistics. A summary table counts sublots per threshold category, a
' detail table gets one row per sublot, and a lot table lists one lot's statistics as label/value
' text pairs. The two detail-table overloads share the caller's table: the outer one adds filter
' columns, the inner one builds the schema once and appends rows. The chart draws one stacked bar
' series per category, so each sublot's bar takes the colour of its own category.
Imports C1.Win.C1Chart
Imports LORDATIX
Imports LORDATIX.Properties
Imports LORDATIX.UI.Win
Imports Norrilia.Common

Public NotInheritable Class DifferentialReports
	''' <summary>
	''' Ordinals of the two string columns that LotToTable adds, in the order it adds them.
	''' </summary>
	Private Enum eOneLotColumn
		Item = 0
		Value = 1
	End Enum

	''' <summary>
	''' Ordinals match the order in which SummaryToTable adds its columns, so the enum values index
	''' those columns directly.
	''' </summary>
	Public Enum eSummaryColumn
		Category = 0
		Count = 1
		Percent = 2
	End Enum

	''' <summary>
	''' All members are Shared, so the private constructor stops the class from being created.
	''' </summary>
	Private Sub New()
	End Sub

	''' <summary>
	''' Builds a new table with one row per category, in the order of aoCategories. On failure the
	''' partly built table is disposed and the exception rethrown, so the caller only ever receives
	''' a complete table that it then owns.
	''' </summary>
	Public Shared Function SummaryToTable(ByVal aoSublotResults As AnalysisResultsCollection, ByVal aoCategories As SpecThresholdCollection) As DataTable
		Dim loDataTable As New DataTable
		Try
			loDataTable.Locale = System.Globalization.CultureInfo.CurrentCulture
			loDataTable.Columns.Add("Category", GetType(String))
			loDataTable.Columns.Add("Count", GetType(Integer))
			loDataTable.Columns.Add("Percent", GetType(Single))
			loDataTable.Columns(eSummaryColumn.Category).Caption = Norrilia.Languages.Strings.Category
			loDataTable.Columns(eSummaryColumn.Count).Caption = Norrilia.Languages.Strings.Count
			loDataTable.Columns(eSummaryColumn.Percent).Caption = Norrilia.Languages.Strings.Percent & " (%)"
			loDataTable.Columns(eSummaryColumn.Percent).ExtendedProperties.Add(0, ReportUtils.CreateNumberFormatInfo(0))
			Dim loRow As DataRow

			For Each loCategory As SpecThreshold In aoCategories
				' A sublot without Differentials is never counted, but it still adds to
				' aoSublotResults.Count, which is the percentage denominator.
				Dim lnCount As Integer = CInt(aoSublotResults.LongCount(Function(item) item.Differentials IsNot Nothing AndAlso item.Differentials.CategoryKey.GetValue = loCategory.Key))
				loRow = loDataTable.Rows.Add()
				loRow(eSummaryColumn.Category) = loCategory.Name.GetValue
				loRow(eSummaryColumn.Count) = lnCount
				' VB "/" on integers gives floating-point division, so nothing is truncated: 3
				' matching sublots out of 12 give 3 / 12 * 100 = 25.
				loRow(eSummaryColumn.Percent) = lnCount / aoSublotResults.Count * 100
			Next
			Return loDataTable
		Catch ex As Exception
			If (loDataTable IsNot Nothing) Then
				loDataTable.Dispose()
			End If
			Throw
		End Try
	End Function

	''' <summary>
	''' Adds the two filter columns if missing, then tags only the rows this call appends, so one
	''' table can gather results from several filter groups.
	''' </summary>
	Public Shared Sub DetailsToTable(ByVal asFilterGroup As String, ByVal asOperationFilter As String, ByVal aoResults As AnalysisResultsCollection, ByVal aoCategories As SpecThresholdCollection, ByVal abPricingEnabled As Boolean, ByVal aoTable As DataTable, ByVal abSingleLineCaption As Boolean)
		If aoTable.Columns("FilterGroup") Is Nothing Then
			aoTable.Columns.Add("FilterGroup", GetType(String)).Caption = "Filter group"
		End If
		If aoTable.Columns("OperationFilter") Is Nothing Then
			aoTable.Columns.Add("OperationFilter", GetType(String)).Caption = Norrilia.Languages.Strings.OperationFilter
		End If
		' Rows before this index belong to earlier calls and keep their own filter values.
		Dim lnFirst As Integer = aoTable.Rows.Count
		If DetailsToTable(aoResults, aoCategories, abPricingEnabled, aoTable, abSingleLineCaption) Then
			For lnRow As Integer = lnFirst To aoTable.Rows.Count - 1
				aoTable.Rows(lnRow)("FilterGroup") = asFilterGroup
				aoTable.Rows(lnRow)("OperationFilter") = asOperationFilter
			Next
		End If
	End Sub

	''' <summary>
	''' Appends one row per sublot and returns False, adding nothing, when no result has
	''' Differentials. Units for captions come from the first result that has Differentials, so all
	''' results are assumed to share its units.
	''' </summary>
	Public Shared Function DetailsToTable(ByVal aoSublotResults As AnalysisResultsCollection, ByVal aoCategories As SpecThresholdCollection, ByVal abPricingEnabled As Boolean, _
		ByVal aoTable As DataTable, ByVal abSingleLineCaption As Boolean) As Boolean

		Dim loAnyResult As AnalysisResults = aoSublotResults.FirstOrDefault(Function(item) (item.Differentials IsNot Nothing))
		If loAnyResult Is Nothing Then Return False

		Dim lsCaptionSeparator As String
		If abSingleLineCaption Then
			lsCaptionSeparator = " "
		Else
			lsCaptionSeparator = vbNewLine
		End If

		Dim loRow As DataRow
		Try
			' A fresh table reaching here from the outer overload already holds the two filter
			' columns (count 2), so the schema is built. Once it exists the count is at least 10
			' and this block is skipped on later calls.
			If aoTable.Columns.Count < 3 Then
				aoTable.Locale = System.Globalization.CultureInfo.CurrentCulture
				aoTable.Columns.Add("Key", GetType(String))
				aoTable.Columns.Add("StartDistance", GetType(Single))
				aoTable.Columns.Add("Length", GetType(Single))
				aoTable.Columns.Add("Category", GetType(String))
				aoTable.Columns.Add("MinValue", GetType(Single))
				aoTable.Columns.Add("MaxValue", GetType(Single))
				aoTable.Columns.Add("DifferentialValue", GetType(Single))
				aoTable.Columns.Add("SublotKey", GetType(String))

				' The Pricing column exists only if pricing was enabled when the schema was built,
				' and the row loop writes to it only when abPricingEnabled is set. Later calls
				' that enable pricing need it to have been enabled on the first call too.
				If abPricingEnabled Then
					Dim loRegion As New System.Globalization.RegionInfo(System.Globalization.CultureInfo.CurrentCulture.Name)
					Dim lotmp As DataColumn = aoTable.Columns.Add("Pricing", GetType(Double))
					lotmp.Caption = String.Format("Adjustment{0}({1})", lsCaptionSeparator, loRegion.CurrencySymbol)
					' Stored under key 0, the same key that holds the NumberFormatInfo of the
					' other numeric columns.
					lotmp.ExtendedProperties.Add(0, "c")
				End If

				Dim lsDistanceUnit As String = loAnyResult.Differentials.StartDistance.NumericInfo.Unit.ToString(Units.UnitFormat.Symbol)
				aoTable.Columns("StartDistance").Caption = Norrilia.Languages.Strings.StartDistance & lsCaptionSeparator & lsDistanceUnit
				aoTable.Columns("Length").Caption = Norrilia.Languages.Strings.Length & lsCaptionSeparator & lsDistanceUnit
				aoTable.Columns("Category").Caption = Norrilia.Languages.Strings.Category
				If loAnyResult.Differentials.MinValue.NumericInfo.HasUnits Then
					Dim lsDifferentialUnit As String = loAnyResult.Differentials.MinValue.NumericInfo.Unit.ToString(Units.UnitFormat.Symbol)
					aoTable.Columns("MinValue").Caption = Norrilia.Languages.Strings.Minimum & lsCaptionSeparator & lsDifferentialUnit
					aoTable.Columns("MaxValue").Caption = Norrilia.Languages.Strings.Maximum & lsCaptionSeparator & lsDifferentialUnit
					aoTable.Columns("DifferentialValue").Caption = Norrilia.Languages.Strings.Differential & lsCaptionSeparator & lsDifferentialUnit
				Else
					aoTable.Columns("MinValue").Caption = Norrilia.Languages.Strings.Minimum
					aoTable.Columns("MaxValue").Caption = Norrilia.Languages.Strings.Maximum
					aoTable.Columns("DifferentialValue").Caption = Norrilia.Languages.Strings.Differential
				End If

				aoTable.Columns("StartDistance").ExtendedProperties.Add(0, ReportUtils.CreateNumberFormatInfo(0))
				aoTable.Columns("Length").ExtendedProperties.Add(0, ReportUtils.CreateNumberFormatInfo(0))
				aoTable.Columns("MinValue").ExtendedProperties.Add(0, ReportUtils.CreateNumberFormatInfo(1))
				aoTable.Columns("MaxValue").ExtendedProperties.Add(0, ReportUtils.CreateNumberFormatInfo(1))
				aoTable.Columns("DifferentialValue").ExtendedProperties.Add(0, ReportUtils.CreateNumberFormatInfo(1))
			End If


			' A row is added even for a sublot without Differentials; only its Key and SublotKey
			' are filled and the other cells stay DBNull.
			For Each loResult As AnalysisResults In aoSublotResults
				loRow = aoTable.Rows.Add()
				loRow("Key") = loResult.Key
				loRow("SublotKey") = loResult.Tag

				If loResult.Differentials IsNot Nothing Then
					loRow("StartDistance") = loResult.Differentials.StartDistance.GetValue
					loRow("Length") = loResult.Differentials.Length.GetValue

					Dim loCategory As SpecThreshold = aoCategories?.ItemByKey(loResult.Differentials.CategoryKey.GetValue)
					' No categories, or an unknown category key, leaves the Category cell DBNull.
					If loCategory IsNot Nothing Then
						loRow("Category") = loCategory.Name.GetValue
					End If
					loRow("MinValue") = loResult.Differentials.MinValue.GetValue
					loRow("MaxValue") = loResult.Differentials.MaxValue.GetValue
					loRow("DifferentialValue") = loResult.Differentials.DifferentialValue.GetValue

					If abPricingEnabled Then
						loRow("Pricing") = loResult.Differentials.PriceAdjustment
					End If

				End If
			Next

			Return True
		Catch ex As Exception
			Instrumentation.AddException(Of DifferentialReports)(ex)
			Throw
		End Try
	End Function

	''' <summary>
	''' Builds a two-column text table: minimum, maximum and differential rows, then a category row
	''' and a price row when those specs are enabled. That makes at most five rows, matching
	''' MinimumCapacity.
	''' </summary>
	Public Shared Function LotToTable(ByVal aoDifferential As DifferentialResults, ByVal aAcceptance As SpecThresholdCollection, ByVal aPricing As SpecPricingCollection) As DataTable
		Dim loTable As DataTable = Nothing
		Try
			loTable = New DataTable()
			loTable.Locale = Globalization.CultureInfo.CurrentCulture
			loTable.Columns.Add(Norrilia.Languages.Strings.Statistic, GetType(String))
			loTable.Columns.Add(Norrilia.Languages.Strings.Value, GetType(String))
			Dim lsDifferentialUnit As String
			' Without units the labels get no suffix; with units the symbol is appended in
			' parentheses after the label.
			If aoDifferential.DifferentialValue.NumericInfo.HasUnits Then
				lsDifferentialUnit = aoDifferential.DifferentialValue.NumericInfo.Unit.ToString(Units.UnitFormat.SymbolInParentheses)
			Else
				lsDifferentialUnit = String.Empty
			End If

			loTable.MinimumCapacity = 5
			Dim loRow As DataRow = loTable.NewRow()
			loRow(eOneLotColumn.Item) = Norrilia.Languages.Strings.Minimum & lsDifferentialUnit
			loRow(eOneLotColumn.Value) = aoDifferential.MinValue.ToString("f1")
			loTable.Rows.Add(loRow)

			loRow = loTable.NewRow()
			loRow(eOneLotColumn.Item) = Norrilia.Languages.Strings.Maximum & lsDifferentialUnit
			loRow(eOneLotColumn.Value) = aoDifferential.MaxValue.ToString("f1")
			loTable.Rows.Add(loRow)

			loRow = loTable.NewRow()
			loRow(eOneLotColumn.Item) = Norrilia.Languages.Strings.Differential & lsDifferentialUnit
			loRow(eOneLotColumn.Value) = aoDifferential.DifferentialValue.ToString("f1")
			loTable.Rows.Add(loRow)

			If aAcceptance.IsEnabled.GetValue Then
				loRow = loTable.Rows.Add()
				loRow(eOneLotColumn.Item) = Norrilia.Languages.Strings.Category
				' The null-conditional gives Nothing instead of throwing when the category key
				' matches no threshold.
				loRow(eOneLotColumn.Value) = aAcceptance.ItemByKey(aoDifferential.CategoryKey.GetValue)?.Name.GetValue
			End If

			If aPricing.IsEnabled.GetValue Then
				Dim loRegion As New System.Globalization.RegionInfo(System.Globalization.CultureInfo.CurrentCulture.Name)
				loRow = loTable.Rows.Add()
				loRow(eOneLotColumn.Item) = String.Format("{0} ({1})", Norrilia.Languages.Strings.PriceAdjustment, loRegion.CurrencySymbol)
				loRow(eOneLotColumn.Value) = String.Format("{0:c}", aoDifferential.PriceAdjustment)
			End If

		Catch ex As Exception
			If (loTable IsNot Nothing) Then
				loTable.Dispose()
			End If
			Instrumentation.AddException(Of DifferentialReports)(ex)
			Throw
		End Try

		Return loTable
	End Function

	''' <summary>
	''' Draws nothing and leaves the chart untouched when no sublot has Differentials.
	''' </summary>
	Public Shared Sub DrawDifferentials(aoChart As ChartEx, aoSublotResults As AnalysisResultsCollection, aoSublotLength As TGSingle, aoDifferentialSpec As SpecThresholdCollection)
		If aoSublotResults.None(Function(item) (item.Differentials IsNot Nothing)) Then
			Exit Sub
		End If

		Dim locsPoints() As Double
		Dim ldHoleValue As Double = aoChart.ChartGroups.Group0.ChartData.Hole
		If aoSublotResults.Count > 0 Then
			ReDim locsPoints(aoSublotResults.Count - 1)
		Else
			locsPoints = Array.Empty(Of Double)()
		End If
		Dim ldBarPosition As Double = 0.5
		Dim ldSublotLength As Double = aoSublotLength.GetValue
		' Each bar is centred in its sublot: with a sublot length of 10, the X values are 5, 15,
		' 25 and so on.
		For tnp As Integer = 0 To locsPoints.Length - 1
			locsPoints(tnp) = ldBarPosition * ldSublotLength
			ldBarPosition += 1
		Next tnp

		aoChart.SuspendPainting()
		aoChart.Initialize(True, Nothing)
		aoChart.ChartArea.Style.BackColor = System.Drawing.Color.White
		aoChart.ChartArea.PlotArea.BackColor = System.Drawing.Color.Linen
		aoChart.ChartGroups.Group0.ChartType = Chart2DTypeEnum.Bar
		aoChart.ChartGroups.Group0.Bar.ClusterWidth = 100
		aoChart.ChartGroups.Group0.Stacked = True

		' One series per threshold; all series share the same X values and are stacked.
		If aoDifferentialSpec.IsEnabled.GetValue Then
			For Each thresh As SpecThreshold In aoDifferentialSpec
				Dim locsFData() As Double
				ReDim locsFData(0 To locsPoints.Length - 1)
				For tnp As Integer = 0 To aoSublotResults.Count - 1
					Dim res As AnalysisResults = aoSublotResults(tnp)
					' If res or its Differentials is Nothing, the comparison yields Nothing, which
					' If treats as False, so that sublot gets the hole value. Each sublot
					' therefore has a real value in at most the series for its own category, and
					' one coloured bar shows.
					If res?.Differentials?.CategoryKey.GetValue = thresh.Key Then
						locsFData(tnp) = res.Differentials.DifferentialValue.GetValue
					Else
						locsFData(tnp) = ldHoleValue
					End If
				Next tnp
				Dim series As C1.Win.C1Chart.ChartDataSeries = aoChart.ChartGroups.Group0.ChartData.SeriesList.AddNewSeries()
				series.X.CopyDataIn(locsPoints)
				series.Y.CopyDataIn(locsFData)
				series.LineStyle.Color = thresh.Color.GetValue
				series.SymbolStyle.Shape = SymbolShapeEnum.None
			Next
		End If

		aoChart.ChartArea.AxisX.Font = New System.Drawing.Font(aoChart.ChartArea.AxisX.Font.FontFamily, 12.0F)
		aoChart.ChartArea.AxisX.GridMajor.Visible = False
		aoChart.ChartArea.AxisX.Min = 0R
		aoChart.ChartArea.AxisX.TickFactorMajor = 2
		aoChart.ChartArea.AxisX.TickFactorMinor = 2
		aoChart.ChartArea.AxisX.Text = Norrilia.Languages.Strings.Location & " " & aoSublotLength.NumericInfo.Unit.ToString(Units.UnitFormat.Symbol)

		aoChart.ChartArea.AxisY.Font = New System.Drawing.Font(aoChart.ChartArea.AxisY.Font.FontFamily, 11.0F)
		' The Y axis is fixed to 0–100, whatever the differential values are.
		aoChart.ChartArea.AxisY.Max = 100
		aoChart.ChartArea.AxisY.Min = 0
		If aoSublotResults.Count > 0 Then
			' First cannot throw here, because the check at the top of the method guarantees that
			' at least one result has Differentials.
			aoChart.ChartArea.AxisY.Text = Norrilia.Languages.Strings.Differential & aoSublotResults.First(Function(item) item.Differentials IsNot Nothing).Differentials.DifferentialValue.NumericInfo.Unit.ToString(Units.UnitFormat.SymbolInParentheses)
		Else
			aoChart.ChartArea.AxisY.Text = Norrilia.Languages.Strings.Differential
		End If

		' MinX and MaxX are read from the series added above, so this must come after the series
		' loop.
		ChartEx.FormatAxisAnnotation(aoChart.ChartArea.AxisX, Math.Abs(aoChart.ChartGroups.Group0.ChartData.MaxX - aoChart.ChartGroups.Group0.ChartData.MinX))
		aoChart.ArrangeElements()
		ChartEx.SetAxisRange(aoChart.ChartArea.AxisX, aoChart.ChartGroups.Group0.ChartData.MinX, aoChart.ChartGroups.Group0.ChartData.MaxX)
		aoChart.FormatAxisAnnotation(AxisIdEnum.X)
		aoChart.ResumePainting()
	End Sub

End Class

''' <summary>
''' Holds statistics for one lot under a filter group. The three category lists are read-only
''' references, so callers fill the same instances rather than replacing them.
''' </summary>
Public NotInheritable Class DataLotSpecificationStats

	Public Sub New()

	End Sub

	''' <summary>
	''' Defaults to an empty string rather than Nothing.
	''' </summary>
	Public Property FilterGroupName() As String = ""

	Private _CategoryNames As New System.Collections.ObjectModel.Collection(Of String)
	Public ReadOnly Property CategoryNames() As System.Collections.ObjectModel.Collection(Of String)
		Get
			Return _CategoryNames
		End Get
	End Property

	Private _CategoryCounts As New System.Collections.ObjectModel.Collection(Of Integer)
	Public ReadOnly Property CategoryCounts() As System.Collections.ObjectModel.Collection(Of Integer)
		Get
			Return _CategoryCounts
		End Get
	End Property

	Private _CategoryPercents As New System.Collections.ObjectModel.Collection(Of Single)
	Public ReadOnly Property CategoryPercents() As System.Collections.ObjectModel.Collection(Of Single)
		Get
			Return _CategoryPercents
		End Get
	End Property

	Public Property TotalCount() As Integer

	Public Property TotalLength() As Single

	Public Property PriceAdjustment() As Double

End Class
