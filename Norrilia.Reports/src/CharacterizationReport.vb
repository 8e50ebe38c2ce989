' Builds the outputs of a characterization report. A text export writes a project's machine data
' as a table to a UTF-8 file. A chart view model draws a price-adjustment curve with
' acceptance-category bands along its top edge. Two row sources collect per-sublot differential or
' transverse semivariogram results from filter groups into read-only collections with localized
' column captions. The chart model gets its X range in its constructor, and DrawChart must set the
' Y range before it places the bands at the top of that range. The remaining classes are immutable
' chart data holders that wrap their inputs in read-only collections.
Imports System.Text
Imports LORDATIX
Imports LORDATIX.GeoFramework.CoordinateReferenceSystems
Imports LORDATIX.Reports.Graphics
Imports LORDATIX.Reports.Products
Imports LORDATIX.Reports.ReportTags
Imports LORDATIX.Reports.Tables
Imports LORDATIX.UI.Reports.CharacterizationReports
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Readers
Imports Norrilia.Reports.Graphics
Imports Norrilia.Reports.ReportText

#Region " Text Generator "

''' <summary>
''' Holds only a shared method, and the private constructor keeps it from being instantiated.
''' </summary>
Public NotInheritable Class TextGenerator
	Private Sub New()
	End Sub

	''' <summary>
	''' Returns True when the file was written and False when any step threw, so callers test the
	''' result instead of catching exceptions.
	''' </summary>
	Public Shared Function Create(ByVal aoProject As Project, ByVal aoMachineProject As MachineProject, ByVal aoDataView As MachineDataView, ByVal asTargetFile As String) As Boolean
		Try
			' Rows are converted with the project's primary display coordinate system, so exported
			' coordinates match what the user sees on screen.
			Using loDataTable As DataTable = FileReports.FileToDataTable(aoMachineProject, aoDataView, aoProject.DisplaySRS.PrimarySRS, True)
				' The False argument overwrites an existing target file instead of appending to
				' it; the writer is disposed before the table, closing the file first.
				Using loStream As New IO.StreamWriter(asTargetFile, False, Encoding.UTF8)
					ReportUtils.SaveDataTableToStream(loDataTable, loStream)
				End Using
			End Using
			Return True
		Catch ex As Exception
			' The exception is reported here and not rethrown, so a failed export only shows up
			' through the False result.
			ReportHelpers.HandleException(ex, GetType(TextGenerator))
			Return False
		End Try
	End Function
End Class

#End Region


''' <summary>
''' View model for a chart that plots a price-adjustment step curve and coloured acceptance-category
''' bands across the same X range.
''' </summary>
Public NotInheritable Class AcceptanceAndPricingChartVM
	Inherits ObservableObject


#Region " Properties "

	''' <summary>
	''' The X range and axis titles are plain auto properties with no change notification, so set
	''' them before binding or drawing; the Y range and Visibility notify because DrawChart or the
	''' view changes them later.
	''' </summary>
	Public Property XAxisMin As Double
	Public Property XAxisMax As Double
	Public Property XAxisTitle As String = String.Empty

	Private _YAxisMin As Double
	Public Property YAxisMin As Double
		Get
			Return _YAxisMin
		End Get
		Set
			SetProperty(_YAxisMin, Value, "YAxisMin")
		End Set
	End Property

	Private _YAxisMax As Double
	Public Property YAxisMax As Double
		Get
			Return _YAxisMax
		End Get
		Set
			SetProperty(_YAxisMax, Value, "YAxisMax")
		End Set
	End Property

	Public Property YAxisTitle As String = String.Empty


	''' <summary>
	''' The collection instance never changes, so bindings to it stay valid; DrawChart clears and
	''' refills its contents on each call.
	''' </summary>
	Private _SeriesData As ObjectModel.ObservableCollection(Of ChartScatterSeries)
	Public ReadOnly Property SeriesData As ObjectModel.ObservableCollection(Of ChartScatterSeries)
		Get
			Return _SeriesData
		End Get
	End Property


	Private mVisibility As Windows.Visibility
	Public Property Visibility() As Windows.Visibility
		Get
			Return mVisibility
		End Get
		Set(ByVal value As Windows.Visibility)
			SetProperty(mVisibility, value, "Visibility")
		End Set
	End Property

