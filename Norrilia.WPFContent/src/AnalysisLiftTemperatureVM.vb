' Builds the view model for a lift temperature view with two optional sections, DRS and TSI. Each
' section is filled from LiftReports table and pie-chart helpers only when some analysis has
' matching results. A section without data is collapsed, and its table and series stay Nothing.
' DRS starts selected when present, otherwise TSI. Two commands copy a stats table to the
' clipboard as tab-separated text, and ClearData disposes both tables after the base cleanup.
Imports GalaSoft.MvvmLight.CommandWpf
Imports LORDATIX
Imports Norrilia.Common
Imports Norrilia.Reports
Imports System.Data
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Text

Public NotInheritable Class AnalysisLiftTemperatureVM
	Inherits ContentVM

	'Read-Only Fields
	'Read-Only Properties
	Public ReadOnly Property DrsStats As DataTable

	Public ReadOnly Property DrsChartSeries As IReadOnlyCollection(Of ChartPieSeries)

	Public ReadOnly Property DrsVisibility As Visibility

	Public ReadOnly Property DrsSelected As Boolean

	'Read-Only Fields
	'Read-Only Properties
	Public ReadOnly Property TsiStats As DataTable

	Public ReadOnly Property TsiChartSeries As IReadOnlyCollection(Of ChartPieSeries)

	Public ReadOnly Property TsiVisibility As Visibility

	Public ReadOnly Property TsiSelected As Boolean
	'Read-Only Fields
	Private ReadOnly _CopyToClipboardDrs As New RelayCommand(Of Boolean)(AddressOf CopyToClipboardExecuteDrs, False)

	''' <summary>
	''' The Boolean command parameter chooses whether a caption header line precedes the copied
	''' rows.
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
	''' Emits an optional tab-joined caption line, then one line per row built by calling ToString
	''' on every cell. For example, a row holding 3 and 7 becomes "3", a tab, "7" and a line break.
	''' </summary>
	Private Shared Sub CopyToClipboardExecute(abIncludeHeaders As Boolean, aoTable As DataTable)
		Dim loTableText As New StringBuilder()

		If abIncludeHeaders Then
			Dim loHeaders As New List(Of String)()
			For Each loColumn As DataColumn In aoTable.Columns
				loHeaders.Add(loColumn.Caption)
			Next
			loTableText.AppendLine(String.Join(vbTab, loHeaders.ToArray()))
		End If

		For Each loRow As DataRow In aoTable.Rows
			loTableText.Append(loRow(0).ToString())
			For liColIndex As Integer = 1 To loRow.ItemArray.Length - 1
				loTableText.Append(ControlChars.Tab)
				loTableText.Append(loRow(liColIndex).ToString())
			Next
			loTableText.AppendLine()
		Next

		' There is no try/catch here, so any clipboard exception reaches whoever invoked the
		' command.
		Clipboard.SetText(loTableText.ToString())
	End Sub

	''' <summary>
	''' DRS is built first, so its selection flag is already set when the TSI block decides whether
	''' to select itself.
	''' </summary>
	Friend Sub New(aoFilterGroups As KeyedCollection(Of String, FilterGroup), aoTemperatureSpec As DataSpecTemperature, aoAnalyses As IReadOnlyCollection(Of MachineAnalysis), aoDisplayUnits As UnitInformation)
		'DRS
		If aoAnalyses.Any(Function(item) item.HasDrsResults()) Then
			'Stats
			_DrsStats = LiftReports.CreateDrsReport(aoFilterGroups, aoAnalyses, aoTemperatureSpec.DifferentialThresholds, aoTemperatureSpec.DifferentialPricing, aoDisplayUnits)

			'Chart Series
			_DrsChartSeries = LiftReports.CreateDrsChartData(aoFilterGroups, aoAnalyses, aoTemperatureSpec.DifferentialThresholds)
			_DrsVisibility = Visibility.Visible

			_DrsSelected = True
		Else
			_DrsVisibility = Visibility.Collapsed
		End If

		'TSI
		If aoAnalyses.Any(Function(item) item.HasTsiResults()) Then
			'Stats
			_TsiStats = LiftReports.CreateTsiReport(aoFilterGroups, aoAnalyses, aoTemperatureSpec.Semivariogram.TsiSpecification, aoTemperatureSpec.Semivariogram.TsiPricing, aoDisplayUnits)

			'Chart Series
			_TsiChartSeries = LiftReports.CreateTsiChartData(aoFilterGroups, aoAnalyses, aoTemperatureSpec.Semivariogram.TsiSpecification)
			_TsiVisibility = Visibility.Visible

			' TSI is selected only when DRS produced nothing, so at most one section starts
			' selected.
			If Not DrsSelected Then
				_TsiSelected = True
			End If
		Else
			_TsiVisibility = Visibility.Collapsed
		End If

	End Sub

	''' <summary>
	''' Tables of collapsed sections are Nothing and are skipped by the null-conditional calls.
	''' </summary>
	Public Overrides Sub ClearData()
		MyBase.ClearData()
		DrsStats?.Dispose()
		TsiStats?.Dispose()
	End Sub
End Class
