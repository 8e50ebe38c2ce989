' Builds quality-control line charts on a C1 WPF chart from per-sublot analysis results. DrawChart
' first sets up the axes, titles and plot areas for the chosen chart kind, then calls AddData.
' AddData fills the ChartData with one series of per-sublot values, plus flat limit lines drawn
' from the machine's specification. Each value is placed at the midpoint of its sublot along the
' distance axis, using the fixed sublot length from the analysis settings. For speed and
' temperature charts, when any analysis holds pass-count data, a second plot area with its own Y
' axis is stacked below the first, and AddData sends the pass-count series to that axis.
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.Languages

Public NotInheritable Class QualityControlCharts

#Region "Properties"

    ''' <summary>
    ''' Supplies the sublot length (distance axis unit and X spacing) and the per-data-source
    ''' specification used for axis units and limit lines.
    ''' </summary>
    Private ReadOnly Property AnalysisSettings As MachineAnalysisSettings

    ''' <summary>
    ''' Per-sublot analysis results; its Definitions give the order of sublots along the distance
    ''' axis.
    ''' </summary>
    Private ReadOnly Property Results As Sublots

#End Region

#Region "Init/Cleanup"

    ''' <summary>
    ''' Creates a new <see cref="QualityControlCharts"/>.
    ''' </summary>
    ''' <param name="aoAnalysisSettings">The <see cref="MachineAnalysisSettings"/></param>
    ''' <param name="aoResults">The <see cref="Sublots"/></param>
    Public Sub New(aoAnalysisSettings As MachineAnalysisSettings, aoResults As Sublots)
        MyBase.New()
        ' Both references are kept and only read later by DrawChart and AddData.
        Me.AnalysisSettings = aoAnalysisSettings
        Me.Results = aoResults
    End Sub

#End Region

#Region "Public"

    ''' <summary>
    ''' Shared overload taking a chart kind, so it does not replace Object.ToString; DrawChart calls
    ''' it to build the differential axis title. Kinds without a case give an empty string.
    ''' </summary>
    Public Shared Function ToString(aiChart As eQualityControlChart) As String

        Select Case aiChart

            Case eQualityControlChart.eDifferential

                Return Strings.Differential

            Case eQualityControlChart.eSemivariogram

                Return Strings.ThermalSegregationIndex

            Case eQualityControlChart.eSpeed

                Return Strings.QualityControlSpeed

            Case eQualityControlChart.eTemperature

                Return Strings.QualityControlTemperature

            Case Else

                Return ""

        End Select

    End Function

    ''' <summary>
    ''' Configures aoView and then fills aoData through AddData, so the layout, including the "y2"
    ''' axis, exists before any series refers to it. Each call adds new row definitions, plot areas
    ''' and axes to aoView, so it is meant for a freshly created view.
    ''' </summary>
    Public Sub DrawChart(aiChart As eQualityControlChart, aoView As C1.WPF.C1Chart.ChartView, aoData As C1.WPF.C1Chart.ChartData)

        If aoView Is Nothing Then
            Throw New ArgumentNullException("aoView")
        End If

        aoView.AxisX.MajorGridStroke = System.Windows.Media.Brushes.Gainsboro
        aoView.AxisX.MajorGridStrokeThickness = 1
        ' Thousands separator with no decimals, e.g. 12500 shows as 12,500 (separator depends on
        ' culture).
        aoView.AxisX.AnnoFormat = "#,0"
        aoView.AxisX.FontSize = 14
        aoView.AxisX.Min = 0
        ' The distance title carries the unit symbol of the configured sublot length, which is
        ' also the unit of the X values AddData computes.
        aoView.AxisX.Title = CreateAxisTitle(Strings.Distance & " " & AnalysisSettings.SublotLength.NumericInfo.Unit.ToString(LORDATIX.Units.UnitFormat.Symbol), System.Windows.HorizontalAlignment.Center)

        aoView.AxisY.FontSize = 14
        aoView.AxisY.MajorGridStroke = System.Windows.Media.Brushes.Gainsboro
        aoView.AxisY.MajorGridStrokeThickness = 1
        aoView.AxisY.MinScale = 1

        ' Only the Y title depends on the chart kind; the semivariogram title has no unit
        ' appended.
        If aiChart = eQualityControlChart.eSpeed Then

            Dim loSpeedSpec As DataSpec = Nothing
            AnalysisSettings.Specification.TryGetValue(eDataSource.Speed, loSpeedSpec)
            ' The unit shown is the unit of the overall minimum in the work specification, if there is one.
            aoView.AxisY.Title = CreateAxisTitle(Strings.Mean & " " & Strings.MapRollerSpeed & " " & loSpeedSpec?.Overall.MinValue.NumericInfo.Unit.ToString(LORDATIX.Units.UnitFormat.Symbol), System.Windows.HorizontalAlignment.Center)

        ElseIf aiChart = eQualityControlChart.eTemperature Then

            Dim loTemperatureSpec As DataSpec = Nothing
            AnalysisSettings.Specification.TryGetValue(eDataSource.SurfaceTemperature, loTemperatureSpec)
            aoView.AxisY.Title = CreateAxisTitle(Strings.Mean & " " & Strings.MapSurfaceTemperature & " " & loTemperatureSpec.Overall.MinValue.NumericInfo.Unit.ToString(LORDATIX.Units.UnitFormat.Symbol), System.Windows.HorizontalAlignment.Center)

        ElseIf aiChart = eQualityControlChart.eDifferential Then

            ' The differential title takes its unit from the first differential threshold of the
            ' surface-temperature specification.
            Dim loSpec As DataSpecTemperature = Nothing
            AnalysisSettings.Specification.TryGetValue(eDataSource.SurfaceTemperature, loSpec)

            aoView.AxisY.Title = CreateAxisTitle(Strings.Mean & " " & ToString(eQualityControlChart.eDifferential) & " " & loSpec.DifferentialThresholds.First.Threshold.NumericInfo.Unit.ToString(LORDATIX.Units.UnitFormat.Symbol), System.Windows.HorizontalAlignment.Center)

        ElseIf aiChart = eQualityControlChart.eSemivariogram Then

            aoView.AxisY.Title = CreateAxisTitle(Strings.ThermalSegregationIndex, System.Windows.HorizontalAlignment.Center)

        End If

        ' Top plot area for the main series. If the pass-count rows below are added, the two
        ' 0.5-star rows share the remaining height equally around a fixed 20-unit spacer row.
        Dim loRowDefinition As New C1.WPF.C1Chart.PlotAreaRowDefinition
        loRowDefinition.Height = New System.Windows.GridLength(0.5, System.Windows.GridUnitType.Star)

        aoView.PlotAreaRowDefinitions.Add(loRowDefinition)

        Dim loPlotArea As New C1.WPF.C1Chart.PlotArea
        loPlotArea.Row = 0
        loPlotArea.Stroke = System.Windows.Media.Brushes.Black

        aoView.PlotAreas.Add(loPlotArea)

        If aiChart = eQualityControlChart.eSpeed OrElse aiChart = eQualityControlChart.eTemperature Then

            ' Same test as in AddData, so the "y2" axis is created exactly when the pass-count
            ' series that targets it will be added.
            If Results.Analyses.Any(Function(item) item.Value.ContainsDataType(eDataSource.PassCount)) Then

                loRowDefinition = New C1.WPF.C1Chart.PlotAreaRowDefinition
                loRowDefinition.Height = New Windows.GridLength(20)

                aoView.PlotAreaRowDefinitions.Add(loRowDefinition)

                loPlotArea = New C1.WPF.C1Chart.PlotArea
                loPlotArea.Row = 1

                aoView.PlotAreas.Add(loPlotArea)

                loRowDefinition = New C1.WPF.C1Chart.PlotAreaRowDefinition
                loRowDefinition.Height = New System.Windows.GridLength(0.5, System.Windows.GridUnitType.Star)

                aoView.PlotAreaRowDefinitions.Add(loRowDefinition)

                loPlotArea = New C1.WPF.C1Chart.PlotArea
                loPlotArea.Row = 2
                loPlotArea.Stroke = System.Windows.Media.Brushes.Black

                aoView.PlotAreas.Add(loPlotArea)

                ' Extra Y axis for pass count; PlotAreaIndex 2 ties it to the bottom plot area,
                ' and the series in AddData finds it by the name "y2".
                Dim loAxis As New C1.WPF.C1Chart.Axis

                loAxis.Name = "y2"
                loAxis.PlotAreaIndex = 2
                loAxis.MajorGridStroke = System.Windows.Media.Brushes.Gainsboro
                loAxis.MajorGridStrokeThickness = 1
                loAxis.AnnoFormat = "#"
                loAxis.FontSize = 14
                loAxis.Min = 0
                loAxis.Origin = 0
                loAxis.Title = Strings.Mean & " " & Strings.MapPassCount
                aoView.Axes.Add(loAxis)

            End If

        End If

        AddData(aoData, aiChart)

    End Sub