#End Region


#Region " Constructor "

	''' <summary>
	''' Only the X range is fixed here; the Y range stays zero until DrawChart computes it.
	''' </summary>
	Public Sub New(aMinX As Double, aMaxX As Double)
		XAxisMin = aMinX
		XAxisMax = aMaxX

		_SeriesData = New ObjectModel.ObservableCollection(Of ChartScatterSeries)
	End Sub

#End Region


#Region " Chart Methods "

	''' <summary>
	''' Rebuilds every series from scratch: first the pricing curve, which also sets the Y range,
	''' then one band series per acceptance threshold.
	''' </summary>
	Public Sub DrawChart(aAcceptance As SpecThresholdCollection, aPricing As SpecPricingCollection)
		Dim loPoint As ChartPoint
		Dim loSeries As ChartScatterSeries
		Dim ldblPriceAdjustmentMinYValue As Double = Double.MaxValue
		Dim ldblPriceAdjustmentMaxYValue As Double = Double.MinValue

		' Clearing first means repeated calls replace the old series instead of stacking new ones
		' on top of them.
		SeriesData.Clear()
		If aPricing.IsEnabled.GetValue AndAlso aPricing.Count > 0 Then
			' The capacity 2 + 3n covers both axis ends plus three samples per threshold; e.g.
			' thresholds 10 and 20 on an axis from 0 to 50 give samples 0, 9.99, 10, 10.01, 19.98,
			' 20, 20.02, 50.
			Dim lodblXValues As New List(Of Double)(2 + 3 * aPricing.Count)
			lodblXValues.Add(XAxisMin)
			For Each loSpecPricing As SpecPricing In aPricing
				Dim ldblXValue = loSpecPricing.Threshold.GetValue
				' Sampling just below, at and just above each threshold makes the plotted line
				' show a near-vertical step where the adjustment changes.
				lodblXValues.Add(ldblXValue * 0.999)
				lodblXValues.Add(ldblXValue)
				lodblXValues.Add(ldblXValue * 1.001)

				' The Y range comes from the base prices of the thresholds, not from the
				' adjustments calculated below.
				Dim ldblYValue As Double = loSpecPricing.BasePrice.GetValue
				ldblPriceAdjustmentMinYValue = Math.Min(ldblPriceAdjustmentMinYValue, ldblYValue)
				ldblPriceAdjustmentMaxYValue = Math.Max(ldblPriceAdjustmentMaxYValue, ldblYValue)
			Next
			lodblXValues.Add(XAxisMax)

			Dim loData As New List(Of ChartPoint)(aPricing.Count)
			For Each ldblX As Double In lodblXValues
				' The adjustment is calculated at single precision, so X values are narrowed
				' before the lookup.
				Dim ldblY = aPricing.CalculatePriceAdjustment(CSng(ldblX))
				loPoint = New ChartPoint(ldblX, ldblY)
				loData.Add(loPoint)
			Next

			loSeries = New ChartScatterSeries("", Windows.Media.Colors.Black, loData)
			SeriesData.Add(loSeries)
		Else
			' With pricing disabled or empty, a fixed range of -50 to 50 keeps the axis usable.
			ldblPriceAdjustmentMinYValue = -50
			ldblPriceAdjustmentMaxYValue = 50

			' An empty series is still added, so the chart always has its pricing series at index
			' 0.
			loSeries = New ChartScatterSeries("", Windows.Media.Colors.Black, New List(Of ChartPoint)(0))
			SeriesData.Add(loSeries)
		End If


		' The acceptance bands below are drawn at YAxisMax, so the range must be assigned before
		' that block runs.
		YAxisMax = ldblPriceAdjustmentMaxYValue
		YAxisMin = ldblPriceAdjustmentMinYValue

		If aAcceptance.IsEnabled.GetValue Then
			' The threshold categories in the costing parameter files are a bit misleading. 
			' They are not actually categories for a given threshold but instead represent ranges.
			' Below a threshold you may have category 1 and above the threshold you may have 
			' category 2. Because we want to draw the chart as columns the best we can do is get 
			' the acceptance category at each threshold * 1.001
			' This should ensure that the correct category is returned for each column.
			Dim lodblXValues As New HashSet(Of Single)(2 + 3 * aAcceptance.Count)
			' The set merges sample points that coincide, such as a threshold equal to XAxisMin or
			' two equal thresholds; this matters because the dictionary Add below throws on a
			' duplicate key.
			lodblXValues.Add(CSng(XAxisMin))
			For Each loSpecthreshold As SpecThreshold In aAcceptance
				Dim ldblXValue As Single = loSpecthreshold.Threshold.GetValue
				lodblXValues.Add(ldblXValue * 0.999F)
				lodblXValues.Add(ldblXValue)
				lodblXValues.Add(ldblXValue * 1.001F)
			Next
			lodblXValues.Add(CSng(XAxisMax))

			Dim lodicXValues As New Dictionary(Of Single, String)
			For Each lsngX As Single In lodblXValues
				' Samples that fall into no category are skipped, leaving gaps in the bands.
				Dim loAcceptanceRangeAtXValue As SpecThreshold = aAcceptance.Categorize(lsngX)

				If loAcceptanceRangeAtXValue IsNot Nothing Then
					lodicXValues.Add(lsngX, loAcceptanceRangeAtXValue.Key)
				End If
			Next


			' Every band point sits on the top edge of the Y range, so the bands stay clear of the
			' pricing curve.
			Dim ldblYValue As Double = YAxisMax

			For Each loSpecThreshold As SpecThreshold In aAcceptance
				Dim loData As New List(Of ChartPoint)(aAcceptance.Count)
				' Each threshold gets its own series holding only the samples categorized under
				' its key; a threshold that matches no sample still adds an empty series, which
				' keeps its legend entry.
				For Each loKVP As KeyValuePair(Of Single, String) In lodicXValues.Where(Function(item) item.Value = loSpecThreshold.Key)
					loPoint = New ChartPoint(loKVP.Key, ldblYValue)
					loData.Add(loPoint)
				Next

				Dim loColor As System.Drawing.Color = loSpecThreshold.Color.GetValue
				' The alpha channel of the configured colour is dropped, so bands are always drawn
				' opaque.
				loSeries = New ChartScatterSeries(loSpecThreshold.Name.GetValue, Windows.Media.Color.FromRgb(loColor.R, loColor.G, loColor.B), loData)
				SeriesData.Add(loSeries)
			Next
		End If
	End Sub

#End Region
End Class

''' <summary>
''' Read-only table source listing the differential result and category of each sublot, with column
''' captions that match the current language and display units.
''' </summary>
Public NotInheritable Class AllSublotsDrs
#Region " Public Properties "

	Public ReadOnly Property FilterGroupCaption As String
	Public ReadOnly Property OperationFilterCaption As String
	Public ReadOnly Property StartDistanceCaption As String
	Public ReadOnly Property SublotLengthCaption As String
	Public ReadOnly Property DrsValueCaption As String
	Public ReadOnly Property DrsCategoryCaption As String
	Public ReadOnly Property PriceAdjustmentCaption As String
	Public ReadOnly Property Items As ObjectModel.ReadOnlyCollection(Of SublotDrs)

#End Region

#Region " Constructor "

	Public Sub New(aoFilterLibrary As FilterLibrary, aoFilterGroupAnalyses As IReadOnlyCollection(Of MachineAnalysis), aoSpec As SpecThresholdCollection, aoDisplayUnits As UnitInformation, abSingleLineCaption As Boolean)
		Dim liRecordCount As Integer
		Dim loItems As List(Of SublotDrs)
		' The currency symbol for the price-adjustment caption comes from the region of the
		' current culture.
		Dim loCultureSettings As New Globalization.RegionInfo(Globalization.CultureInfo.CurrentCulture.Name)

		Dim lsLineSplit As String
		' Single-line captions put the unit after a space; otherwise the unit goes on a second
		' line, which suits narrow column headers.
		If abSingleLineCaption Then
			lsLineSplit = " "
		Else
			lsLineSplit = vbCrLf
		End If


#Region " Setup Captions "

		_FilterGroupCaption = Strings.FilterGroupName
		_OperationFilterCaption = Strings.OperationFilter

		'	Caption	Name	Description
		'	Start Distance	SublotXstart	Length from the profile start to the start of the sublot
		'	Sublot Length	SublotLength	Length of the sublot
		'	Differential mm-rms ± (mm-rms)	DRS mm-rms	Differential (DRS)
		'	DRS Category	DRS Category	Category based on DRS values and PAP thresholds
		'	Adjustment ($)	-	Price adjustment factor
		Dim lsDistanceUnit As String = String.Format("({0})", LORDATIX.Units.UnitConversion.Units(aoDisplayUnits.LocationUnit))
		_StartDistanceCaption = String.Format("{0}{1}{2}", Strings.StartDistance, lsLineSplit, lsDistanceUnit)
		_SublotLengthCaption = String.Format("{0}{1}{2}", Strings.SublotLength, lsLineSplit, lsDistanceUnit)

		Dim lsValueUnit As String = String.Format("({0})", LORDATIX.Units.UnitConversion.Units(aoDisplayUnits.Units(eDataSource.TemperatureDifferential)))
		_DrsValueCaption = String.Format("{0}{1}{2}", Strings.Differential, lsLineSplit, lsValueUnit)
		_DrsCategoryCaption = Strings.DifferentialCategory
		_PriceAdjustmentCaption = String.Format("Adjustment ({0})", loCultureSettings.CurrencySymbol)


#End Region


		' Summing the sublot definition counts over all analyses only pre-sizes the list; the rows
		' actually added can differ from this count.
		liRecordCount = (From item1 As MachineAnalysis In aoFilterGroupAnalyses
						 Let item2 = item1.Sublots.Values
						 Select item2.Sum(Function(item3) item3.Definitions.Count)).Sum()

#Region " Fill SublotDrs Data "

		loItems = New List(Of SublotDrs)(liRecordCount)

		For Each loMachineAnalysis As MachineAnalysis In aoFilterGroupAnalyses
			Dim loFilterGroup As FilterGroup = aoFilterLibrary.GetFilterGroup(loMachineAnalysis.SourceFilterGroupKey)
			Dim lsFilterTag As String = loFilterGroup.FolderID.GetValue

			' Only filter groups whose folder ID equals this fixed value contribute rows; analyses
			' from any other group are ignored.
			If lsFilterTag = "3363BC5ED724437287C205E58D10A277" Then
				For Each loKVP As KeyValuePair(Of String, Sublots) In loMachineAnalysis.Sublots
					Dim loResultsCol As AnalysisResultsCollection = Nothing
					' Sublots without a paver-coverage thermal profile analysis produce no rows.
					If loKVP.Value.TryGetAnalysis(eCoverageType.PaverCoverage, eDataSource.ThermalProfileIndex, loResultsCol) Then
						For Each loResult As AnalysisResults In loResultsCol
							' The sublot's dictionary key is used to look up the operation filter,
							' so each key must exist in the library's OperationFilters, or the
							' lookup fails.
							loItems.Add(New SublotDrs(loFilterGroup.Name, aoFilterLibrary.OperationFilters(loKVP.Key).Name.GetValue, loResult.Differentials, aoSpec))
						Next
					End If
				Next
			End If
		Next

#End Region

		' Wrapping the list stops consumers from adding or removing rows after construction.
		_Items = New ObjectModel.ReadOnlyCollection(Of SublotDrs)(loItems)
	End Sub

#End Region
End Class

''' <summary>
''' Read-only table source listing, per sublot, the transverse semivariogram results with their
''' categories; it is built the same way as the differential table but reads a different field of
''' each result.
''' </summary>
Public NotInheritable Class AllSublotsTsi
#Region " Public Properties "

	Public ReadOnly Property FilterGroupCaption As String
	Public ReadOnly Property OperationFilterCaption As String
	Public ReadOnly Property StartDistanceCaption As String
	Public ReadOnly Property SublotLengthCaption As String
	Public ReadOnly Property StandardDeviationCaption As String
	Public ReadOnly Property StandardDeviationCategoryCaption As String
	Public ReadOnly Property TsviCaption As String
	Public ReadOnly Property TsviCategoryCaption As String
	Public ReadOnly Property TsiCaption As String
	Public ReadOnly Property TsiCategoryCaption As String
	Public ReadOnly Property PriceAdjustmentCaption As String
	Public ReadOnly Property Items As ObjectModel.ReadOnlyCollection(Of SublotTsi)

