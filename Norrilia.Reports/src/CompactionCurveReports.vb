''' <summary>
''' Builds a pass-by-mean data table from a HistoricalCurve and draws it, together with the fitted
''' curve, on a DevExpress chart. ToDataTable creates a two-column table whose second column caption
''' carries the ICMV name and units. DrawChart calls it, binds the table to a point series and adds
''' the fitted values as a separate line series. It then styles the axes and a bottom note, renders,
''' hands both axes to DXChartEx helpers and pins the X axis minimum to 0. The private constructor
''' leaves only the shared members usable.
''' </summary>
Public NotInheritable Class CompactionCurveReports

    ''' <summary>
    ''' Column positions in the table: ToDataTable creates only Value (0) and Mean (1); FittedValue
    ''' and Name have no columns.
    ''' </summary>
    Private Enum eCompactionCurveTableColumn
        Value
        Mean
        FittedValue
        Name
    End Enum

#Region "Data Table"
    Private Sub New()
    End Sub
    Public Shared Function ToDataTable(ByVal aoResults As Common.HistoricalCurve, ByVal asICMVName As String) As System.Data.DataTable

        Dim loDataTable As DataTable = Nothing
        Dim loUnitsDataTable As DataTable = Nothing

        Try
            'INITIALIZATION

            loDataTable = New DataTable()
            ' String comparison and sorting inside the table follow the current culture.
            loDataTable.Locale = System.Globalization.CultureInfo.CurrentCulture

            'Columns

            loDataTable.Columns.Add(Languages.Strings.Pass, GetType(Double))
            loDataTable.Columns.Add(Languages.Strings.ICMV, GetType(Double))
            ' Only the caption is replaced; the column keeps its localized ICMV name, which is the
            ' data member name DrawChart binds to.
            loDataTable.Columns(CInt(eCompactionCurveTableColumn.Mean)).Caption = asICMVName

            If (aoResults.MeanValue.NumericInfo.HasUnits) Then
                ' The unit, in its parenthesised symbol form, is appended straight onto the
                ' caption with no separator added here.
                loDataTable.Columns(CInt(eCompactionCurveTableColumn.Mean)).Caption += aoResults.MeanValue.NumericInfo.Unit.ToString(LORDATIX.Units.UnitFormat.SymbolInParentheses)
            End If


            ' Loops over the pass counts but adds a row only where a mean exists at that index, so
            ' a shorter MeanValue shortens the table instead of raising an error.
            For liIdx As Integer = 0 To aoResults.PassCount.UpperBound

                If liIdx < aoResults.MeanValue.Length Then

                    Dim loDataRow As DataRow = loDataTable.Rows.Add()
                    loDataRow(CInt(eCompactionCurveTableColumn.Value)) = aoResults.PassCount.GetValue(liIdx)
                    loDataRow(CInt(eCompactionCurveTableColumn.Mean)) = aoResults.MeanValue.GetValue(liIdx)
                End If

            Next
            
            'SUCCESS

            loUnitsDataTable = loDataTable
            ' Clearing the working reference after the hand-off means the Catch disposes only a
            ' table that was not completed; on failure the function returns Nothing.
            loDataTable = Nothing

            'FAILURE

        Catch ex As Exception
            If loDataTable IsNot Nothing Then
                loDataTable.Dispose()
            End If

        End Try

        Return loUnitsDataTable

    End Function

#End Region

