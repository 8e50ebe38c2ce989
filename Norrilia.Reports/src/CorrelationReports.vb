' Builds a table of spot test values against correlation statistics, then charts it with the
' fitted values as a line and the means as points over the spot test values. ToDataTable makes one
' row per key of the results' TestStats. DrawCorrelationChart disposes any table already bound to
' the chart and binds a new one from ToDataTable. It then reads cells by position, so the
' enumeration order must match the order in which columns are added. A pass column is added only
' when some spot test has a positive pass number.
Imports System.Text

Imports DevExpress.Data.Helpers
Imports DevExpress.Utils
Imports DevExpress.XtraCharts
Imports DevExpress.XtraCharts.Native

Imports LORDATIX.Units

Imports Norrilia.Common
Imports Norrilia.Common.Utilities
Imports Norrilia.Languages

''' <summary>
''' Holds only shared members; the private constructor prevents instances.
''' </summary>
Public NotInheritable Class CorrelationReports

#Region "Enumerations"

  ''' <summary>
  ''' Ordinals serve as column indexes into the table, so this order must match the Columns.Add
  ''' order; PassName (index 4) exists only when the pass column was added.
  ''' </summary>
  Private Enum eCorrelationTableColumn
    Value
    Mean
    FittedValue
    Name
    PassName
  End Enum

#End Region

  Private Sub New()
  End Sub

#Region "Make DataTable"

  ''' <summary>
  ''' Each TestStats key must also be a key in aoSpotTests. The fitted value is read by position, so
  ''' FittedValues must follow the key enumeration order. The caller owns the returned table and
  ''' must dispose it.
  ''' </summary>
  Public Shared Function ToDataTable(ByVal aoSpotTests As SpotTestCollection, _
                                     ByVal aoResults As CorrelationResults) As DataTable

    ' Starts at -1 so the first increment gives index 0, the first fitted value.
    Dim liStatIndex As Integer = -1
    Dim loRow As DataRow
    Dim loTable As New DataTable
    Dim llWriteSpotTestPass As Boolean
    Dim liPass As Integer

    Try
      ' If every pass number is 0, -1 or -2, no pass column is written, so the raw data and final
      ' coverage labels appear only alongside at least one positive pass.
      llWriteSpotTestPass = aoSpotTests.Any(Function(item) item.PassNumber.GetValue > 0)

      loTable.MinimumCapacity = aoResults.TestStats.Count
      loTable.Locale = System.Globalization.CultureInfo.CurrentCulture

      loTable.Columns.Add(Strings.Value, GetType(Single))
      loTable.Columns.Add(Strings.Mean, GetType(Single))
      ' The number format is stored on the column so the chart can later take its decimal digits
      ' for the Y axis labels.
      loTable.Columns.Add(Strings.FittedValue, GetType(Single)).ExtendedProperties.Add(ExtendedPropertyName.NumberFormat, aoResults.FittedValues.NumericInfo.DisplayFormat)
      loTable.Columns.Add(Strings.Name, GetType(String))
      If llWriteSpotTestPass Then
        ' The column name stays the fixed "Pass" so DrawCorrelationChart can find it with
        ' Contains("Pass"); only the caption is localized.
        loTable.Columns.Add("Pass", GetType(String)).Caption = Strings.Pass
      End If

      For Each lsStat As String In aoResults.TestStats.Keys
        liStatIndex += 1

        loRow = loTable.Rows.Add
        loRow(eCorrelationTableColumn.Value) = aoSpotTests(lsStat).Value.GetValue
        loRow(eCorrelationTableColumn.Mean) = aoResults.TestStats(lsStat).Mean.GetValue
        loRow(eCorrelationTableColumn.FittedValue) = aoResults.FittedValues.GetValue(liStatIndex)
        loRow(eCorrelationTableColumn.Name) = aoSpotTests(lsStat).Name.GetValue

        If llWriteSpotTestPass Then

          liPass = aoSpotTests(lsStat).PassNumber.GetValue

          ' A pass of -2 is labelled raw data and -1 final coverage; any other value, for example
          ' 3, becomes the Pass caption followed by " 3".
          If liPass = -2 Then
            loRow(eCorrelationTableColumn.PassName) = Strings.RawData

          ElseIf liPass = -1 Then
            loRow(eCorrelationTableColumn.PassName) = Strings.FinalCoverage

          Else
            loRow(eCorrelationTableColumn.PassName) = Strings.Pass & " " & aoSpotTests(lsStat).PassNumber.ToString
          End If ' Was it the raw data pass, post-process pass, or normal pass

        End If ' If we need to write the pass

      Next ' For each statistic

      Return loTable
    Catch loEx As Exception
      ' Frees the partly built table before rethrowing so a failed build does not leak it.
      If Not loTable Is Nothing Then
        loTable.Dispose()
      End If

      Throw
    End Try

  End Function