#End Region

#Region " Constructor "

	Public Sub New(aoFilterLibrary As FilterLibrary, aoFilterGroupAnalyses As IReadOnlyCollection(Of MachineAnalysis), aoSpec As SpecTargetSemivariogram, aoDisplayUnits As UnitInformation, abSingleLineCaption As Boolean)
		Dim liRecordCount As Integer
		Dim loItems As List(Of SublotTsi)

		Dim loCultureSettings As New Globalization.RegionInfo(Globalization.CultureInfo.CurrentCulture.Name)

		Dim lsLineSplit As String
		If abSingleLineCaption Then
			lsLineSplit = " "
		Else
			lsLineSplit = vbCrLf
		End If


#Region " Setup Captions "

		_FilterGroupCaption = Strings.FilterGroupName
		_OperationFilterCaption = Strings.OperationFilter

		'	Caption	Name	Description
		'	Start Distance	SublotXstart	Length from the profile start to the start of the sublot
		'	Sublot Length	SublotLength	Length of the sublot
		'	Standard Deviation	StdDevTsvTgt	Standard deviation of the profile samples (contained in the sublot) from the mean of the profile samples contained in the entire test point
		'	Standard Deviation Category	TsiLPcat	Category based on profile standard deviation values and thresholds
		'	TSVI mm-rms/m	TsiLPValue	Transverse Segregation Variability Index 
		'	TSVI Category	TsiLPcat	Category based on Transverse Segregation Variability Index values and TSVI thresholds
		'	TSI mm/m	TsiLCValue	Transverse Segregation Index
		'	TSI Category	TsiLPcat	Category based on Transverse Segregation Index values and TSI thresholds
		'	Adjustment ($)	-	Price adjustment factor
		Dim lsDistanceUnit As String = String.Format("({0})", LORDATIX.Units.UnitConversion.Units(aoDisplayUnits.LocationUnit))
		_StartDistanceCaption = String.Format("{0}{1}{2}", Strings.StartDistance, lsLineSplit, lsDistanceUnit)
		_SublotLengthCaption = String.Format("{0}{1}{2}", Strings.SublotLength, lsLineSplit, lsDistanceUnit)

		' The standard deviation caption takes its unit from the thermal profile index data
		' source.
		Dim lsStdDevUnit As String = String.Format("({0})", LORDATIX.Units.UnitConversion.Units(aoDisplayUnits.Units(eDataSource.ThermalProfileIndex)))
		_StandardDeviationCaption = String.Format("{0}{1}{2}", Strings.StandardDeviation, lsLineSplit, lsStdDevUnit)
		_StandardDeviationCategoryCaption = Strings.TsvStdDevCategory

		_TsviCaption = Strings.TransverseSVIndex
		_TsviCategoryCaption = Strings.TsvIndexCategory

		_TsiCaption = Strings.ThermalSegregationIndex
		_TsiCategoryCaption = Strings.ThermalSegregationCategory

		_PriceAdjustmentCaption = String.Format("Adjustment ({0})", loCultureSettings.CurrencySymbol)