#End Region

#Region "Private"

    ''' <summary>
    ''' Each branch follows the same recipe: pick the analysis for the chart's data source, build
    ''' X/Y collections over the sublot definitions, add them as one series, then add specification
    ''' limit lines across the X range the series covers.
    ''' </summary>
    Private Sub AddData(aoData As C1.WPF.C1Chart.ChartData, aiChart As eQualityControlChart)

        Dim liOrder As Integer

        Dim liCount As Integer

        ' Read once; every X coordinate is a multiple of this length.
        Dim ldSublotLength As Double = Me.AnalysisSettings.SublotLength.GetValue

        Dim loSourceAnalysisResults As AnalysisResultsCollection = Nothing

        If aiChart = eQualityControlChart.eDifferential Then

            Dim loSpec As DataSpecTemperature = Nothing

            ' Whole-coverage analysis is preferred; device coverage is the fallback when no
            ' whole-coverage analysis exists.
            If Not Me.Results.TryGetAnalysis(eCoverageType.eEntire, eDataSource.SurfaceTemperature, loSourceAnalysisResults) Then
                Me.Results.TryGetAnalysis(eCoverageType.eDevice, eDataSource.SurfaceTemperature, loSourceAnalysisResults)
            End If

            ' With no analysis or an empty one, the count is 0 and neither a data series nor limit
            ' lines are added for this chart.
            liCount = If(loSourceAnalysisResults?.Count, 0)

            If liCount > 0 Then

                Dim loXValues As New System.Windows.Media.DoubleCollection(liCount)
                Dim loYValues As New System.Windows.Media.DoubleCollection(liCount)

                ' liOrder counts every definition, including sublots without a result, so later
                ' sublots keep their true position and gaps stay visible.
                liOrder = 1

                For Each loSublot As Sublot In Me.Results.Definitions

                    If loSourceAnalysisResults.ContainsTag(loSublot.Key.GetValue) Then

                        ' Midpoint of the sublot: with a sublot length of 50 and liOrder 3, X = 50
                        ' × 2.5 = 125, the centre of the span 100–150.
                        loXValues.Add(ldSublotLength * (liOrder - 0.5))
                        loYValues.Add(loSourceAnalysisResults.GetItem(loSublot.Key.GetValue).Differentials.DifferentialValue.GetValue)

                    End If

                    liCount += 1
                    liOrder += 1

                Next

                aoData.Children.Add(New C1.WPF.C1Chart.XYDataSeries With {.XValues = loXValues, .Values = loYValues})

                ' Differential limits are drawn only when quality control is active in the
                ' surface-temperature specification; the threshold overload further requires the
                ' threshold collection to be enabled.
                If Me.AnalysisSettings.Specification.TryGetValue(eDataSource.SurfaceTemperature, loSpec) AndAlso loSpec.QualityControl.IsActive Then

                    ' Limit lines need only the first and last X of the data, so a flat line spans
                    ' exactly the plotted sublots.
                    loXValues = New System.Windows.Media.DoubleCollection({loXValues.First, loXValues.Last})
                    loXValues.Freeze()

                    AddThresholds(aoData, loSpec.DifferentialThresholds, loXValues)

                End If

            End If

        ElseIf aiChart = eQualityControlChart.eSemivariogram Then

            Dim loSpec As DataSpecTemperature = Nothing

            If Not Me.Results.TryGetAnalysis(eCoverageType.eEntire, eDataSource.SurfaceTemperature, loSourceAnalysisResults) Then
                Me.Results.TryGetAnalysis(eCoverageType.eDevice, eDataSource.SurfaceTemperature, loSourceAnalysisResults)
            End If

            liCount = If(loSourceAnalysisResults?.Count, 0)

            If liCount > 0 Then

                Dim loXValues As New System.Windows.Media.DoubleCollection(liCount)
                Dim loYValues As New System.Windows.Media.DoubleCollection(liCount)

                liOrder = 1

                For Each loSublot As Sublot In Me.Results.Definitions

                    If loSourceAnalysisResults.ContainsTag(loSublot.Key.GetValue) Then

                        loXValues.Add(ldSublotLength * (liOrder - 0.5))
                        ' Y is the thermal segregation index of the sublot's transverse
                        ' semivariogram.
                        loYValues.Add(loSourceAnalysisResults.GetItem(loSublot.Key.GetValue).TransverseSemivariogram.Tsi.GetValue)

                    End If

                    liCount += 1
                    liOrder += 1

                Next

                aoData.Children.Add(New C1.WPF.C1Chart.XYDataSeries With {.XValues = loXValues, .Values = loYValues})

                If Me.AnalysisSettings.Specification.TryGetValue(eDataSource.SurfaceTemperature, loSpec) Then

                    loXValues = New System.Windows.Media.DoubleCollection({loXValues.First, loXValues.Last})
                    loXValues.Freeze()

                    ' The semivariogram overload decides for itself whether limits are active.
                    AddThresholds(aoData, loSpec.Semivariogram, loXValues)

                End If

            End If

        ElseIf aiChart = eQualityControlChart.eSpeed Then

            Dim loSpec As DataSpec = Nothing

            If Not Me.Results.TryGetAnalysis(eCoverageType.eEntire, eDataSource.Speed, loSourceAnalysisResults) Then
                Me.Results.TryGetAnalysis(eCoverageType.eDevice, eDataSource.Speed, loSourceAnalysisResults)
            End If

            liCount = loSourceAnalysisResults.Count

            If liCount > 0 Then

                Dim loXValues As New System.Windows.Media.DoubleCollection(liCount)
                Dim loYValues As New System.Windows.Media.DoubleCollection(liCount)

                liOrder = 1

                For Each loSublot As Sublot In Me.Results.Definitions

                    If loSourceAnalysisResults.ContainsTag(loSublot.Key.GetValue) Then

                        loXValues.Add(ldSublotLength * (liOrder - 0.5))
                        ' Speed uses the sublot's mean value, with its range limits from the speed
                        ' specification.
                        loYValues.Add(loSourceAnalysisResults.GetItem(loSublot.Key.GetValue).Statistics.Mean.GetValue)

                    End If

                    liCount += 1
                    liOrder += 1

                Next

                aoData.Children.Add(New C1.WPF.C1Chart.XYDataSeries With {.XValues = loXValues, .Values = loYValues})

                If Me.AnalysisSettings.Specification.TryGetValue(eDataSource.Speed, loSpec) Then

                    loXValues = New System.Windows.Media.DoubleCollection({loXValues.First, loXValues.Last})
                    loXValues.Freeze()

                    AddThresholds(aoData, loSpec.QualityControl, loXValues)

                End If

            End If

        ElseIf aiChart = eQualityControlChart.eTemperature Then

            Dim loSpec As DataSpec = Nothing

            If Not Me.Results.TryGetAnalysis(eCoverageType.eEntire, eDataSource.SurfaceTemperature, loSourceAnalysisResults) Then
                Me.Results.TryGetAnalysis(eCoverageType.eDevice, eDataSource.SurfaceTemperature, loSourceAnalysisResults)
            End If

            liCount = If(loSourceAnalysisResults?.Count, 0)

            If liCount > 0 Then

                Dim loXValues As New System.Windows.Media.DoubleCollection(liCount)
                Dim loYValues As New System.Windows.Media.DoubleCollection(liCount)

                liOrder = 1

                For Each loSublot As Sublot In Me.Results.Definitions

                    If loSourceAnalysisResults.ContainsTag(loSublot.Key.GetValue) Then

                        loXValues.Add(ldSublotLength * (liOrder - 0.5))
                        ' Temperature mirrors speed but reads surface-temperature results and
                        ' limits.
                        loYValues.Add(loSourceAnalysisResults.GetItem(loSublot.Key.GetValue).Statistics.Mean.GetValue)

                    End If

                    liCount += 1
                    liOrder += 1

                Next

                aoData.Children.Add(New C1.WPF.C1Chart.XYDataSeries With {.XValues = loXValues, .Values = loYValues})

                If Me.AnalysisSettings.Specification.TryGetValue(eDataSource.SurfaceTemperature, loSpec) Then

                    loXValues = New System.Windows.Media.DoubleCollection({loXValues.First, loXValues.Last})
                    loXValues.Freeze()

                    AddThresholds(aoData, loSpec.QualityControl, loXValues)

                End If

            End If

        End If

        If aiChart = eQualityControlChart.eSpeed OrElse aiChart = eQualityControlChart.eTemperature Then

            ' Pass count is drawn as an extra series below speed or temperature, under the same
            ' condition DrawChart uses to create its plot area and axis.
            If Me.Results.Analyses.Any(Function(item) item.Value.ContainsDataType(eDataSource.PassCount)) Then

                If Not Me.Results.TryGetAnalysis(eCoverageType.eEntire, eDataSource.PassCount, loSourceAnalysisResults) Then
                    Me.Results.TryGetAnalysis(eCoverageType.eDevice, eDataSource.PassCount, loSourceAnalysisResults)
                End If

                liCount = If(loSourceAnalysisResults?.Count, 0)

                If liCount > 0 Then

                    Dim loXValues As New System.Windows.Media.DoubleCollection(liCount)
                    Dim loYValues As New System.Windows.Media.DoubleCollection(liCount)


                    liOrder = 1
                    Dim liSublotId As Integer = 0

                    For Each loSublot As Sublot In Me.Results.Definitions

                        If loSourceAnalysisResults.ContainsTag(loSublot.Key.GetValue) Then

                            loXValues.Add(ldSublotLength * (liOrder - 0.5))
                            loYValues.Add(loSourceAnalysisResults.GetItem(loSublot.Key.GetValue).Statistics.Mean.GetValue)

                        End If

                        liSublotId += 1
                        liOrder += 1

                    Next

                    ' Routed to the "y2" axis, which DrawChart bound to the bottom plot area; no
                    ' limit lines are drawn for pass count.
                    aoData.Children.Add(New C1.WPF.C1Chart.XYDataSeries With {.XValues = loXValues, .Values = loYValues, .AxisY = "y2"})

                    loXValues = New System.Windows.Media.DoubleCollection({loXValues.First, loXValues.Last})
                    loXValues.Freeze()

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Range specification: a line for the minimum and a line for the maximum, each only when its
    ''' comparison is not None, so a one-sided range draws one line.
    ''' </summary>
    Private Shared Sub AddThresholds(aoData As C1.WPF.C1Chart.ChartData, aoTarget As SpecTargetRange, aoXValues As System.Windows.Media.DoubleCollection)

        If aoTarget Is Nothing Then

            Return

        End If

        If aoTarget.MinComparison.GetValue <> eComparison.None Then

            AddThreshold(aoData, aoTarget.MinValue.GetValue, aoXValues)

        End If

        If aoTarget.MaxComparison.GetValue <> eComparison.None Then

            AddThreshold(aoData, aoTarget.MaxValue.GetValue, aoXValues)

        End If

    End Sub

    ''' <summary>
    ''' Draws one line for each TSI threshold, and none when the target is missing or inactive.
    ''' </summary>
    Private Shared Sub AddThresholds(aoData As C1.WPF.C1Chart.ChartData, aoTarget As SpecTargetSemivariogram, aoXValues As System.Windows.Media.DoubleCollection)

        If aoTarget Is Nothing OrElse Not aoTarget.IsActive Then

            Return

        End If

        For Each loItem As SpecThreshold In aoTarget.TsiSpecification

            AddThreshold(aoData, loItem.Threshold.GetValue, aoXValues)

        Next

    End Sub

    ''' <summary>
    ''' Draws one line for each threshold in the collection, and none when it is missing or not
    ''' enabled.
    ''' </summary>
    Private Shared Sub AddThresholds(aoData As C1.WPF.C1Chart.ChartData, aoTarget As SpecThresholdCollection, aoXValues As System.Windows.Media.DoubleCollection)

        If aoTarget Is Nothing OrElse Not aoTarget.IsEnabled.GetValue Then

            Return

        End If

        For Each loItem As SpecThreshold In aoTarget

            AddThreshold(aoData, loItem.Threshold.GetValue, aoXValues)

        Next

    End Sub

    ''' <summary>
    ''' A limit line is a two-point series at constant height. With X values {25, 475} and a value
    ''' of 140, it runs from (25, 140) to (475, 140). The same frozen X collection is passed to
    ''' every line of one chart.
    ''' </summary>
    Private Shared Sub AddThreshold(aoData As C1.WPF.C1Chart.ChartData, afValue As Double, aoXValues As System.Windows.Media.DoubleCollection)

        Dim loYValues As New System.Windows.Media.DoubleCollection({afValue, afValue})

        ' Freezing makes the collection unmodifiable once it is handed to the chart.
        loYValues.Freeze()

        aoData.Children.Add(New C1.WPF.C1Chart.XYDataSeries With {.XValues = aoXValues, .Values = loYValues})

    End Sub

    ''' <summary>
    ''' Axis titles are Labels rather than plain strings so they can use a larger font (17) than the
    ''' axis annotations (14).
    ''' </summary>
    Private Shared Function CreateAxisTitle(asText As String, aiHorizontalAlignment As System.Windows.HorizontalAlignment) As System.Windows.Controls.Label

        Return New System.Windows.Controls.Label With {.Content = asText, .FontSize = 17, .HorizontalAlignment = aiHorizontalAlignment}

    End Function

#End Region

End Class