#End Region

#Region "Create Graph"

  Public Shared Sub DrawCorrelationChart(ByVal aoChart As DXChartEx, _
                                         ByVal aoSpotTests As SpotTestCollection, _
                                         ByVal aoResults As CorrelationResults, _
                                         ByVal asMeasurement As String, _
                                         ByVal aSpotTestTypeName As String)

    ' Create a graph with the fitted values drawn as a line and the means
    ' drawn as points.

    Dim loAxisX, loAxisY As Axis2D
    Dim loTable As DataTable
    Dim lsMsg As StringBuilder
    Dim loSeries As Series = Nothing
    Dim lbWritePass As Boolean
    Dim loSubTitle As ChartTitle = Nothing

    Dim loColInfo As PropertyCollection

    Try

      aoChart.Legend.Visibility = DefaultBoolean.False
      aoChart.Series.Clear()

      ' Unbinds the old table before disposing it so the chart never holds a disposed source.
      loTable = TryCast(aoChart.DataSource, DataTable)
      If Not loTable Is Nothing Then
        aoChart.DataSource = Nothing
        loTable.Dispose()
      End If

      loTable = ToDataTable(aoSpotTests, aoResults)
      aoChart.DataSource = loTable

      ' Line series with x from the Value column and y from FittedValue; markers are hidden so it
      ' draws as a plain fit line.
      loSeries = New Series(String.Empty, ViewType.Line)
      loSeries.LabelsVisibility = DefaultBoolean.False
      DirectCast(loSeries.View, LineSeriesView).MarkerVisibility = DefaultBoolean.False
      loSeries.ArgumentDataMember = loTable.Columns(eCorrelationTableColumn.Value).ColumnName
      loSeries.ArgumentScaleType = ScaleType.Numerical
      loSeries.ValueDataMembers.AddRange(New String() {loTable.Columns(eCorrelationTableColumn.FittedValue).ColumnName})
      loSeries.ValueScaleType = ScaleType.Numerical

      aoChart.Series.Add(loSeries)

      ' loSeries now refers to the point series of means, whose points receive the tags below.
      loSeries = New Series(String.Empty, ViewType.Point)
      loSeries.LabelsVisibility = DefaultBoolean.False
      loSeries.ArgumentDataMember = loTable.Columns(eCorrelationTableColumn.Value).ColumnName
      loSeries.ArgumentScaleType = ScaleType.Numerical
      loSeries.ValueDataMembers.AddRange(New String() {loTable.Columns(eCorrelationTableColumn.Mean).ColumnName})

      aoChart.Series.Add(loSeries)

      lsMsg = New StringBuilder

      lbWritePass = loTable.Columns.Contains("Pass")

      ' Each point at index liIndex is paired with table row liIndex. Its tag lists ID, pass when
      ' present, and value, one per line.
      For liIndex As Integer = 0 To loSeries.Points.Count - 1

        Dim loDataRow As DataRow = loTable.Rows(liIndex)

        lsMsg.Clear()
        lsMsg.AppendLine(String.Format("{0}: {1}", Strings.ID, loDataRow(eCorrelationTableColumn.Name)))
        If lbWritePass Then
          lsMsg.AppendLine(String.Format("{0}: {1}", Strings.Pass, loDataRow(eCorrelationTableColumn.PassName)))
        End If

        ' Append rather than AppendLine, so the tag has no trailing newline.
        lsMsg.Append(String.Format("{0}: {1}", Strings.Value, loDataRow(eCorrelationTableColumn.Value)))

        loSeries.Points(liIndex).Tag = lsMsg.ToString
      Next

      loAxisX = DirectCast(aoChart.Diagram, XYDiagram).AxisX
      loAxisX.GridLines.Visible = True
      loAxisX.Label.EnableAntialiasing = DefaultBoolean.False
      loAxisX.Label.Font = New System.Drawing.Font(loAxisX.Label.Font.FontFamily, 11)

      loAxisX.Label.ResolveOverlappingOptions.AllowHide = False
      loAxisX.Label.ResolveOverlappingOptions.AllowRotate = False
      loAxisX.Label.ResolveOverlappingOptions.AllowStagger = False
      loAxisX.MinorCount = 1
      ' X range follows the data without forcing zero, while the Y axis below always includes
      ' zero.
      loAxisX.WholeRange.AlwaysShowZeroLevel = False
      loAxisX.WholeRange.Auto = True
      ' Side margins of zero make each axis end exactly at its data range.
      loAxisX.WholeRange.AutoSideMargins = False
      loAxisX.WholeRange.SideMarginsValue = 0
      loAxisX.Title.EnableAntialiasing = DefaultBoolean.True
      loAxisX.Title.Font = New System.Drawing.Font(loAxisX.Title.Font.FontFamily, 12)
      loAxisX.Title.Text = aSpotTestTypeName
      loAxisX.Title.Visibility = DefaultBoolean.True

      loAxisY = DirectCast(aoChart.Diagram, XYDiagram).AxisY
      loAxisY.Label.EnableAntialiasing = DefaultBoolean.False
      loAxisY.Label.Font = New System.Drawing.Font(loAxisY.Label.Font.FontFamily, 11)

      loAxisY.Label.ResolveOverlappingOptions.AllowHide = False
      loAxisY.Label.ResolveOverlappingOptions.AllowRotate = False
      loAxisY.Label.ResolveOverlappingOptions.AllowStagger = False
      loAxisY.MinorCount = 1
      loAxisY.WholeRange.AlwaysShowZeroLevel = True
      loAxisY.WholeRange.Auto = True
      loAxisY.WholeRange.AutoSideMargins = False
      loAxisY.WholeRange.SideMarginsValue = 0
      loAxisY.Title.EnableAntialiasing = DefaultBoolean.True
      loAxisY.Title.Font = New System.Drawing.Font(loAxisY.Title.Font.FontFamily, 12)
      loAxisY.Title.Visibility = DefaultBoolean.True

      loColInfo = loTable.Columns(eCorrelationTableColumn.FittedValue).ExtendedProperties

      If loColInfo.Count > 0 Then
        ' Doubled braces are literal, so 2 decimal digits give the pattern "{V:f2}"; without a
        ' stored format the raw value pattern is used.
        loAxisY.Label.TextPattern = String.Format("{{V:f{0}}}", DirectCast(loColInfo(ExtendedPropertyName.NumberFormat), System.Globalization.NumberFormatInfo).NumberDecimalDigits)
      Else
        loAxisY.Label.TextPattern = "{V}"
      End If

      loAxisY.Title.Text = asMeasurement

      ' The unit is appended to the measurement title only when the table has rows.
      If loTable.Rows.Count <> 0 Then
        If aoResults.FittedValues.NumericInfo.HasUnits Then
          loAxisY.Title.Text &= aoResults.FittedValues.NumericInfo.Unit.ToString(UnitFormat.Full)
        End If
      End If

      loAxisY.Title.Visibility = DefaultBoolean.True

      aoChart.Titles.Clear()

      loSubTitle = New ChartTitle
      loSubTitle.Font = New System.Drawing.Font(loSubTitle.Font.FontFamily, loAxisX.Title.Font.Size)
      loSubTitle.Dock = ChartTitleDockStyle.Top

      ' No statistics gives the not-enough-data text and fewer than 2 rows the failure text.
      ' Otherwise the fit is shown, for example "y = 1.5x + 0.2; R² = 0.98; n = 10".
      If aoResults.TestStats.Count = 0 Then
        loSubTitle.Text = "Not enough data for a regression analysis."
      Else
        If loTable.Rows.Count < 2 Then
          loSubTitle.Text = Strings.CorrelationFailed
        Else
          loSubTitle.Text = "y = " & aoResults.Coefficient.ToString & "x + " & aoResults.Intercept.ToString & "; R² = " & aoResults.RSquared.ToString & "; n = " & loTable.Rows.Count.ToString(Globalization.CultureInfo.CurrentCulture)
        End If

      End If

      aoChart.Titles.Add(loSubTitle)

      ' The axis ranges and annotations are applied after rendering.
      aoChart.Render()

      DXChartEx.SetAxisRange(loAxisX)
      DXChartEx.SetAxisRange(loAxisY)

      DXChartEx.FormatAxisAnnotation(loAxisX)
      DXChartEx.FormatAxisAnnotation(loAxisY)
    Catch ex As Exception

      ' Objects already added to the chart belong to it, so only a title or series not yet added
      ' is disposed. The line series is added before loSeries is reassigned, so any unadded series
      ' is the one still held. The error is then logged and rethrown.
      If Not loSubTitle Is Nothing AndAlso Not aoChart.Titles.Contains(loSubTitle) Then
        loSubTitle.Dispose()
      End If

      If Not loSeries Is Nothing AndAlso Not aoChart.Series.Contains(loSeries) Then
        loSeries.Dispose()
      End If

      Instrumentation.AddException(Of CorrelationReports)(ex)
      Throw
    End Try
  End Sub

#End Region

End Class