#End Region


		liRecordCount = (From item1 As MachineAnalysis In aoFilterGroupAnalyses
						 Let item2 = item1.Sublots.Values
						 Select item2.Sum(Function(item3) item3.Definitions.Count)).Sum()

#Region " Fill SublotTsi Data "

		loItems = New List(Of SublotTsi)(liRecordCount)

		For Each loMachineAnalysis As MachineAnalysis In aoFilterGroupAnalyses
			Dim loFilterGroup As FilterGroup = aoFilterLibrary.GetFilterGroup(loMachineAnalysis.SourceFilterGroupKey)
			Dim lsFilterTag As String = loFilterGroup.FolderID.GetValue

			If lsFilterTag = "3363BC5ED724437287C205E58D10A277" Then
				For Each loKVP As KeyValuePair(Of String, Sublots) In loMachineAnalysis.Sublots
					Dim loResultsCol As AnalysisResultsCollection = Nothing
					If loKVP.Value.TryGetAnalysis(eCoverageType.PaverCoverage, eDataSource.ThermalProfileIndex, loResultsCol) Then
						For Each loResult As AnalysisResults In loResultsCol
							' Each row gets the transverse semivariogram of its result together
							' with the spec, from which SublotTsi derives its values.
							loItems.Add(New SublotTsi(loFilterGroup.Name, aoFilterLibrary.OperationFilters(loKVP.Key).Name.GetValue, loResult.TransverseSemivariogram, aoSpec))
						Next
					End If
				Next
			End If
		Next

