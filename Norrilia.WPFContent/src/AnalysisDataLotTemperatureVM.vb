' Builds the view model for a data-lot temperature view with three optional sections: DRS, TSI and
' IC/pass-count. The constructor fills each section from DataLotReports helpers only when at least
' one analysis carries matching results. A section without data is collapsed, and its table and
' chart stay Nothing. At most one section starts selected: DRS if present, else TSI, else IC. Two
' relay commands copy the DRS or TSI table to the clipboard as tab-separated text, and ClearData
' disposes those two tables after the base cleanup.
Imports System.Text
Imports GalaSoft.MvvmLight.CommandWpf
Imports LORDATIX
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.Reports
Imports System.Data
Imports System.Collections.ObjectModel
Imports System.Windows

Public NotInheritable Class AnalysisDataLotTemperatureVM

	Inherits ContentVM

	'Read-Only Fields
	'Read-Only Properties
	Public ReadOnly Property DrsStats As DataTable

	Public ReadOnly Property DrsChartSeries As IList(Of ChartCategorySeries)

	Public ReadOnly Property DrsVisibility As Visibility

	Public ReadOnly Property DrsSelected As Boolean

	'Read-Only Fields
	'Read-Only Properties
	Public ReadOnly Property TsiStats As DataTable

	Public ReadOnly Property TsiChartSeries As IList(Of ChartCategorySeries)

	Public ReadOnly Property TsiVisibility As Visibility

	Public ReadOnly Property TsiSelected As Boolean

	'Read-Only Fields
	'Read-Only Properties
	Public ReadOnly Property IcAvgStats As DataTable

	Public ReadOnly Property IcAvgVisibility As Visibility

	Public ReadOnly Property IcAvgChartData As LotChartIcTempPassesVM

	Public ReadOnly Property IcAvgSelected As Boolean

	'Read-Only Fields
	Private ReadOnly _CopyToClipboardDrs As New RelayCommand(Of Boolean)(AddressOf CopyToClipboardExecuteDrs, False)

	''' <summary>
	''' The view binds to this command, and its Boolean parameter decides whether a line of column
	''' captions comes before the data rows.
	''' </summary>
	Public ReadOnly Property CopyToClipboardDrs As RelayCommand(Of Boolean)
		Get
			Return _CopyToClipboardDrs
		End Get
	End Property

	Public Sub CopyToClipboardExecuteDrs(abIncludeHeaders As Boolean)
		CopyToClipboardExecute(abIncludeHeaders, DrsStats)
	End Sub

	'Read-Only Fields
	Private ReadOnly _CopyToClipboardTsi As New RelayCommand(Of Boolean)(AddressOf CopyToClipboardExecuteTsi, False)

	Public ReadOnly Property CopyToClipboardTsi As RelayCommand(Of Boolean)
		Get
			Return _CopyToClipboardTsi
		End Get
	End Property

	Public Sub CopyToClipboardExecuteTsi(abIncludeHeaders As Boolean)
		CopyToClipboardExecute(abIncludeHeaders, TsiStats)
	End Sub

	''' <summary>
	''' Writes the caption line when asked, then one line per row with cells joined by tabs. A cell
	''' that is Nothing becomes empty text, so a two-column row holding 5 and Nothing yields "5"
	''' followed by a tab and a line break.
	''' </summary>
	Private Shared Sub CopyToClipboardExecute(abIncludeHeaders As Boolean, aoTable As DataTable)
		Dim loTableText As New StringBuilder()

		If abIncludeHeaders Then
			Dim loHeaders As New List(Of String)(aoTable.Columns.Count)
			For Each loColumn As DataColumn In aoTable.Columns
				loHeaders.Add(loColumn.Caption)
			Next
			loTableText.AppendLine(String.Join(vbTab, loHeaders.ToArray()))
		End If

		For Each loRow As DataRow In aoTable.Rows
			If loRow(0) Is Nothing Then
				loTableText.Append("")
			Else
				loTableText.Append(loRow(0).ToString())
			End If
			For liColIndex As Integer = 1 To loRow.ItemArray.Length - 1
				loTableText.Append(ControlChars.Tab)
				If loRow(liColIndex) Is Nothing Then
					loTableText.Append("")
				Else
					loTableText.Append(loRow(liColIndex).ToString())
				End If
			Next
			loTableText.AppendLine()
		Next

		' Any exception from setting the clipboard is discarded, so a failed copy never escapes
		' the command.
		Try
			Clipboard.SetText(loTableText.ToString())
		Catch
		End Try
	End Sub

	''' <summary>
	''' The sections are built one after another, and each selection check reads flags set earlier
	''' in this constructor, so the DRS, TSI, IC order decides which section starts selected.
	''' </summary>
	Friend Sub New(aoFilterGroups As KeyedCollection(Of String, FilterGroup), aoTemperatureSpec As DataSpecTemperature, aoAnalyses As IReadOnlyCollection(Of MachineAnalysis), aoDisplayUnits As UnitInformation)
		'DRS
		If aoAnalyses.Any(Function(item) item.HasDrsResults()) Then
			_DrsVisibility = Visibility.Visible

			'Stats
			_DrsStats = DataLotReports.CreateDrsReport(aoFilterGroups, aoAnalyses, aoTemperatureSpec.DifferentialThresholds, aoTemperatureSpec.DifferentialPricing, aoDisplayUnits)

			'Chart Series
			_DrsChartSeries = DataLotReports.CreateDrsChartData(aoFilterGroups, aoAnalyses, aoTemperatureSpec.DifferentialThresholds)
			_DrsSelected = True
		Else
			_DrsVisibility = Visibility.Collapsed
		End If

		'TSI
		If aoAnalyses.Any(Function(item) item.HasTsiResults()) Then
			'Stats
			_TsiStats = DataLotReports.CreateTsiReport(aoFilterGroups, aoAnalyses, aoTemperatureSpec.Semivariogram.TsiSpecification, aoTemperatureSpec.Semivariogram.TsiPricing, aoDisplayUnits)

			'Chart Series
			_TsiChartSeries = DataLotReports.CreateTsiChartData(aoFilterGroups, aoAnalyses, eCoverageType.Temperature, eDataSource.All, aoTemperatureSpec.Semivariogram.TsiSpecification)
			_TsiVisibility = Visibility.Visible

			' IcAvgSelected is still False at this point because the IC block runs later, so TSI
			' is selected exactly when DRS was absent.
			If Not DrsSelected AndAlso Not IcAvgSelected Then
				_TsiSelected = True
			End If
		Else
			_TsiVisibility = Visibility.Collapsed
		End If

		' IC & Pass Count
		If aoAnalyses.Any(Function(item) item.OverallResults.GetItem(eCoverageType.PassCount, eDataSource.All) IsNot Nothing) Then
			'table
			_IcAvgStats = DataLotReports.CreateIcTemperaturePassCountReport(aoFilterGroups, aoAnalyses, aoDisplayUnits)
			'chart
			_IcAvgVisibility = Visibility.Visible
			Dim ltData As IList(Of ChartCategorySeries) = DataLotReports.CreateIcTemperatureChartData(aoFilterGroups, aoAnalyses, aoDisplayUnits)
			' The IC chart view model takes one or two series. With one series the second slot is
			' Nothing, and any other count leaves IcAvgChartData as Nothing.
			If ltData.Count = 1 Then
				_IcAvgChartData = New LotChartIcTempPassesVM(ltData(0), Nothing)
			ElseIf ltData.Count = 2 Then
				_IcAvgChartData = New LotChartIcTempPassesVM(ltData(0), ltData(1))
			End If

			If Not DrsSelected AndAlso Not TsiSelected Then
				_IcAvgSelected = True
			End If

		Else
			_IcAvgVisibility = Visibility.Collapsed
		End If
	End Sub

	''' <summary>
	''' The null-conditional calls skip the tables of sections that were collapsed and never
	''' created.
	''' </summary>
	Public Overrides Sub ClearData()
		MyBase.ClearData()
		DrsStats?.Dispose()
		TsiStats?.Dispose()
	End Sub
End Class
