' Turns statistics and histogram results into DataTables for display, and draws a histogram on a
' ChartEx chart using C1 chart types: frequency as bars and cumulative percentage as a green line
' on a second Y axis fixed from 0 to 100. DrawHistogram2 builds its table through HistogramToTable
' and binds its series to that table's column names and positions, so the column order there is
' what the chart relies on. Both table builders dispose any partly built table, record the
' exception with Instrumentation and rethrow it.
Imports System.Drawing
Imports LORDATIX.Reports
Imports LORDATIX.Units
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports System.Globalization
Imports C1.Win.C1Chart
Imports Norrilia.Readers
Imports Norrilia.Languages
Public NotInheritable Class DistributionReports
    ' Private Sub New to prevent a class from being created
    Private Sub New()
    End Sub

#Region "Statistics Reports"

    ''' <summary>
    ''' Builds two string columns, a label and a formatted value. There are always seven rows, plus
    ''' a status row and a percentage row when acceptance is included. A Nothing argument fails
    ''' inside the Try, so it is logged and rethrown.
    ''' </summary>
    Public Shared Function StatsToTable(ByVal aoResults As Statistics) As DataTable

        Dim loTable As DataTable = Nothing
        Dim loRow As DataRow
        Dim lsUnits As String

        Try
            'Initialize
            lsUnits = String.Empty

            'get the default measurement unit
            If aoResults.Mean.NumericInfo.HasUnits Then
                ' The symbol is joined to the label with no separator, and it stays empty when the
                ' mean has no units, which leaves the labels bare.
                lsUnits = aoResults.Mean.NumericInfo.Unit.ToString(UnitFormat.Symbol)
            End If

            loTable = New DataTable
            loTable.Locale = CultureInfo.CurrentCulture

            loTable.Columns.Add(Strings.Statistic, GetType(String))
            loTable.Columns.Add(Strings.Value, GetType(String))

            'mean
            loRow = loTable.Rows.Add()
            ' Only mean, standard deviation, min and max take the mean's unit; coefficient of
            ' variation, variance and sample size never do.
            loRow(0) = Strings.Mean & lsUnits
            loRow(1) = aoResults.Mean.ToString

            'standard deviation
            loRow = loTable.Rows.Add()
            loRow(0) = Strings.StandardDeviation & lsUnits
            loRow(1) = aoResults.StandardDeviation.ToString

            'coefficent of variance
            loRow = loTable.Rows.Add()
            loRow(0) = Strings.CoefficientOfVariation
            loRow(1) = aoResults.CoefficientOfVariation.ToString

            'variance
            loRow = loTable.Rows.Add()
            loRow(0) = Strings.Variance
            loRow(1) = aoResults.Variance.ToString

            'min
            loRow = loTable.Rows.Add()
            loRow(0) = Strings.Min & lsUnits
            loRow(1) = aoResults.Min.ToString

            'max
            loRow = loTable.Rows.Add()
            loRow(0) = Strings.Max & lsUnits
            loRow(1) = aoResults.Max.ToString

            'sample size
            loRow = loTable.Rows.Add()
            loRow(0) = Strings.SampleSize
            loRow(1) = aoResults.SampleSize.ToString

            'acceptance
            If aoResults.IncludeAcceptance.GetValue Then
                'passed failed
                loRow = loTable.Rows.Add()
                loRow(0) = Strings.AcceptanceStatus
                If aoResults.AcceptancePassed.GetValue Then
                    loRow(1) = Strings.Passed
                Else
                    loRow(1) = Strings.Failed
                End If

                'percentage
                loRow = loTable.Rows.Add()
                loRow(0) = Strings.AcceptancePercentage
                loRow(1) = aoResults.AcceptancePercentage.ToString

            End If

        Catch ex As Exception
            ' The partly filled table is disposed so a caller never gets a half-built one; the
            ' bare Throw keeps the original stack trace.
            If loTable IsNot Nothing Then
                loTable.Dispose()
            End If
            Instrumentation.AddException(Of DistributionReports)(ex)
            Throw
        End Try

        Return loTable
    End Function


#End Region

#Region "Histogram"

    ''' <summary>Converts histogram data into a data table.</summary>
    Public Shared Function HistogramToTable(ByVal aoResults As HistogramResults, ByVal asMeasurement As String) As DataTable
        ' Builds three Single columns: bin middle, frequency and cumulative. Each caption carries
        ' the unit symbol, and each column's display format is stored under the Integer key 0 in
        ' its ExtendedProperties, so readers must use that same key rather than the string "0".
        Dim loTable As DataTable = Nothing
        Dim loRow As DataRow

        Try
            'create the table
            loTable = New DataTable
            loTable.Locale = CultureInfo.CurrentCulture

            'data column
            loTable.Columns.Add("Data", GetType(Single))
            If aoResults.MiddleBounds.NumericInfo.HasUnits Then
                loTable.Columns(0).Caption = asMeasurement & aoResults.MiddleBounds.NumericInfo.Unit.ToString(UnitFormat.Symbol)
            Else
                loTable.Columns(0).Caption = asMeasurement
            End If
            loTable.Columns(0).ExtendedProperties.Add(0, aoResults.MiddleBounds.NumericInfo.DisplayFormat)

            'frequency
            loTable.Columns.Add(Strings.HistogramFrequency, GetType(Single))
            If aoResults.Statistic.NumericInfo.HasUnits Then
                ' Without units the caption is left at its default, which is the column name and
                ' so the same text.
                loTable.Columns(1).Caption = Strings.HistogramFrequency & aoResults.Statistic.NumericInfo.Unit.ToString(UnitFormat.Symbol)
            End If
            loTable.Columns(1).ExtendedProperties.Add(0, aoResults.Statistic.NumericInfo.DisplayFormat)

            'cumaltive
            loTable.Columns.Add("Cumulative", GetType(Single))
            loTable.Columns(2).Caption = Strings.Cumulative & " (%)"
            loTable.Columns(2).ExtendedProperties.Add(0, aoResults.Cumulative.NumericInfo.DisplayFormat)


            'data
            For i As Integer = 0 To aoResults.Statistic.Length - 1
                loRow = loTable.Rows.Add()

                loRow(0) = aoResults.MiddleBounds.GetValue(i)
                loRow(1) = aoResults.Statistic.GetValue(i)
                loRow(2) = aoResults.Cumulative.GetValue(i)

            Next

        Catch ex As Exception
            ' Same cleanup rule as StatsToTable, written with a null-conditional call.
            loTable?.Dispose()
            Instrumentation.AddException(Of DistributionReports)(ex)
            Throw
        End Try

        Return loTable
    End Function

    ''' <summary>fills in a chart with the histogram data.</summary>
    Public Shared Sub DrawHistogram2(ByVal aoChart As ChartEx, ByVal aoResults As HistogramResults, ByVal asMeasurement As String)
        ' No Try surrounds the chart work, so an error from HistogramToTable leaves the chart
        ' untouched, because the table is built before any chart call.
        Dim loData As DataTable
        Dim loSeries As ChartDataSeries

        'convert to a table
        loData = DistributionReports.HistogramToTable(aoResults, asMeasurement)

        'set the background color to white
        With aoChart
            ' Paired with ResumePainting at the end of the With block, so every style and data
            ' change is made while painting is suspended.
            .SuspendPainting()
            .ClearData()
            .Initialize()
            .ChartArea.Style.BackColor = Color.White
            .ChartArea.PlotArea.BackColor = Color.Linen
            .Legend.Visible = True
            .DataSource = loData

            'logic to create first chart which we can convert to a bar chart
            .ChartGroups.ReversedDraw = True
            .ChartGroups.Group0.ChartType = Chart2DTypeEnum.Bar
            .ChartGroups.Group0.Bar.ClusterWidth = 100
            .ChartGroups.Group1.ChartType = Chart2DTypeEnum.XYPlot

            'add the data and set the style
            loSeries = .ChartGroups.Group0.ChartData.SeriesList.AddNewSeries()
            loSeries.Label = Strings.HistogramFrequency
            loSeries.LineStyle.Color = Color.DeepSkyBlue
            loSeries.FillStyle.OutlineColor = Color.DarkBlue
            loSeries.SymbolStyle.Shape = SymbolShapeEnum.None
            ' Binding by the table's own column names keeps this working whatever the localized
            ' names are, but indices 0, 1 and 2 must match HistogramToTable's column order.
            loSeries.X.DataField = loData.Columns(0).ColumnName
            loSeries.Y.DataField = loData.Columns(1).ColumnName


            'format axis
            .ChartArea.AxisX.Font = New Font(.ChartArea.AxisX.Font.FontFamily, 12)
            .ChartArea.AxisX.GridMajor.Visible = False
            .ChartArea.AxisX.TickFactorMajor = 2
            .ChartArea.AxisX.TickFactorMinor = 2
            .ChartArea.AxisX.Text = loData.Columns(0).Caption
            ' For experimental-point data the major X unit is pinned to 1, so major ticks fall on
            ' every whole value.
            If aoResults.DataID.GetValue() = eDataSource.ExperimentalPoints Then
                .ChartArea.AxisX.UnitMajor = 1
            End If
            .ChartArea.AxisY.Font = New Font(.ChartArea.AxisY.Font.FontFamily, 11)
            .ChartArea.AxisY.Text = loData.Columns(1).Caption

            'format right axis
            .ChartArea.AxisY2.ForeColor = Color.Black
            .ChartArea.AxisY2.Font = New Font(.ChartArea.AxisY2.Font.FontFamily, 11)
            ' Fixed to 0 through 100 to match the cumulative column's percent caption.
            .ChartArea.AxisY2.Min = 0
            .ChartArea.AxisY2.Max = 100
            .ChartArea.AxisY2.Text = loData.Columns(2).Caption
            .ChartArea.AxisY2.Thickness = 1
            .ChartArea.AxisY2.Visible = True

            'add the data and set the style
            loSeries = .ChartGroups.Group1.ChartData.SeriesList.AddNewSeries()
            loSeries.Label = Strings.Cumulative
            loSeries.LineStyle.Color = Color.Green
            loSeries.LineStyle.Thickness = 2
            loSeries.SymbolStyle.Color = Color.Green
            loSeries.SymbolStyle.Shape = SymbolShapeEnum.Box
            loSeries.SymbolStyle.Size = 10
            loSeries.X.DataField = loData.Columns(0).ColumnName
            loSeries.Y.DataField = loData.Columns(2).ColumnName

            'format the axes
            .ArrangeElements()
            ' The X range is taken from the bar group's data extent, so the cumulative line shares
            ' the bars' range; these are ChartEx's own helpers, taking explicit minimum and
            ' maximum values.
            ChartEx.SetAxisRange(.ChartArea.AxisX, .ChartGroups.Group0.ChartData.MinX, .ChartGroups.Group0.ChartData.MaxX)
            ChartEx.FormatAxisAnnotation(.ChartArea.AxisX)
            .FormatAxisAnnotation(AxisIdEnum.Y)
            .ResumePainting()

        End With

    End Sub

#End Region

End Class