#Region "Chart - DevExpress"

    Public Shared Sub DrawChart(ByVal aoChart As DXChartEx, ByVal aoResults As Common.HistoricalCurve, ByVal asICMVName As String)
        aoChart.Series.Clear()
        aoChart.Legend.Visibility = DevExpress.Utils.DefaultBoolean.False

        Dim loReportDataTable As DataTable = ToDataTable(aoResults, asICMVName)

        aoChart.DataSource = loReportDataTable


        ' The first series is a line with no markers or labels, filled directly from the fitted
        ' arrays instead of from the data table.
        Dim loSeries As DevExpress.XtraCharts.Series = New DevExpress.XtraCharts.Series(String.Empty, DevExpress.XtraCharts.ViewType.Line)
        loSeries.LabelsVisibility = DevExpress.Utils.DefaultBoolean.False
        CType(loSeries.View, DevExpress.XtraCharts.LineSeriesView).MarkerVisibility = DevExpress.Utils.DefaultBoolean.False
        loSeries.ArgumentScaleType = DevExpress.XtraCharts.ScaleType.Numerical

        Dim loDiagram As DevExpress.XtraCharts.XYDiagram
        For liIndex As Integer = 0 To aoResults.FittedPassCount.Length - 1
            loSeries.Points.Add(New DevExpress.XtraCharts.SeriesPoint(aoResults.FittedPassCount.GetValue(liIndex), aoResults.FittedValue.GetValue(liIndex)))
        Next

        aoChart.Series.Add(loSeries)

        ' The second series draws the measured means as points, bound by column name to the table
        ' set as data source, with pass as argument and mean as value.
        loSeries = New DevExpress.XtraCharts.Series(String.Empty, DevExpress.XtraCharts.ViewType.Point)
        loSeries.LabelsVisibility = DevExpress.Utils.DefaultBoolean.False
        loSeries.ArgumentScaleType = DevExpress.XtraCharts.ScaleType.Numerical
        loSeries.ArgumentDataMember = loReportDataTable.Columns(0).ColumnName
        loSeries.ValueDataMembers.AddRange(New String() {loReportDataTable.Columns(1).ColumnName})

        aoChart.Series.Add(loSeries)

        loDiagram = aoChart.Diagram

        CType(loDiagram.DefaultPane, DevExpress.XtraCharts.XYDiagramPaneBase).BackColor = System.Drawing.Color.Linen
        CType(CType(loDiagram.DefaultPane, DevExpress.XtraCharts.XYDiagramPaneBase).FillStyle, DevExpress.XtraCharts.FillStyle2D).FillMode = DevExpress.XtraCharts.FillMode.Solid


        loDiagram.AxisX.GridLines.Visible = True

        loDiagram.AxisX.Label.EnableAntialiasing = DevExpress.Utils.DefaultBoolean.False
        loDiagram.AxisX.Label.Font = New System.Drawing.Font(loDiagram.AxisX.Label.Font.FontFamily, 11)
        loDiagram.AxisX.Label.TextPattern = "{V:F0}"

        'Inhibit DevExpress from modifying the tick spacing and the axis range (since we have set our own Min configuration settings).
        loDiagram.AxisX.Label.ResolveOverlappingOptions.AllowHide = False
        loDiagram.AxisX.Label.ResolveOverlappingOptions.AllowRotate = False
        loDiagram.AxisX.Label.ResolveOverlappingOptions.AllowStagger = False
        loDiagram.AxisX.WholeRange.Auto = True
        loDiagram.AxisX.NumericScaleOptions.AutoGrid = False
        ' With automatic gridding off and a spacing of 1, ticks fall on every whole pass, and the
        ' F0 pattern shows them without decimals.
        loDiagram.AxisX.NumericScaleOptions.GridSpacing = 1

        loDiagram.AxisX.Title.EnableAntialiasing = DevExpress.Utils.DefaultBoolean.True
        loDiagram.AxisX.Title.Font = New System.Drawing.Font(loDiagram.AxisX.Title.Font.FontFamily, 12)

        ' Column 0 has no caption set, so its caption is its localized Pass column name.
        loDiagram.AxisX.Title.Text = loReportDataTable.Columns(0).Caption
        loDiagram.AxisX.Title.Visibility = DevExpress.Utils.DefaultBoolean.True


        loDiagram.AxisY.Label.EnableAntialiasing = DevExpress.Utils.DefaultBoolean.False
        loDiagram.AxisY.Label.Font = New System.Drawing.Font(loDiagram.AxisY.Label.Font.FontFamily, 11)

        'Inhibit DevExpress from modifying the tick spacing and the axis range (since we have set our own Min configuration settings).
        loDiagram.AxisY.Label.ResolveOverlappingOptions.AllowHide = False
        loDiagram.AxisY.Label.ResolveOverlappingOptions.AllowRotate = False
        loDiagram.AxisY.Label.ResolveOverlappingOptions.AllowStagger = False
        loDiagram.AxisY.WholeRange.Auto = True

        loDiagram.AxisY.Title.EnableAntialiasing = DevExpress.Utils.DefaultBoolean.True
        loDiagram.AxisY.Title.Font = New System.Drawing.Font(loDiagram.AxisY.Title.Font.FontFamily, 12)

        ' The caption from ToDataTable: the ICMV name, plus units when present.
        loDiagram.AxisY.Title.Text = loReportDataTable.Columns(1).Caption
        loDiagram.AxisY.Title.Visibility = DevExpress.Utils.DefaultBoolean.True


        aoChart.Titles.Clear()

        Dim loTitle As New DevExpress.XtraCharts.ChartTitle()
        loTitle.Dock = DevExpress.XtraCharts.ChartTitleDockStyle.Bottom
        loTitle.Text = "Compaction curve is valid only for data from the same roller with constant operation settings (speed, amplitudes, frequency)."
        loTitle.MaxLineCount = 3
        loTitle.WordWrap = True

        loTitle.Font = New System.Drawing.Font(loTitle.Font.FontFamily, 10)
        aoChart.Titles.Add(loTitle)

        ' Render is called only after both series are added and before the axis helper calls
        ' below.
        aoChart.Render()

        DXChartEx.SetAxisRange(loDiagram.AxisX)
        DXChartEx.SetAxisRange(loDiagram.AxisY)

        ' Placed after the SetAxisRange calls, so 0 is the last minimum assigned to the X range
        ' before annotation formatting.
        loDiagram.AxisX.WholeRange.MinValue = 0

        DXChartEx.FormatAxisAnnotation(loDiagram.AxisX)
        DXChartEx.FormatAxisAnnotation(loDiagram.AxisY)
    End Sub

#End Region

End Class
