' Draws sublot outlines on a map and keeps one of them highlighted. Update stores the sublots and
' data source, gives every child map the matching legend and the sublots' data view, and rebuilds
' SummaryTable. CreateMapShapes then turns each sublot that has a summary row into a projected
' polygon whose tooltip lists that row's values. Setting CurrentSublotKey redraws a highlight copy
' of the matching polygon and centres the map on it. CreateMapShapes reads SublotResults and
' SummaryTable, so Update must run first.
Imports System.Data
Imports System.Windows
Imports System.Windows.Media
Imports System.Xml
Imports System.Xml.XPath
Imports LORDATIX.GeoFramework
Imports LORDATIX.UI.Win
Imports LORDATIX.Properties
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.Reports

Public NotInheritable Class AnalysisSublotsCoverageVM
	Inherits ContentVM
	Implements IDisposable

	Private disposedValue As Boolean

	''' <summary>
	''' An alpha of 1 leaves the interior almost invisible while still giving it a brush, so only
	''' the blue outline shows.
	''' </summary>
	Private ReadOnly Property UnselectedFill As New Telerik.Windows.Controls.Map.MapShapeFill With
		{
			.Fill = (New SolidColorBrush(System.Windows.Media.Color.FromArgb(1, 0, 0, 0))),
			.StrokeThickness = 2,
			.Stroke = Brushes.DodgerBlue
		}

	''' <summary>
	''' Same near-invisible fill as UnselectedFill, but with an orange-red outline for the highlight
	''' copy in the dynamic layer.
	''' </summary>
	Private ReadOnly Property SelectedFill As New Telerik.Windows.Controls.Map.MapShapeFill With
		{
			.Fill = (New SolidColorBrush(System.Windows.Media.Color.FromArgb(1, 0, 0, 0))),
			.StrokeThickness = 2,
			.Stroke = Brushes.OrangeRed
		}

	Public ReadOnly Property MapVM As MapParentVM
	Public ReadOnly Property CurrentProject As Project
	Public ReadOnly Property CurrentMachineProject As MachineProject
	''' <summary>
	''' Maps each sublot key to its polygon and is cleared on every rebuild; two sublots with the
	''' same key would make Dictionary.Add throw.
	''' </summary>
	Private ReadOnly Property MapSublotViewModels As Dictionary(Of String, PolygonVM)

	Private mSublotResults As Sublots
	Public Property SublotResults As Sublots
		Get
			Return mSublotResults
		End Get
		Private Set(value As Sublots)
			mSublotResults = value
		End Set
	End Property

	Public ReadOnly Property SummaryTable As DataTable = New DataTable()

	Private mMeasurement As eDataSource

	Public Property Measurement As eDataSource
		Get
			Return mMeasurement
		End Get
		Private Set(value As eDataSource)
			If mMeasurement = value Then Return

			mMeasurement = value

		End Set
	End Property

	Private mCurrentSublotKey As String = String.Empty
	Public Property CurrentSublotKey As String
		Get
			Return mCurrentSublotKey
		End Get
		Set(value As String)
			If String.Equals(mCurrentSublotKey, value, StringComparison.Ordinal) Then Return

			mCurrentSublotKey = value
			HighlightCurrentSublot()

		End Set
	End Property

	Public Sub New(ByVal aMapParentViewModel As MapParentVM, ByVal aoProject As Project, ByVal aoMachineProject As MachineProject)
		CurrentProject = aoProject
		CurrentMachineProject = aoMachineProject
		MapVM = aMapParentViewModel

		MapSublotViewModels = New Dictionary(Of String, PolygonVM)()

		' Locks each child map to one fixed source: final coverage for pressure machines, raw data
		' otherwise. SingleOrDefault gives Nothing when that source is absent and throws when it
		' is listed twice.
		For Each Item As MapChildVM In MapVM.MapViewModels
			Item.DataSourceReadOnly = True
			Item.DataSourcesVisibility = Visibility.Collapsed
			Item.AllowDataSelection = False

			If CurrentMachineProject.Category = eMachineCategory.Pressure Then
				Item.SelectedDataSource = Item.DataSourceList.SingleOrDefault(Function(sourceItem) sourceItem.Value = MapChildVM.eSource.FinalCoverage)
			Else
				' displays Raw data
				Item.SelectedDataSource = Item.DataSourceList.SingleOrDefault(Function(sourceItem) sourceItem.Value = MapChildVM.eSource.Raw)
			End If
		Next
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
	End Sub

	Private Sub Dispose(ByVal disposing As Boolean)
		' Makes repeated Dispose calls do nothing.
		If disposedValue Then Return

		If disposing Then
			SummaryTable?.Dispose()
			' Disposes the MapParentVM passed to the constructor, so it cannot be used after this
			' object is disposed.
			MapVM.Dispose()

		End If

		disposedValue = True
	End Sub

	Public Overrides Sub Read(aoReader As IProjectReader2, aoParentNode As XPathNavigator)
		Dim analysisNode As XPathNavigator = Nothing
		' The map view file is opened even without a parent node; analysisNode is then passed to
		' MapVM.Read as Nothing.
		Dim mapNavig As XPathNavigator = aoReader.OpenXPathNavigator("Current Analysis/SublotDetailsMapView.xml.xml")

		If aoParentNode IsNot Nothing Then
			analysisNode = aoParentNode.SelectSingleNode("AnalysisSublotsCoverageVM")
		End If

		MapVM.Read(analysisNode, mapNavig)

	End Sub

	Public Overrides Sub Write(ByVal aoWriter As XmlWriter)
		aoWriter.WriteStartElement("AnalysisSublotsCoverageVM")
		aoWriter.WriteAttributeString("Version", "1")
		MapVM.Write(aoWriter)

		aoWriter.WriteEndElement()
	End Sub

	Public Sub CreateMapShapes()
		MapVM.StaticItems.Clear()
		MapSublotViewModels.Clear()

		Dim toolTipDataTemplate As DataTemplate = WpfResources.TryGetResource(Of DataTemplate)("SublotDetailsTooltip")

		Dim pattern As Telerik.Windows.Controls.Map.ExtendedPropertySet = New Telerik.Windows.Controls.Map.ExtendedPropertySet()
		pattern.RegisterProperty("values", "values", GetType(List(Of String)), Nothing)

		Dim sourceSRS As SpatialReferenceSystem = SublotResults.SpatialReference
		Dim destinationSRS As SpatialReferenceSystem = MapVM.MapSRS
		Dim arrayResult As ArrayResult
		Dim sublotPoly As PolygonVM
		Dim pass As Integer
		Dim flag As Boolean
		Dim item As String
		Dim sublotVals As List(Of String)
		Dim sublotData As Telerik.Windows.Controls.Map.ExtendedData

		For Each aSublot As Sublot In SublotResults.Definitions
			flag = False

			' Linear search for the first row whose SublotKey matches; pass keeps its index, and a
			' sublot with no row gets no polygon.
			For i As Integer = 0 To SummaryTable.Rows.Count - 1
				If CStr(SummaryTable.Rows(i).Item("SublotKey")) = aSublot.Key.GetValue() Then
					pass = i
					flag = True

					Exit For

				End If
			Next

			If flag = True Then
				sublotVals = New List(Of String)()
				sublotData = New Telerik.Windows.Controls.Map.ExtendedData(pattern)

				' Column 0 is skipped. A caption "Pass" + newline + "Count" with value 4 becomes
				' "Pass Count: 4", formatted in the current culture.
				For i As Integer = 1 To SummaryTable.Columns.Count - 1
					item = SummaryTable.Columns(i).Caption.Replace(vbNewLine, " ")
					item = item & ": " & Convert.ToString(SummaryTable.Rows(pass)(i), Globalization.CultureInfo.CurrentCulture)

					sublotVals.Add(item)
				Next

				sublotData.SetValue("values", sublotVals)
				arrayResult = Projection.ArrayConversion(aSublot.ActualEastings.GetValues(), aSublot.ActualNorthings.GetValues(), sourceSRS, destinationSRS)

				' When projection fails, the sublot is left out of both the map and the
				' dictionary.
				If arrayResult.Result = eConversionResult.Success Then
					sublotPoly = New PolygonVM(WpfUtils.CreateMapLocations(arrayResult.X, arrayResult.Y), aSublot.Key.GetValue())
					sublotPoly.ExtendedData = sublotData
					sublotPoly.ShapeFill = UnselectedFill
					' The centre is the mean of the projected vertices, with Y passed first.
					' Vertices X 0,10,10,0 and Y 0,0,20,20 give Location(10, 5).
					sublotPoly.Center = New Telerik.Windows.Controls.Map.Location(arrayResult.Y.Average(), arrayResult.X.Average())
					sublotPoly.ToolTipTemplate = toolTipDataTemplate

					MapVM.StaticItems.Add(sublotPoly)
					MapSublotViewModels.Add(aSublot.Key.GetValue(), sublotPoly)
				End If
			End If
		Next

		' The rebuild replaced every static polygon, so the highlight is re-created from the new
		' ones.
		HighlightCurrentSublot()
	End Sub

	Private Sub HighlightCurrentSublot()
		Dim poly As PolygonVM
		Dim staticPoly As PolygonVM = Nothing

		' Clearing the dynamic layer first keeps at most one highlight. When no polygon's ID
		' matches the key, nothing is highlighted and the centre stays as it was.
		MapVM.DynamicItems.Clear()

		For Each item In MapVM.StaticItems
			poly = TryCast(item, PolygonVM)
			If poly IsNot Nothing AndAlso poly.ID = CurrentSublotKey Then
				staticPoly = poly

				Exit For
			End If
		Next

		If staticPoly IsNot Nothing Then
			Dim dynamicPoly As PolygonVM = New PolygonVM(staticPoly.Points, "highlighter")
			dynamicPoly.Center = staticPoly.Center
			dynamicPoly.ExtendedData = staticPoly.ExtendedData

			dynamicPoly.ShapeFill = SelectedFill
			MapVM.DynamicItems.Add(dynamicPoly)
			MapVM.Center = staticPoly.Center

		End If
	End Sub

	Public Sub Update(aoSublots As Sublots, aiData As eDataSource)
		Dim aResults As AnalysisResultsCollection = Nothing

		SublotResults = aoSublots
		Measurement = aiData

		' One legend, chosen from the machine category and the data source, is shared by every
		' child map.
		Dim machineLegendVM As LegendVM = MapVM.FindLegend(CurrentMachineProject.Category, Measurement)

		For Each childVM As MapChildVM In MapVM.MapViewModels
			childVM.SelectedLegendVM = machineLegendVM

		Next

		For Each childVM As MapChildVM In MapVM.MapViewModels
			childVM.SelectedDataView = aoSublots.DataView
		Next

		' Falls back to the temperature analysis when there is no final coverage analysis for this
		' data source.
		If Not SublotResults.TryGetAnalysis(eCoverageType.FinalCoverage, Measurement, aResults) Then
			SublotResults.TryGetAnalysis(eCoverageType.Temperature, Measurement, aResults)
		End If

		' Rows and columns are cleared so CoverageToTable fills an empty table; the polygons and
		' tooltips only reflect the new table after CreateMapShapes runs.
		SummaryTable.Rows.Clear()
		SummaryTable.Columns.Clear()
		SublotReports.CoverageToTable(CurrentMachineProject.AnalysisSettings, aoSublots, SummaryTable, False)

		MapVM.UpdateModels()
	End Sub

End Class
