' Turns semivariogram analysis results into report charts and DataTables through shared methods
' only. DrawStandard plots a fitted curve built by ToDataTable plus bars for the measured lags.
' DrawTransverse draws bars with a statistics subtitle, and DrawTsi draws per-sublot segregation
' bars on a C1 chart, coloured by category. The table builders either append rows to a table the
' caller supplies and may reuse across calls, or return a new table: category counts and
' percentages, or statistic/value pairs for one sublot. Each method's catch disposes what it
' created so far, passes the exception to AddException and rethrows it with its stack trace.
Imports DevExpress.Utils
Imports DevExpress.XtraCharts
Imports System.Linq
Imports LORDATIX
Imports LORDATIX.UI.Win
Imports LORDATIX.Units
Imports LORDATIX.Properties
Imports Norrilia.Common
Imports Norrilia.Common.Instrumentation
Imports Norrilia.Languages
Imports System.Globalization
Imports System.Drawing

''' <summary>
''' Declared NotInheritable with a private constructor, so it is never instantiated or derived from;
''' every member is Shared.
''' </summary>
Public NotInheritable Class Semivariogram

    ''' <summary>
    ''' Private, so callers cannot create an instance.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "Reports Section"
    'Main method to draw semivariogram line and points
    Public Shared Sub DrawStandard(ByVal aoChart As DXChartEx, ByVal aoResults As SVGResults)
        ' Starts as Nothing so the catch can tell whether the table was created before the
        ' failure.
        Dim loDataTable As DataTable = Nothing
        Dim loSVSeries As Series = Nothing
        Dim loXYDiagram As XYDiagram

        ' Clearing first lets repeated calls on the same chart replace the previous plot instead
        ' of adding to it.
        aoChart.Series.Clear()
        aoChart.Legend.Visibility = DefaultBoolean.True

        Try

            ' The fitted curve is drawn only when fitted lags exist; with none, the chart shows
            ' just the measured bars.
            If aoResults.FittedLagDistances.Length > 0 Then
                ' ToDataTable puts lag distance in column 0 and the fitted value in column 1, and
                ' the series below binds to those columns by name.
                loDataTable = ToDataTable(aoResults)
                aoChart.DataSource = loDataTable
                loSVSeries = New Series(String.Empty, ViewType.Line)
                loSVSeries.LabelsVisibility = DefaultBoolean.True
                ' The cast holds because the series was created with ViewType.Line, whose view is
                ' a LineSeriesView.
                CType(loSVSeries.View, LineSeriesView).MarkerVisibility = DefaultBoolean.True
                loSVSeries.ArgumentScaleType = ScaleType.Numerical
                loSVSeries.ArgumentDataMember = loDataTable.Columns(0).ColumnName
                loSVSeries.ValueScaleType = ScaleType.Numerical
                ' One value member per point, taken from the fitted semivariogram column.
                loSVSeries.ValueDataMembers.AddRange(New String() {loDataTable.Columns(1).ColumnName})
                aoChart.Series.Add(loSVSeries)
            End If


            'Add points into chart
            loSVSeries = New Series(String.Empty, ViewType.Bar)
            ' The variable now holds the bar series, so a failure from here on makes the catch
            ' dispose this series, not the line series the chart already owns.
            loSVSeries.LabelsVisibility = DefaultBoolean.True
            loSVSeries.ArgumentScaleType = ScaleType.Numerical
            loSVSeries.ValueScaleType = ScaleType.Numerical

            ' Pairs the i-th lag with the i-th semivariogram value, so SVGValues must be at least
            ' as long as LagDistances; with no lags the loop runs zero times and an empty bar
            ' series is added.
            For lnLDIndex As Int32 = 0 To aoResults.LagDistances.Length - 1
                loSVSeries.Points.Add(New SeriesPoint(aoResults.LagDistances.GetValue(lnLDIndex), New Double() {aoResults.SVGValues.GetValue(lnLDIndex)}))
            Next

            aoChart.Series.Add(loSVSeries)

        Catch ex As Exception
            ' Only objects created before the failure are disposed; the exception then goes to
            ' AddException and is rethrown unchanged.
            If loSVSeries IsNot Nothing Then
                loSVSeries.Dispose()
            End If

            If loDataTable IsNot Nothing Then
                loDataTable.Dispose()
            End If

            AddException(Of Semivariogram)(ex)
            Throw
        End Try


        ' Read after the series are added, since both the Line and Bar views use an XY diagram;
        ' the cast fails if the chart holds some other diagram type.
        loXYDiagram = CType(aoChart.Diagram, XYDiagram)

        loXYDiagram.AxisX.GridLines.Visible = True

        'Axis label properties
        loXYDiagram.AxisX.Label.EnableAntialiasing = DefaultBoolean.True
        loXYDiagram.AxisX.Label.Font = New System.Drawing.Font(loXYDiagram.AxisX.Label.Font.FontFamily, 11)
        ' Builds a numeric pattern from the unit's decimal digits, e.g. DecimalDigits = 2 gives
        ' "{V:F2}", so a lag of 12.345 is labelled 12.35.
        loXYDiagram.AxisX.Label.TextPattern = String.Format("{{V:F{0}}}", aoResults.LagDistances.NumericInfo.Unit.DecimalDigits)
        ' Hiding, rotating and staggering are all turned off, so every label stays visible,
        ' upright and in one row.
        loXYDiagram.AxisX.Label.ResolveOverlappingOptions.AllowHide = False
        loXYDiagram.AxisX.Label.ResolveOverlappingOptions.AllowRotate = False
        loXYDiagram.AxisX.Label.ResolveOverlappingOptions.AllowStagger = False

        'Generic axis properties
        loXYDiagram.AxisX.MinorCount = 1
        'X axis range
        loXYDiagram.AxisX.WholeRange.Auto = True
        ' With zero side margins, the automatic range ends at the outermost data points instead of
        ' being padded.
        loXYDiagram.AxisX.WholeRange.AutoSideMargins = False
        loXYDiagram.AxisX.WholeRange.SideMarginsValue = 0.0

        'X axis title
        loXYDiagram.AxisX.Title.EnableAntialiasing = DefaultBoolean.False
        loXYDiagram.AxisX.Title.Font = New System.Drawing.Font(loXYDiagram.AxisX.Title.Font.FontFamily, 12)
        ' The name and the unit abbreviation are joined with no separator, so any spacing must
        ' come from the strings themselves.
        loXYDiagram.AxisX.Title.Text = String.Format("{0}{1}", Strings.LagDistance, aoResults.LagDistances.NumericInfo.Unit.ToString(UnitFormat.Abbreviation))
        ' The text is still set, so making the title visible needs only this flag.
        loXYDiagram.AxisX.Title.Visibility = DefaultBoolean.False

        'Axis label properties
        loXYDiagram.AxisY.Label.EnableAntialiasing = DefaultBoolean.True
        loXYDiagram.AxisY.Label.Font = New System.Drawing.Font(loXYDiagram.AxisY.Label.Font.FontFamily, 11)
        loXYDiagram.AxisY.Label.ResolveOverlappingOptions.AllowHide = False
        loXYDiagram.AxisY.Label.ResolveOverlappingOptions.AllowRotate = False
        loXYDiagram.AxisY.Label.ResolveOverlappingOptions.AllowStagger = False

        'Generic axis properties
        loXYDiagram.AxisY.MinorCount = 1
        ' Keeps zero on the Y axis even when every value lies far above it.
        loXYDiagram.AxisY.WholeRange.AlwaysShowZeroLevel = True
        loXYDiagram.AxisY.WholeRange.Auto = True
        loXYDiagram.AxisY.WholeRange.AutoSideMargins = False
        loXYDiagram.AxisY.WholeRange.SideMarginsValue = 0.0

        'Y axis title
        loXYDiagram.AxisY.Title.EnableAntialiasing = DefaultBoolean.False
        loXYDiagram.AxisY.Title.Font = New System.Drawing.Font(loXYDiagram.AxisY.Title.Font.FontFamily, 12)
        loXYDiagram.AxisY.Title.Text = Strings.Semivariogram
        loXYDiagram.AxisY.Title.Visibility = DefaultBoolean.False

        ' Rendering comes first, then each axis gets the DXChartEx range call followed by the
        ' annotation format call.
        aoChart.Render()

        DXChartEx.SetAxisRange(loXYDiagram.AxisX)
        DXChartEx.SetAxisRange(loXYDiagram.AxisY)

        DXChartEx.FormatAxisAnnotation(loXYDiagram.AxisX)
        DXChartEx.FormatAxisAnnotation(loXYDiagram.AxisY)

    End Sub

    ''' <summary>
    ''' Plots only the measured bars, with no fitted curve. It also clears Titles, because it adds
    ''' its own subtitle on every call and repeated calls would otherwise stack subtitles.
    ''' </summary>
    Public Shared Sub DrawTransverse(ByVal aoChart As DXChartEx, ByVal aoResults As TransverseSvgResult)
        Dim loSVSeries As Series = Nothing
        Dim loXYDiagram As XYDiagram
        Dim loChartTitle As ChartTitle = Nothing

        aoChart.Titles.Clear()
        aoChart.Series.Clear()
        aoChart.Legend.Visibility = DefaultBoolean.True

        Try
            'Add points into chart
            loSVSeries = New Series(String.Empty, ViewType.Bar)
            loSVSeries.LabelsVisibility = DefaultBoolean.True
            loSVSeries.ArgumentScaleType = ScaleType.Numerical
            loSVSeries.ValueScaleType = ScaleType.Numerical

            ' Same index pairing as DrawStandard: SVGValues must cover every index of
            ' LagDistances.
            For lnLDIndex As Int32 = 0 To aoResults.LagDistances.Length - 1
                loSVSeries.Points.Add(New SeriesPoint(aoResults.LagDistances.GetValue(lnLDIndex), New Double() {aoResults.SVGValues.GetValue(lnLDIndex)}))
            Next

            aoChart.Series.Add(loSVSeries)

        Catch ex As Exception
            If loSVSeries IsNot Nothing Then
                loSVSeries.Dispose()
            End If

            AddException(Of Semivariogram)(ex)
            Throw
        End Try

        loXYDiagram = CType(aoChart.Diagram, XYDiagram)

        loXYDiagram.AxisX.GridLines.Visible = True

        'Axis label properties
        loXYDiagram.AxisX.Label.EnableAntialiasing = DefaultBoolean.True
        loXYDiagram.AxisX.Label.Font = New System.Drawing.Font(loXYDiagram.AxisX.Label.Font.FontFamily, 11)
        loXYDiagram.AxisX.Label.TextPattern = String.Format("{{V:F{0}}}", aoResults.LagDistances.NumericInfo.Unit.DecimalDigits)
        loXYDiagram.AxisX.Label.ResolveOverlappingOptions.AllowHide = False
        loXYDiagram.AxisX.Label.ResolveOverlappingOptions.AllowRotate = False
        loXYDiagram.AxisX.Label.ResolveOverlappingOptions.AllowStagger = False

        'Generic axis properties
        loXYDiagram.AxisX.MinorCount = 1
        'X axis range
        loXYDiagram.AxisX.WholeRange.Auto = True
        ' Unlike the Y axis, the X range may start at the first lag rather than at zero.
        loXYDiagram.AxisX.WholeRange.AlwaysShowZeroLevel = False
        loXYDiagram.AxisX.WholeRange.AutoSideMargins = False
        loXYDiagram.AxisX.WholeRange.SideMarginsValue = 0.0

        'X axis title
        loXYDiagram.AxisX.Title.EnableAntialiasing = DefaultBoolean.False
        loXYDiagram.AxisX.Title.Font = New System.Drawing.Font(loXYDiagram.AxisX.Title.Font.FontFamily, 12)
        loXYDiagram.AxisX.Title.Text = String.Format("{0}{1}", Strings.LagDistance, aoResults.LagDistances.NumericInfo.Unit.ToString(UnitFormat.Abbreviation))
        loXYDiagram.AxisX.Title.Visibility = DefaultBoolean.False

        'Axis label properties
        loXYDiagram.AxisY.Label.EnableAntialiasing = DefaultBoolean.True
        loXYDiagram.AxisY.Label.Font = New System.Drawing.Font(loXYDiagram.AxisY.Label.Font.FontFamily, 11)
        loXYDiagram.AxisY.Label.ResolveOverlappingOptions.AllowHide = False
        loXYDiagram.AxisY.Label.ResolveOverlappingOptions.AllowRotate = False
        loXYDiagram.AxisY.Label.ResolveOverlappingOptions.AllowStagger = False

        'Generic axis properties
        loXYDiagram.AxisY.MinorCount = 1
        ' The semivariance axis always includes zero.
        loXYDiagram.AxisY.WholeRange.AlwaysShowZeroLevel = True
        loXYDiagram.AxisY.WholeRange.Auto = True
        loXYDiagram.AxisY.WholeRange.AutoSideMargins = False
        loXYDiagram.AxisY.WholeRange.SideMarginsValue = 0.0

        'Y axis title
        loXYDiagram.AxisY.Title.EnableAntialiasing = DefaultBoolean.False
        loXYDiagram.AxisY.Title.Font = New System.Drawing.Font(loXYDiagram.AxisY.Title.Font.FontFamily, 12)
        loXYDiagram.AxisY.Title.Text = Strings.Semivariogram
        loXYDiagram.AxisY.Title.Visibility = DefaultBoolean.False

        'Only one subtitle is needed.
        Try

            ' Built in its own Try, so a formatting failure disposes only the unadded title.
            loChartTitle = New ChartTitle()
            ' The title is formatted with the current culture, and the index and standard
            ' deviation are formatted by their own types. The title text holds only the index
            ' ({0}), so the standard deviation and its unit are appended as {1} {2}.
            loChartTitle.Text = String.Format(CultureInfo.CurrentCulture, Strings.TransverseSVChartTitle & " " & Strings.StandardDeviation & " {1} {2}",
                                              aoResults.Tsvi.ToString(), aoResults.SampleStandardDeviation.ToString(),
                                              aoResults.SampleStandardDeviation.NumericInfo.Unit.ToString(UnitFormat.Abbreviation))

            ' After Add the chart owns the title, which is why the catch disposes it only when the
            ' failure happened before this call.
            aoChart.Titles.Add(loChartTitle)
        Catch ex As Exception
            If loChartTitle IsNot Nothing Then
                loChartTitle.Dispose()
            End If

            AddException(Of Semivariogram)(ex)
            Throw
        End Try

        ' Same order as DrawStandard: render first, then range and annotation formatting per axis.
        aoChart.Render()

        DXChartEx.SetAxisRange(loXYDiagram.AxisX)
        DXChartEx.SetAxisRange(loXYDiagram.AxisY)

        DXChartEx.FormatAxisAnnotation(loXYDiagram.AxisX)
        DXChartEx.FormatAxisAnnotation(loXYDiagram.AxisY)

    End Sub

    ''' <summary>
    ''' Draws each sublot's thermal segregation index as a bar at the sublot's centre, with one
    ''' stacked series per TSI category coloured by that category. It does nothing at all, not even
    ''' clearing the chart, unless at least one sublot has a transverse result.
    ''' </summary>
    Public Shared Sub DrawTsi(ByVal aoChart As ChartEx, ByVal aoSublotResults As AnalysisResultsCollection,
                              ByVal aoSublotLength As TGSingle, ByVal aoTsiSpec As SpecThresholdCollection)

        If aoSublotResults.Any(Function(item) item.TransverseSemivariogram IsNot Nothing) Then
            Dim points As Double()
            Dim currValue As Double
            Dim currLoc As Double
            Dim offset As Double
            Dim data As Double()
            Dim dN As Double

            Dim i As Int32
            Dim j As Int32

            ' In C1Chart, values equal to the data's Hole value are not plotted, so dN marks slots
            ' a series leaves empty.
            dN = aoChart.ChartGroups.Group0.ChartData.Hole

            'Set points array
            If aoSublotResults.Count > 0 Then
                ' One X slot per sublot, in collection order.
                points = New Double(aoSublotResults.Count - 1) {}
            Else
                points = Array.Empty(Of Double)()
            End If

            ' Bars sit at sublot centres, (i + 0.5) × length; e.g. a length of 50 gives 25, 75,
            ' 125 for three sublots.
            currLoc = 0.5

            ' A single length is used for every sublot, so the positions assume equal sublot
            ' lengths.
            offset = aoSublotLength.GetValue()

            'Fill point array with location values
            For i = 0 To points.Length - 1
                points(i) = currLoc * offset
                currLoc += 1
            Next

            ' Painting is suspended while the chart is rebuilt and resumed at the end of the
            ' method.
            aoChart.SuspendPainting()

            aoChart.Initialize()

            'Define background colors of chart
            aoChart.ChartArea.Style.BackColor = Color.White
            aoChart.ChartArea.PlotArea.BackColor = Color.Linen

            'Define chart type
            aoChart.ChartGroups.Group0.ChartType = C1.Win.C1Chart.Chart2DTypeEnum.Bar
            ' A cluster width of 100 fills the whole slot, so neighbouring sublot bars touch.
            aoChart.ChartGroups.Group0.Bar.ClusterWidth = 100

            ' Stacking places all category series in the same slots instead of side by side. A
            ' sublot carries a real value only in the series whose key matches its category.
            aoChart.ChartGroups.Group0.Stacked = True

            ' When the TSI specification is disabled, no series are added but the axes are still
            ' formatted.
            If aoTsiSpec.IsEnabled.GetValue() Then

                For Each loTsi As SpecThreshold In aoTsiSpec
                    ' Sized like points, so index j matches both the sublot and its X position.
                    data = New Double(points.Length - 1) {}
                    'Populate the data array
                    For j = 0 To aoSublotResults.Count - 1
                        Dim checkItem As AnalysisResults = aoSublotResults(j)

                        ' The null-conditional chain lets a missing sublot or transverse result
                        ' reach the comparison without throwing. Any sublot whose key does not
                        ' match loTsi.Key gets the hole value and draws nothing in this series.
                        If checkItem?.TransverseSemivariogram?.TsiCategoryKey.GetValue() = loTsi.Key Then
                            data(j) = aoSublotResults(j).TransverseSemivariogram.Tsi.GetValue()
                        Else
                            data(j) = dN
                        End If
                    Next

                    'Add a new series
                    Dim dcs As C1.Win.C1Chart.ChartDataSeries = aoChart.ChartGroups.Group0.ChartData.SeriesList.AddNewSeries()
                    'Improving speed
                    dcs.X.CopyDataIn(points)
                    dcs.Y.CopyDataIn(data)
                    ' For C1 bar charts, the series line colour fills the bars, so each bar shows
                    ' its category's colour.
                    dcs.LineStyle.Color = loTsi.Color.GetValue()
                    dcs.SymbolStyle.Shape = C1.Win.C1Chart.SymbolShapeEnum.None
                Next
            End If

            'Changing axis label font sizes
            aoChart.ChartArea.AxisX.Font = New System.Drawing.Font(aoChart.ChartArea.AxisX.Font.FontFamily, 12)

            'Formatting the X axis
            aoChart.ChartArea.AxisX.GridMajor.Visible = False
            ' The X axis starts at 0 so the first half-length slot before the first centre is
            ' visible.
            aoChart.ChartArea.AxisX.Min = 0
            aoChart.ChartArea.AxisX.TickFactorMajor = 2
            aoChart.ChartArea.AxisX.TickFactorMinor = 2

            ' The axis title carries the unit symbol only when there are sublots to plot.
            If aoSublotResults.Count = 0 Then
                aoChart.ChartArea.AxisX.Text = Strings.Location
            Else
                aoChart.ChartArea.AxisX.Text = String.Format("{0} {1}", Strings.Location, aoSublotLength.NumericInfo.Unit.ToString(UnitFormat.Symbol))
            End If

            'Formatting the Y axis
            aoChart.ChartArea.AxisY.Font = New System.Drawing.Font(aoChart.ChartArea.AxisY.Font.FontFamily, 11)
            ' Fixed 0 to 100 scale; the Y axis does not follow the data.
            aoChart.ChartArea.AxisY.Max = 100
            aoChart.ChartArea.AxisY.Min = 0
            aoChart.ChartArea.AxisY.Text = Strings.ThermalSegregationIndex

            'Axis X format
            aoChart.FormatAxisAnnotation(aoChart.ChartArea.AxisX, Math.Abs(aoChart.ChartGroups.Group0.ChartData.MaxX - aoChart.ChartGroups.Group0.ChartData.MinX))

            ' Layout runs after the X annotation is formatted from the data span and before the X
            ' range is set from MinX to MaxX; e.g. centres 25 to 125 give a span of 100.
            aoChart.ArrangeElements()

            'Axis X size
            aoChart.SetAxisRange(aoChart.ChartArea.AxisX, aoChart.ChartGroups.Group0.ChartData.MinX, aoChart.ChartGroups.Group0.ChartData.MaxX)
            'Axis Y format
            aoChart.FormatAxisAnnotation(C1.Win.C1Chart.AxisIdEnum.Y)

            ' Ends the suspension begun before Initialize.
            aoChart.ResumePainting()

        End If

    End Sub

    ''' <summary>
    ''' Wraps the table-building overload so rows can be tagged with the filter they came from. It
    ''' adds the two filter columns if absent and remembers the row count. After the overload
    ''' appends rows, only the new ones are stamped; e.g. 10 existing rows plus 4 appended means
    ''' rows 10 to 13 get the values.
    ''' </summary>
    Public Shared Sub AllSublotsToTableTransverse(ByVal asFilterGroup As String, ByVal asOperationFilter As String,
                                                  ByVal aoResults As AnalysisResultsCollection,
                                                  ByVal aoSpec As SpecTargetSemivariogram, ByVal aoTable As DataTable, ByVal abSingleLineCaption As Boolean)
        Dim lnStartRowIndex As Int32

        If aoTable.Columns("FilterGroup") Is Nothing Then
            ' These two columns come before the overload runs, so a fresh table has 2 columns and
            ' still passes its "fewer than 3 columns" schema check.
            aoTable.Columns.Add("FilterGroup", GetType(String)).Caption = "Filter group"
        End If
        If aoTable.Columns("OperationFilter") Is Nothing Then
            aoTable.Columns.Add("OperationFilter", GetType(String)).Caption = Strings.OperationFilter
        End If
        lnStartRowIndex = aoTable.Rows.Count

        ' A False result (no results collection) leaves the new rows, if any, unstamped.
        If AllSublotsToTableTransverse(aoResults, aoSpec, aoTable, abSingleLineCaption) Then
            For i As Int32 = lnStartRowIndex To aoTable.Rows.Count - 1
                aoTable.Rows(i)("FilterGroup") = asFilterGroup
                aoTable.Rows(i)("OperationFilter") = asOperationFilter
            Next
        End If
    End Sub

    ''' <summary>
    ''' Appends one row per sublot to aoTable, building the column schema on first use. It returns
    ''' False for a Nothing collection and True with no change when no sublot has a transverse
    ''' result. Argument checks on the table and spec come only after those early exits.
    ''' </summary>
    Public Shared Function AllSublotsToTableTransverse(ByVal aoSublotResults As AnalysisResultsCollection,
                                                       ByVal aoSpec As SpecTargetSemivariogram, ByVal aoTable As DataTable,
                                                       ByVal abSingleLineCaption As Boolean) As Boolean
        If aoSublotResults Is Nothing Then
            Return False
        ElseIf Not aoSublotResults.Any(Function(item) item.TransverseSemivariogram IsNot Nothing) Then
            Return True
        End If

        If aoTable Is Nothing Then
            Throw New ArgumentNullException("aoTable")
        ElseIf aoSpec Is Nothing Then
            Throw New ArgumentNullException("aoSpec")
        End If

        Dim lbStdDevCategoryExists As Boolean
        Dim lbTsiPrice As Boolean
        Dim lsUnit As String
        Dim loRow As DataRow
        Dim lsBreakCharacter As String
        Dim loRegionInfo As RegionInfo
        Dim lnInsertionIndex As Int32
        Dim loColumn As DataColumn

        ' One sublot with a TSV category is enough to add category columns and values for every
        ' row. This lambda and the row loop dereference TransverseSemivariogram on each sublot, so
        ' every sublot must carry one here.
        lbStdDevCategoryExists = aoSublotResults.Any(Function(item) item.TransverseSemivariogram.TsvCategoryKey.Length > 0)
        lbTsiPrice = aoSpec.TsiPricing.IsEnabled.GetValue()
        lsUnit = String.Empty

        ' The caption separator puts the unit on the same line or on a second line.
        If abSingleLineCaption Then
            lsBreakCharacter = " "
        Else
            lsBreakCharacter = vbCrLf
        End If

        Try
            ' Treats a table with fewer than three columns as new: a blank table, or one holding
            ' only the two filter columns. Later calls append to the schema built the first time.
            If aoTable.Columns.Count < 3 Then
                aoTable.Locale = CultureInfo.CurrentCulture

                ' The unit comes from the first sublot and applies to the whole column, so all
                ' sublots are assumed to share it.
                lsUnit = aoSublotResults(0).TransverseSemivariogram.StartDistance.NumericInfo.Unit.ToString(UnitFormat.Symbol)
                loColumn = aoTable.Columns.Add("StartDistance", GetType(Single))

                loColumn.Caption = String.Format("{0}{1}{2}", Strings.StartDistance, lsBreakCharacter, lsUnit)
                ' Key 0 in ExtendedProperties stores the display format; "n0" adds group
                ' separators where "f0" does not, e.g. 12345 shows as 12,345 rather than 12345
                ' under en-US.
                loColumn.ExtendedProperties.Add(0, "n0")

                loColumn = aoTable.Columns.Add("Length", GetType(Single))
                loColumn.Caption = String.Format("{0}{1}{2}", Strings.Length, lsBreakCharacter, lsUnit)
                loColumn.ExtendedProperties.Add(0, "f0")

                lsUnit = aoSublotResults(0).TransverseSemivariogram.SampleStandardDeviation.NumericInfo.Unit.ToString(UnitFormat.Symbol)
                loColumn = aoTable.Columns.Add("StdDev", GetType(Single))
                loColumn.Caption = String.Format("{0}{1}{2}", Strings.StandardDeviation, lsBreakCharacter, lsUnit)
                loColumn.ExtendedProperties.Add(0, "f2")

                loColumn = aoTable.Columns.Add("TsvIndex", GetType(Single))
                loColumn.Caption = Strings.TransverseSVIndexShort
                loColumn.ExtendedProperties.Add(0, "f1")

                loColumn = aoTable.Columns.Add("SegregationIndex", GetType(Single))
                loColumn.Caption = Strings.ThermalSegregationIndex
                loColumn.ExtendedProperties.Add(0, "f1")

                If lbTsiPrice Then
                    ' RegionInfo needs a specific culture name such as en-US; a neutral current
                    ' culture makes this constructor throw, and the catch logs and rethrows.
                    loRegionInfo = New RegionInfo(CultureInfo.CurrentCulture.Name)
                    loColumn = aoTable.Columns.Add("Pricing", GetType(Double))
                    loColumn.Caption = String.Format("Adjustment{0}({1})", lsBreakCharacter, loRegionInfo.CurrencySymbol)
                    loColumn.ExtendedProperties.Add(0, "c")
                End If

                ' Has no caption; it holds each sublot's Tag for matching rows back to sublots.
                aoTable.Columns.Add("SublotKey", GetType(String))
            End If

            ' Category columns are checked one by one with Contains, so they can be added on a
            ' later call and are never duplicated. SetOrdinal puts each one right after its value
            ' column; e.g. with StdDev at ordinal 4, StdDevCategory goes to 5.
            If lbStdDevCategoryExists Then
                If Not aoTable.Columns.Contains("StdDevCategory") Then
                    loColumn = aoTable.Columns.Add("StdDevCategory", GetType(String))
                    loColumn.Caption = Strings.TsvStdDevCategory
                    lnInsertionIndex = aoTable.Columns.IndexOf("StdDev")
                    loColumn.SetOrdinal(lnInsertionIndex + 1)
                End If

                If Not aoTable.Columns.Contains("TsvIndexCategory") Then
                    loColumn = aoTable.Columns.Add("TsvIndexCategory", GetType(String))
                    loColumn.Caption = Strings.TsvIndexCategory
                    lnInsertionIndex = aoTable.Columns.IndexOf("TsvIndex")
                    loColumn.SetOrdinal(lnInsertionIndex + 1)
                End If

                If Not aoTable.Columns.Contains("SegregationIndexCategory") Then
                    loColumn = aoTable.Columns.Add("SegregationIndexCategory", GetType(String))
                    loColumn.Caption = Strings.ThermalSegregationCategory
                    lnInsertionIndex = aoTable.Columns.IndexOf("SegregationIndex")
                    loColumn.SetOrdinal(lnInsertionIndex + 1)
                End If
            End If

            For Each loResults In aoSublotResults
                ' Each sublot appends a new row; existing rows are never changed, which the
                ' wrapper relies on to stamp only new rows.
                loRow = aoTable.Rows.Add()
                loRow("StartDistance") = loResults.TransverseSemivariogram.StartDistance.GetValue()
                loRow("Length") = loResults.TransverseSemivariogram.Length.GetValue()
                loRow("StdDev") = loResults.TransverseSemivariogram.SampleStandardDeviation.GetValue()
                loRow("TsvIndex") = loResults.TransverseSemivariogram.Tsvi.GetValue()
                loRow("SublotKey") = loResults.Tag
                loRow("SegregationIndex") = loResults.TransverseSemivariogram.Tsi.GetValue()

                If lbStdDevCategoryExists Then
                    ' Category names are looked up by key in the matching specification, one
                    ' lookup per category column.
                    loRow("StdDevCategory") = aoSpec.StdDevSpecification.ItemByKey(loResults.TransverseSemivariogram.StdDevCategoryKey.GetValue()).Name.GetValue()
                    loRow("TsvIndexCategory") = aoSpec.TsvSpecification.ItemByKey(loResults.TransverseSemivariogram.TsvCategoryKey.GetValue()).Name.GetValue()
                    loRow("SegregationIndexCategory") = aoSpec.TsiSpecification.ItemByKey(loResults.TransverseSemivariogram.TsiCategoryKey.GetValue()).Name.GetValue()
                End If

                If lbTsiPrice Then
                    ' The raw adjustment is stored; the "c" format set on the column controls how
                    ' it is displayed.
                    loRow("Pricing") = loResults.TransverseSemivariogram.PriceAdjustment
                End If
            Next

            Return True

        Catch ex As Exception
            AddException(Of Semivariogram)(ex)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns a new table summarising how many sublots fall in each category, with a row for
    ''' standard deviation and a row for the TSV index. Columns come as a count/percent pair per TSV
    ''' category in reversed specification order, then the last sublot's length and category. Both
    ''' rows fill cells by position, so StdDevSpecification must not have more categories than
    ''' TsvSpecification.
    ''' </summary>
    Public Shared Function CategorySummaryToTable(ByVal aoSublotResults As AnalysisResultsCollection,
                                                  ByVal aoSpec As SpecTargetSemivariogram) As DataTable
        Dim loTable As DataTable = Nothing
        Dim lnCount As Int32
        Dim lnIndex As Int32
        Dim loRow As DataRow
        Dim loLastSublot As AnalysisResults

        Try
            loTable = New DataTable()
            loTable.Locale = CultureInfo.CurrentCulture

            loTable.Columns.Add("Statistic", GetType(String)).Caption = Strings.Statistic

            ' Columns are unnamed, so DataTable gives them default names; rows are filled by
            ' ordinal to match this order.
            For Each lsName In aoSpec.TsvSpecification.Reverse().Select(Function(item) item.Name.GetValue())
                With loTable.Columns.Add()
                    .DataType = GetType(Int32)
                    .Caption = lsName
                End With

                With loTable.Columns.Add()
                    .DataType = GetType(Single)
                    .Caption = lsName & " (%)"
                    .ExtendedProperties.Add(0, "f1")
                End With
            Next

            ' With an empty collection, no rows or last-sublot columns are added, and the table
            ' holds only the category headers. This also keeps the percentage division below from
            ' seeing a zero count.
            loLastSublot = aoSublotResults.LastOrDefault()
            If loLastSublot IsNot Nothing Then
                With loTable.Columns.Add("LastSublotLength", GetType(Single))
                    .Caption = String.Format("{0}{1}{2}{3}", Strings.LastSublot, vbCrLf, Strings.Length,
                                             loLastSublot.TransverseSemivariogram.Length.NumericInfo.Unit.ToString(UnitFormat.Abbreviation))
                    .ExtendedProperties.Add(0, "f1")
                End With

                loTable.Columns.Add("LastSublotLengthCategory", GetType(String)).Caption = String.Format("{0}{1}{2}", Strings.LastSublot, vbCrLf, Strings.ThermalSegregationCategory)

                lnCount = 0
                lnIndex = 0
                loRow = loTable.Rows.Add()
                loRow(lnIndex) = Strings.StandardDeviation

                For Each loCategory As SpecThreshold In aoSpec.StdDevSpecification.Reverse()
                    ' Counts sublots whose key matches this category, in the same reversed order
                    ' as the columns.
                    lnCount = CInt(aoSublotResults.LongCount(Function(item) item.TransverseSemivariogram.StdDevCategoryKey.GetValue() = loCategory.Key))

                    lnIndex += 1
                    loRow(lnIndex) = lnCount.ToString(CultureInfo.CurrentCulture)
                    lnIndex += 1
                    ' Percentage of all sublots; e.g. 3 of 12 gives 25, shown as 25.0 through the
                    ' "f1" format.
                    loRow(lnIndex) = CDbl(lnCount) / aoSublotResults.Count * 100
                Next

                lnIndex += 1
                ' Both rows repeat the last sublot's length in the same column.
                loRow(lnIndex) = loLastSublot.TransverseSemivariogram.Length.GetValue()
                lnIndex += 1
                loRow(lnIndex) = aoSpec.StdDevSpecification.ItemByKey(loLastSublot.TransverseSemivariogram.StdDevCategoryKey.GetValue()).Name.GetValue()

                lnCount = 0
                lnIndex = 0
                loRow = loTable.Rows.Add()
                loRow(lnIndex) = Strings.TransverseSVIndex

                ' The second row counts TSV index categories against the same columns the headers
                ' were built from.
                For Each loThreshold In aoSpec.TsvSpecification.Reverse()
                    lnCount = CInt(aoSublotResults.LongCount(Function(item) item.TransverseSemivariogram.TsvCategoryKey.GetValue() = loThreshold.Key))

                    lnIndex += 1
                    loRow(lnIndex) = lnCount.ToString(CultureInfo.CurrentCulture)
                    lnIndex += 1
                    loRow(lnIndex) = CDbl(lnCount) / aoSublotResults.Count * 100
                Next

                lnIndex += 1
                loRow(lnIndex) = loLastSublot.TransverseSemivariogram.Length.GetValue()
                lnIndex += 1
                loRow(lnIndex) = aoSpec.TsvSpecification.ItemByKey(loLastSublot.TransverseSemivariogram.TsvCategoryKey.GetValue()).Name.GetValue()
            End If

            Return loTable

        Catch ex As Exception
            loTable?.Dispose()
            AddException(Of Semivariogram)(ex)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Same layout as CategorySummaryToTable but with a single row of TSI category counts,
    ''' percentages and the last sublot's TSI category. Column order and row filling both follow the
    ''' reversed TsiSpecification.
    ''' </summary>
    Public Shared Function TsiCategorySummaryToTable(ByVal aoSublotResults As AnalysisResultsCollection,
                                                     ByVal aoSpec As SpecTargetSemivariogram) As DataTable
        Dim loTable As DataTable = Nothing
        Dim lnCount As Int32
        Dim lnIndex As Int32
        Dim loRow As DataRow
        Dim loLastSublot As AnalysisResults

        Try
            loTable = New DataTable()
            loTable.Locale = CultureInfo.CurrentCulture

            loTable.Columns.Add("Statistic", GetType(String)).Caption = Strings.Statistic

            For Each lsName In aoSpec.TsiSpecification.Reverse().Select(Function(item) item.Name.GetValue())
                With loTable.Columns.Add()
                    .DataType = GetType(Int32)
                    .Caption = lsName
                End With

                With loTable.Columns.Add()
                    .DataType = GetType(Single)
                    .Caption = lsName & " (%)"
                    .ExtendedProperties.Add(0, "f1")
                End With
            Next

            loLastSublot = aoSublotResults.LastOrDefault()
            If loLastSublot IsNot Nothing Then
                With loTable.Columns.Add("LastSublotLength", GetType(Single))
                    .Caption = String.Format("{0}{1}{2}{3}", Strings.LastSublot, vbCrLf, Strings.Length,
                                             loLastSublot.TransverseSemivariogram.Length.NumericInfo.Unit.ToString(UnitFormat.Abbreviation))
                    .ExtendedProperties.Add(0, "f1")
                End With
                loTable.Columns.Add("LastSublotLengthCategory", GetType(String)).Caption = String.Format("{0}{1}{2}",
                                                                                                         Strings.LastSublot, vbCrLf, Strings.ThermalSegregationCategory)

                lnCount = 0
                lnIndex = 0
                loRow = loTable.Rows.Add()
                loRow(lnIndex) = Strings.ThermalSegregationIndex

                ' Uses the same reversed order as the column loop, so each count lands under its
                ' own category header.
                For Each loCategory As SpecThreshold In aoSpec.TsiSpecification.Reverse()
                    lnCount = CInt(aoSublotResults.LongCount(Function(item) item.TransverseSemivariogram.TsiCategoryKey.GetValue() = loCategory.Key))

                    lnIndex += 1
                    loRow(lnIndex) = lnCount.ToString(CultureInfo.CurrentCulture)
                    lnIndex += 1
                    loRow(lnIndex) = CDbl(lnCount) / aoSublotResults.Count * 100
                Next

                lnIndex += 1
                loRow(lnIndex) = loLastSublot.TransverseSemivariogram.Length.GetValue()
                lnIndex += 1
                loRow(lnIndex) = aoSpec.TsiSpecification.ItemByKey(loLastSublot.TransverseSemivariogram.TsiCategoryKey.GetValue()).Name.GetValue()
            End If

            Return loTable

        Catch ex As Exception
            loTable?.Dispose()
            AddException(Of Semivariogram)(ex)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns a two-column table of statistic name and value text for one standard result: range,
    ''' sill, vertical scale and sampling error. The column names are localized strings, so callers
    ''' should address columns by index.
    ''' </summary>
    Public Shared Function SublotToTableStandard(ByVal aoResults As SVGResults) As DataTable
        Dim loTable As DataTable = Nothing

        Try
            loTable = New DataTable()
            loTable.Locale = CultureInfo.CurrentCulture

            loTable.Columns.Add(Strings.Statistic, GetType(String))
            loTable.Columns.Add(Strings.Value, GetType(String))

            Dim loRow As DataRow = loTable.Rows.Add()
            ' Only the range label gets a unit abbreviation; the other labels are plain names.
            loRow(0) = String.Format("{0}{1}", Strings.Range, aoResults.Range.NumericInfo.Unit.ToString(UnitFormat.Abbreviation))
            loRow(1) = aoResults.Range.ToString()

            loRow = loTable.Rows.Add()
            loRow(0) = Strings.Sill
            ' The sill row shows the result's Variance.
            loRow(1) = aoResults.Variance.ToString()

            loRow = loTable.Rows.Add()
            loRow(0) = Strings.VerticalScale
            loRow(1) = aoResults.VerticalScale.ToString()

            loRow = loTable.Rows.Add()
            loRow(0) = Strings.SamplingError
            loRow(1) = aoResults.SamplingError.ToString()

        Catch ex As Exception
            loTable?.Dispose()
            AddException(Of Semivariogram)(ex)
            Throw

        End Try

        ' Reached only when no exception occurred; on failure the table has already been disposed.
        Return loTable

    End Function

    'Converts a transverse variogram result to a table
    Public Shared Function SublotToTableTransverse(ByVal aoResults As TransverseSvgResult, ByVal aoSpec As SpecTargetSemivariogram) As DataTable
        ' Rows are added only for what the result holds. Each category row appears only when its
        ' key is non-empty, and the TSI value and category rows appear together only when a TSI
        ' category key exists.
        Dim loTable As DataTable = Nothing
        Dim loRow As DataRow

        Try
            loTable = New DataTable()
            loTable.Locale = CultureInfo.CurrentCulture

            loTable.Columns.Add(Strings.Statistic, GetType(String))
            loTable.Columns.Add(Strings.Value, GetType(String))

            loRow = loTable.Rows.Add()
            loRow(0) = String.Format("{0}{1}", Strings.StandardDeviation, aoResults.SampleStandardDeviation.NumericInfo.Unit.ToString(UnitFormat.Abbreviation))
            loRow(1) = aoResults.SampleStandardDeviation.ToString()

            ' An empty key means no category was assigned, so the row and its specification lookup
            ' are skipped.
            If aoResults.StdDevCategoryKey.Length > 0 Then
                loRow = loTable.Rows.Add()
                loRow(0) = Strings.TsvStdDevCategory
                loRow(1) = aoSpec.StdDevSpecification.ItemByKey(aoResults.StdDevCategoryKey.GetValue()).Name.GetValue()
            End If

            loRow = loTable.Rows.Add()
            loRow(0) = Strings.TransverseSVIndex
            loRow(1) = aoResults.Tsvi.ToString()

            If aoResults.TsvCategoryKey.Length > 0 Then
                loRow = loTable.Rows.Add()
                loRow(0) = Strings.TsvIndexCategory
                loRow(1) = aoSpec.TsvSpecification.ItemByKey(aoResults.TsvCategoryKey.GetValue()).Name.GetValue()
            End If

            If aoResults.TsiCategoryKey.Length > 0 Then
                loRow = loTable.Rows.Add()
                loRow(0) = Strings.ThermalSegregationIndex
                loRow(1) = aoResults.Tsi.ToString()
                loRow = loTable.Rows.Add()
                loRow(0) = Strings.ThermalSegregationCategory
                loRow(1) = aoSpec.TsiSpecification.ItemByKey(aoResults.TsiCategoryKey.GetValue()).Name.GetValue()
            End If

            If aoSpec.TsiPricing.IsEnabled.GetValue() Then
                ' As in the table overload, a neutral current culture makes RegionInfo throw.
                Dim loRegionInfo As New RegionInfo(CultureInfo.CurrentCulture.Name)

                loRow = loTable.Rows.Add()
                loRow(0) = String.Format("{0} ({1})", Strings.PriceAdjustment, loRegionInfo.CurrencySymbol)
                ' "{0:c}" formats with the current culture's currency; e.g. 12.5 under en-US reads
                ' $12.50.
                loRow(1) = String.Format("{0:c}", aoResults.PriceAdjustment)
            End If

        Catch ex As Exception
            loTable?.Dispose()
            AddException(Of Semivariogram)(ex)
            Throw

        End Try

        Return loTable

    End Function

    ''' <summary>
    ''' Returns the fitted curve as two Double columns, lag distance (named with its unit) and
    ''' semivariogram value, in fitted order. DrawStandard binds its line series to these column
    ''' names. FittedSVGValues must be at least as long as FittedLagDistances, because both are read
    ''' with the same index.
    ''' </summary>
    Public Shared Function ToDataTable(ByVal aoResults As SVGResults) As DataTable
        Dim loTable As DataTable = Nothing
        Dim loRow As DataRow

        Try

            loTable = New DataTable()
            loTable.Locale = CultureInfo.CurrentCulture

            'Adding unit to column title.
            loTable.Columns.Add(Strings.LagDistance & aoResults.LagDistances.NumericInfo.Unit.ToString(UnitFormat.Abbreviation), GetType(Double))
            loTable.Columns.Add(Strings.Semivariogram, GetType(Double))

            ' An empty fitted set yields a table with columns but no rows.
            For lnValueIndex As Int32 = 0 To aoResults.FittedLagDistances.Length - 1

                loRow = loTable.Rows.Add()

                loRow(0) = aoResults.FittedLagDistances.GetValue(lnValueIndex)
                loRow(1) = aoResults.FittedSVGValues.GetValue(lnValueIndex)

            Next

            ' Ownership passes to the caller: the local is cleared before returning, so the
            ' catch's Dispose can only reach a table that was never handed out.
            Dim d = loTable
            loTable = Nothing

            Return d

        Catch ex As Exception
            loTable?.Dispose()
            AddException(Of Semivariogram)(ex)
            Throw
        End Try

    End Function

#End Region

End Class