#End Region

		_Items = New ObjectModel.ReadOnlyCollection(Of SublotTsi)(loItems)
	End Sub

#End Region
End Class

''' <summary>
''' Immutable named series of category points; the brush is built once from the colour so views can
''' bind to it directly.
''' </summary>
Public NotInheritable Class ChartCategorySeries
	Public ReadOnly Property Label As String = ""
	Public ReadOnly Property Brush As Windows.Media.SolidColorBrush
	Public ReadOnly Property Data As ObjectModel.ReadOnlyCollection(Of ChartCategoryPoint)

	Public Sub New(aLabel As String, aColor As Windows.Media.Color, aData As IList(Of ChartCategoryPoint))
		Label = aLabel
		Brush = New Windows.Media.SolidColorBrush(aColor)
		' The read-only collection wraps the caller's list without copying it, so later changes to
		' that list appear here.
		Data = New ObjectModel.ReadOnlyCollection(Of ChartCategoryPoint)(aData)
	End Sub
End Class

''' <summary>
''' One pie slice; both the raw colour and a ready-made brush are kept so views can bind to either.
''' </summary>
Public NotInheritable Class ChartPiePoint
	Public ReadOnly Property Title As String = ""
	Public ReadOnly Property Color As Windows.Media.Color
	Public ReadOnly Property Brush As Windows.Media.SolidColorBrush
	Public ReadOnly Property Value As Double

	Public Sub New(aTitle As String, aValue As Double, aColor As Windows.Media.Color)
		Title = aTitle
		Color = aColor
		Value = aValue

		Brush = New Windows.Media.SolidColorBrush(aColor)
	End Sub
End Class

''' <summary>
''' Immutable titled set of pie slices, read-only over the list it was given.
''' </summary>
Public NotInheritable Class ChartPieSeries
	Public ReadOnly Property Title As String = ""
	Public ReadOnly Property Data As ObjectModel.ReadOnlyCollection(Of ChartPiePoint)

	Public Sub New(aTitle As String, aData As IList(Of ChartPiePoint))
		Title = aTitle
		Data = New ObjectModel.ReadOnlyCollection(Of ChartPiePoint)(aData)
	End Sub
End Class
