' Turns filtered machine data into a three-panel C1Chart report: roller speed against distance,
' paver stop durations as bars, and a bitmap strip that colours each sensor's average temperature
' per distance segment. InitializeThermalProfileChart must run first, because the drawing methods
' look up the plot rows, plot areas and the axes named "PaverStops" and "ThermalProfile" that it
' creates. DrawChart then binds DataTables built from the view to chart series. DrawThermalProfile
' can be called again whenever the visible X range changes; it bins samples through CreateProfile
' and paints the result as the background of the third plot area.
Imports C1.WPF.C1Chart
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Readers

''' <summary>
''' Holds only Shared members; the private constructor keeps it from being instantiated.
''' </summary>
Public NotInheritable Class ThermalProfileReports
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds a grid of sensors by distance segments from the filtered samples, averages each cell
    ''' and maps the average to a legend colour. DrawThermalProfile turns the grid into rectangles.
    ''' </summary>
    Private Shared Function CreateProfile(ByVal afDistanceStart As Single, _
                                          ByVal afDistanceStop As Single, _
                                          ByVal aiLocationCount As Integer, _
                                          ByVal aoView As Norrilia.Common.MachineDataView, _
                                          ByVal aoLegend As DataLegend) As ThermalProfile
        ' Example: start 0, stop 100 and 10 locations give a segment width of 10.
        Dim fSegmentWidth As Single = (afDistanceStop - afDistanceStart) / aiLocationCount
        ' This is the minimum count of non-NaN samples a cell needs before it is coloured. It is
        ' half the segment width in distance units, and CInt rounds half to even, so a width of 5
        ' gives 2, not 3.
        Dim iSamplesRequired As Integer = CInt((fSegmentWidth * 0.5))
        Const iBackdropLevels As Integer = 2
        'create the empty profile segments
        Dim oTemperatures(,) As List(Of Single)
        Dim iSensorCount As Integer = aoView.MaxSensorCount
        ' The grid is sized sensors by (locations + 2), so valid column indices run from 0 to
        ' aiLocationCount + 1.
        ReDim oTemperatures(iSensorCount - 1, aiLocationCount - 1 + iBackdropLevels)
        ' This is only a capacity hint for each list: total samples divided by cell count, using
        ' integer division.
        Dim iTemperaturesPerSegment As Integer = aoView.DataLength \ oTemperatures.Length
        For X As Integer = 0 To iSensorCount - 1
            For Y As Integer = 0 To aiLocationCount - 1 + iBackdropLevels
                oTemperatures(X, Y) = New List(Of Single)(iTemperaturesPerSegment)
            Next
        Next X

        'find boundaries of profile
        Dim fSnappedStart As Double = (fSegmentWidth * Math.Floor(afDistanceStart / fSegmentWidth))
        ' Snapping the start down and the stop up to multiples of the width adds at most one
        ' segment at each end. Example: start 12, stop 97, 10 locations gives a width of 8.5, a
        ' snapped range of 8.5 to 102, and 11 segments, which stays within the 12 columns.
        Dim fSnappedStop As Double = (fSegmentWidth * Math.Ceiling(afDistanceStop / fSegmentWidth))
        ' Only samples in the filtered index are binned; the other arrays are read at those
        ' positions.
        Dim oIndices As ArraySegment(Of Integer) = aoView.GetIndex(DataViewIndex.Filtered)
        Dim oTemperature As (Single(), LORDATIX.Units.eUnit) = aoView.GetDataSingle(eDataSource.ThermalProfileIndex)
        Dim oSensorIndices() As Byte = aoView.GetDataBytes(eDataSource.SensorIndex)
        Dim oDistances As (Single(), LORDATIX.Units.eUnit) = aoView.GetDataSingle(eDataSource.Distance)

        For X As Integer = 0 To oIndices.Count - 1
            Dim iValueIndex As Integer = oIndices(X)
            Dim oDistance As Single = oDistances.Item1(iValueIndex)
            ' The range is half-open: a sample exactly at the snapped stop is dropped, and samples
            ' outside the range are ignored.
            If oDistance >= fSnappedStart AndAlso oDistance < fSnappedStop Then
                ' Example: with a snapped start of 8.5 and a width of 8.5, a distance of 30 falls
                ' in column floor(21.5 / 8.5) = 2.
                Dim iPosition As Integer = CInt(Math.Floor((oDistance - fSnappedStart) / fSegmentWidth))
                ' Sensor indices are 0-based in the data. Each must lie in 0..MaxSensorCount - 1,
                ' or the array access throws.
                oTemperatures(oSensorIndices(iValueIndex), iPosition).Add(oTemperature.Item1(iValueIndex))
            End If
        Next

        ' Erase drops this method's reference to the sensor index array once binning is done.
        Erase oSensorIndices

        'now calculate the segment's temperature, and find the closest color
        Dim ofTemperatureBounds() As Single 'lower bound of each level
        Dim ooTemperatureColors() As Drawing.Color
        ReDim ofTemperatureBounds(aoLegend.Levels.Count - 1)
        ReDim ooTemperatureColors(aoLegend.Levels.Count - 1)
        For X As Integer = 0 To aoLegend.Levels.Count - 1
            ofTemperatureBounds(X) = aoLegend.Levels(X).LowerBound.GetValue(oTemperature.Item2)
            ooTemperatureColors(X) = aoLegend.Levels(X).Color.GetValue()
        Next

        ' The profile has one entry per grid cell, sensor-major, matching the loop order below.
        Dim oProfile As New ThermalProfile((aiLocationCount + iBackdropLevels) * iSensorCount)

        Dim iPosition2 As Integer = 0

        For X As Integer = 0 To iSensorCount - 1
            For Y As Integer = 0 To aiLocationCount + iBackdropLevels - 1
                Dim oColor As Drawing.Color = Drawing.Color.Empty

                ' NaN samples are excluded both from the average and from the sample count tested
                ' on the next line.
                Dim ofValues() As Single = oTemperatures(X, Y).Where(Function(afValue) Not Single.IsNaN(afValue)).ToArray
                ' The Length = 0 test still blackens an empty cell when iSamplesRequired rounds to
                ' 0.
                If ofValues.Length = 0 OrElse ofValues.Length < iSamplesRequired Then
                    oColor = Drawing.Color.Black
                Else
                    Dim fAverage As Single = ofValues.Average
                    ' The first level, in legend order, whose lower bound the average reaches is
                    ' chosen. Example: bounds {80, 60, 40} and an average of 65 give level 1.
                    For Z As Integer = 0 To ofTemperatureBounds.Length - 1
                        If fAverage >= ofTemperatureBounds(Z) Then
                            oColor = ooTemperatureColors(Z)
                            Exit For
                        End If
                    Next
                    ' Color.Empty marks that no bound matched, meaning the average lies below
                    ' every bound, so the last level's colour is used.
                    If oColor.IsEmpty Then
                        oColor = ooTemperatureColors.Last
                    End If
                End If

                oProfile.Color2(iPosition2) = oColor
                ' Columns are shifted one to the left, so column 0 gets -1 and column c is drawn
                ' at pixel (c - 1) * width in DrawThermalProfile.
                oProfile.DistanceIndex(iPosition2) = Y - 1
                oProfile.SensorIndex(iPosition2) = X
                iPosition2 += 1
            Next
        Next

        Return oProfile
    End Function

    ''' <summary>
    ''' Converts paver stops to table by swapping the coordinate system if necessary
    ''' </summary>
    Public Shared Function PaverStopsToTable(ByVal aoResults As IEnumerable(Of Norrilia.Common.PaverStopResult), _
                                             ByVal aoSourceSRS As LORDATIX.GeoFramework.SpatialReferenceSystem, _
                                             ByVal aoTargetSRS As LORDATIX.GeoFramework.SpatialReferenceSystem, _
                                             ByVal aoUnits As UnitInformation, _
                                             ByVal abSingleLineCaption As Boolean) As DataTable
        ' The table starts as Nothing, so the Catch block can tell whether there is a partly built
        ' table to dispose.
        Dim oTable As DataTable = Nothing
        Dim osFormatString As String
        Dim osCaptionDelimiter As String
        ' A single-line caption is used for the chart axis title in DrawPaverStops; otherwise the
        ' unit goes on a second line for grid headers.
        If abSingleLineCaption Then
            osCaptionDelimiter = " "
        Else

            osCaptionDelimiter = vbNewLine
        End If
        Try

            oTable = New DataTable()
            oTable.Locale = Globalization.CultureInfo.CurrentCulture
            oTable.MinimumCapacity = aoResults.Count

            ' Geographic targets get degree columns with six decimals and no unit. Projected
            ' targets get one decimal and the SRS unit in the caption.
            If aoTargetSRS.IsGeographic Then
                'geographic
                'create empty table
                osFormatString = "f6"
                ' Columns must be added in ePaverStopTableColumn order, because callers and the
                ' row loop address them by ordinal (Y = 0 up to StopTime = 5).
                Dim oColumn As DataColumn = oTable.Columns.Add(NameOf(ePaverStopTableColumn.Y), GetType(Double))
                oColumn.Caption = Strings.Latitude
                oColumn.ExtendedProperties.Add(GridColumnProperty.FormatString, osFormatString)
                oColumn = oTable.Columns.Add(NameOf(ePaverStopTableColumn.X), GetType(Double))
                oColumn.Caption = Strings.Longitude
                oColumn.ExtendedProperties.Add(GridColumnProperty.FormatString, osFormatString)
            Else
                osFormatString = "f1"
                Dim oColumn As DataColumn = oTable.Columns.Add(NameOf(ePaverStopTableColumn.Y), GetType(Double))
                oColumn.Caption = String.Concat(Strings.Northing, osCaptionDelimiter, LORDATIX.Units.UnitConversion.Units(aoTargetSRS.Unit).ToString(LORDATIX.Units.UnitFormat.UnitOnly))
                oColumn.ExtendedProperties.Add(GridColumnProperty.FormatString, osFormatString)
                oColumn = oTable.Columns.Add(NameOf(ePaverStopTableColumn.X), GetType(Double))
                oColumn.Caption = String.Concat(Strings.Easting, osCaptionDelimiter, LORDATIX.Units.UnitConversion.Units(aoTargetSRS.Unit).ToString(LORDATIX.Units.UnitFormat.UnitOnly))
                oColumn.ExtendedProperties.Add(GridColumnProperty.FormatString, osFormatString)
            End If
            ' Distance is shown without decimals and captioned in the location unit from aoUnits,
            ' not the SRS unit.
            osFormatString = "f0"
            Dim oDistanceColumn As DataColumn = oTable.Columns.Add(NameOf(ePaverStopTableColumn.Distance), GetType(Single))
            oDistanceColumn.ExtendedProperties.Add(GridColumnProperty.FormatString, osFormatString)
            oDistanceColumn.Caption = String.Concat(Strings.Distance, osCaptionDelimiter, LORDATIX.Units.UnitConversion.Units(aoUnits.LocationUnit).ToString(LORDATIX.Units.UnitFormat.UnitOnly))
            ' This caption uses the enum member name itself followed by a fixed "(min)", not a
            ' localized string.
            oTable.Columns.Add(NameOf(ePaverStopTableColumn.Duration), GetType(Integer)).Caption = String.Concat(NameOf(ePaverStopTableColumn.Duration), osCaptionDelimiter, "(min)")

            ' A culture with no PM designator gets a 24-hour pattern; otherwise a 12-hour pattern
            ' with AM/PM is used.
            If Globalization.CultureInfo.CurrentCulture.DateTimeFormat.PMDesignator.Length = 0 Then
                osFormatString = "MMM dd, yyyy HH:mm"
            Else
                osFormatString = "MMM dd, yyyy hh:mm tt"
            End If

            Dim oColumn1 As DataColumn = oTable.Columns.Add(NameOf(ePaverStopTableColumn.StartTime), GetType(DateTime))
            oColumn1.Caption = Strings.StartTime
            oColumn1.ExtendedProperties.Add(GridColumnProperty.FormatString, osFormatString)

            Dim oColumn2 As DataColumn = oTable.Columns.Add(NameOf(ePaverStopTableColumn.StopTime), GetType(DateTime))
            oColumn2.Caption = Strings.StopTime
            oColumn2.ExtendedProperties.Add(GridColumnProperty.FormatString, osFormatString)

            For Each oResult In aoResults
                ' Each stop's X/Y is reprojected from the source SRS to the target SRS before
                ' storing.
                Dim oPoint As LORDATIX.GeoFramework.ScalarResult = Utils.ConvertLocation(oResult.X.GetValue(), oResult.Y.GetValue(), aoSourceSRS, aoTargetSRS)
                Dim oRow As DataRow = oTable.Rows.Add()
                ' Values are stored by ordinal: 0 Y, 1 X, 2 Distance, 3 Duration, 4 StartTime, 5
                ' StopTime. The assignment order does not matter.
                oRow(0) = oPoint.Y
                oRow(1) = oPoint.X
                oRow(2) = oResult.Distance.GetValue()
                oRow(4) = oResult.StartTime.GetValue()
                oRow(5) = oResult.StopTime.GetValue()
                oRow(3) = oResult.Duration.GetValue()
            Next

        Catch ex As Exception
            ' On any failure the partly built table is disposed, the exception is logged and then
            ' rethrown, so callers never receive a half-filled table.
            If oTable IsNot Nothing Then
                oTable.Dispose()
                oTable = Nothing
            End If
            Instrumentation.AddException(Of ThermalProfileReports)(ex)
            Throw
        End Try
        Return oTable
    End Function

    ''' <summary>
    ''' Adds the paver stop bars to the "PaverStops" axis, with distance on X and duration on Y.
    ''' </summary>
    Private Shared Sub DrawPaverStops(ByVal aoChart As C1Chart, ByVal aoResults As IEnumerable(Of Norrilia.Common.PaverStopResult), ByVal aoSourceSRS As LORDATIX.GeoFramework.SpatialReferenceSystem, ByVal aoTargetSRS As LORDATIX.GeoFramework.SpatialReferenceSystem, _
                                     ByVal aoUnits As UnitInformation)
        Dim oSeries As XYDataSeries
        Dim oTable As DataTable = Nothing
        Try
            ' The table is not disposed on success, because the series stays bound to its
            ' DefaultView. It must outlive the series.
            oTable = PaverStopsToTable(aoResults, aoSourceSRS, aoTargetSRS, aoUnits, True)

            oSeries = New XYDataSeries()
            oSeries.AxisY = "PaverStops"
            oSeries.ItemsSource = oTable.DefaultView
            ' Columns are looked up by enum ordinal, which relies on the column order in
            ' PaverStopsToTable.
            oSeries.XValueBinding = New System.Windows.Data.Binding(oTable.Columns(ePaverStopTableColumn.Distance).ColumnName)
            oSeries.ValueBinding = New System.Windows.Data.Binding(oTable.Columns(ePaverStopTableColumn.Duration).ColumnName)
            ' A bar series with RenderMode.None shows only the bars, with no connecting lines.
            oSeries.ChartType = ChartType.Bar
            oSeries.RenderMode = RenderMode.None
            oSeries.SymbolStroke = Windows.Media.Brushes.Blue
            oSeries.SymbolFill = Windows.Media.Brushes.Blue
            aoChart.Data.Children.Add(oSeries)
            ' This sets the shared X axis title from the distance caption, replacing the one set
            ' by DrawSpeed.
            aoChart.View.AxisX.Title = CreateAxisTitle(oTable.Columns(ePaverStopTableColumn.Distance).Caption, Windows.HorizontalAlignment.Center)
            aoChart.View.Axes("PaverStops").FontSize = 14
            aoChart.View.Axes("PaverStops").Title = CreateAxisTitle(String.Concat(Strings.StopDuration, vbNewLine, LORDATIX.Units.UnitConversion.Units(LORDATIX.Units.eUnit.Minutes).ToString(LORDATIX.Units.UnitFormat.UnitOnly)), Windows.HorizontalAlignment.Center)
        Catch
            ' The error is not rethrown here: the table is disposed and DrawChart goes on.
            If oTable IsNot Nothing Then oTable.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Builds a two-column table of distance and speed, one row for each index in aoResults.Index,
    ''' in that order.
    ''' </summary>
    Private Shared Function SpeedResultsToTable(ByVal aoView As Norrilia.Common.MachineDataView, ByVal aoResults As Norrilia.Common.ThermalProfileResults, ByVal aoSpeedUnit As LORDATIX.Units.eUnit) As DataTable
        Dim oTable As DataTable = Nothing

        Try
            oTable = New DataTable()
            oTable.Locale = Globalization.CultureInfo.CurrentCulture

            Dim oDistance As (Single(), LORDATIX.Units.eUnit) = aoView.GetDataSingle(eDataSource.Distance)

            Dim oDistanceColumn As DataColumn = oTable.Columns.Add(NameOf(eSpeedTableColumn.Distance), GetType(Single))
            ' The distance caption uses the distance data's own unit, attached with SpaceAndUnit
            ' formatting.
            oTable.Columns(eSpeedTableColumn.Distance).Caption = String.Concat(Strings.Distance, LORDATIX.Units.UnitConversion.Units(oDistance.Item2).ToString(LORDATIX.Units.UnitFormat.SpaceAndUnit))

            ' This overload returns speeds already converted to aoSpeedUnit.
            Dim oSpeeds() As Single = aoView.GetDataSingle(eDataSource.Speed, aoSpeedUnit)
            Dim oSpeedColumn As DataColumn = oTable.Columns.Add(NameOf(eSpeedTableColumn.Speed), GetType(Single))
            oTable.Columns(eSpeedTableColumn.Speed).Caption = String.Concat(Strings.MapRollerSpeed, vbNewLine, LORDATIX.Units.UnitConversion.Units(aoSpeedUnit).ToString(LORDATIX.Units.UnitFormat.UnitOnly))

            ' Each index must be valid in both the distance and speed arrays; an out-of-range
            ' index throws and is handled below.
            Dim oIndices() As Integer = aoResults.Index.GetValues()
            oTable.MinimumCapacity = oIndices.Length
            ' BeginLoadData and EndLoadData suspend notifications, index maintenance and
            ' constraints while rows are bulk-added.
            oTable.BeginLoadData()
            For X As Integer = 0 To oIndices.Length - 1
                Dim oRow As DataRow = oTable.NewRow()
                oRow(oDistanceColumn) = oDistance.Item1(oIndices(X))
                oRow(oSpeedColumn) = oSpeeds(oIndices(X))
                oTable.Rows.Add(oRow)
            Next
            oTable.EndLoadData()

        Catch ex As Exception
            ' On failure the partial table is disposed, logged and rethrown, just as in
            ' PaverStopsToTable.
            If oTable IsNot Nothing Then
                oTable.Dispose()
                oTable = Nothing
            End If
            Instrumentation.AddException(Of ThermalProfileReports)(ex)
            Throw
        End Try
        Return oTable
    End Function

    ''' <summary>
    ''' Plots speed against distance on the default Y axis as points joined by thin blue lines.
    ''' </summary>
    Private Shared Sub DrawSpeed(ByVal aoChart As C1Chart, ByVal aoView As Norrilia.Common.MachineDataView, ByVal aoResults As Norrilia.Common.ThermalProfileResults, ByVal aoSpeedUnit As LORDATIX.Units.eUnit)
        Dim oTable As DataTable = SpeedResultsToTable(aoView, aoResults, aoSpeedUnit)
        aoChart.View.AxisX.Title = CreateAxisTitle(oTable.Columns(eSpeedTableColumn.Distance).Caption, Windows.HorizontalAlignment.Center)
        aoChart.View.AxisY.FontSize = 14
        aoChart.View.AxisY.Title = CreateAxisTitle(oTable.Columns(eSpeedTableColumn.Speed).Caption, Windows.HorizontalAlignment.Center)

        Dim oSeries As New XYDataSeries()
        oSeries.ItemsSource = oTable.DefaultView
        oSeries.XValueBinding = New System.Windows.Data.Binding(oTable.Columns(eSpeedTableColumn.Distance).ColumnName)
        oSeries.ValueBinding = New System.Windows.Data.Binding(oTable.Columns(eSpeedTableColumn.Speed).ColumnName)
        oSeries.ChartType = ChartType.Scatter
        oSeries.RenderMode = RenderMode.Connections
        oSeries.ConnectionStroke = Windows.Media.Brushes.Blue
        oSeries.ConnectionStrokeThickness = 1
        aoChart.Data.Children.Add(oSeries)
    End Sub

    ''' <summary>
    ''' Sets up the chart once: zoom and pan actions, five rows, three plot areas, and the named
    ''' axes the drawing methods depend on.
    ''' </summary>
    Public Shared Sub InitializeThermalProfileChart(ByVal aoChart As C1Chart)
        Dim oPlotArea As PlotArea
        Dim oThermalProfileAxis As New Axis()
        Dim oPaverStopAxis As New C1.WPF.C1Chart.Axis()
        ' BeginUpdate and EndUpdate batch every change into a single refresh.
        aoChart.BeginUpdate()

        BarColumnOptions.SetSize(aoChart, 0.2)
        LineAreaOptions.SetOptimizationRadius(aoChart, 1)

        'Add the Zoom action defined by the left mouse button.
        aoChart.Actions.Add(New ZoomAction())
        ' Actions(0) and Actions(1) refer to the actions just added only when the collection was
        ' empty beforehand.
        aoChart.Actions(0).Modifiers = ModifierKeys.None
        aoChart.Actions(0).MouseButton = MouseButton.Left

        'Add the Translate action defined by the right mouse button.
        aoChart.Actions.Add(New TranslateAction())
        aoChart.Actions(1).MouseButton = MouseButton.Right
        aoChart.Actions(1).Modifiers = ModifierKeys.None
        'Create the PlotArea's rows by defining the PlotAreaRowDefinitions
        'collection of the View object.
        'The 1st PlotArea occupies half of the height.
        aoChart.View.PlotAreaRowDefinitions.Add(New PlotAreaRowDefinition())
        ' Rows 0 and 2 share the remaining height equally, because both have a star weight of 0.5.
        aoChart.View.PlotAreaRowDefinitions(0).Height = New System.Windows.GridLength(0.5, System.Windows.GridUnitType.Star)
        'The 2nd PlotArea is used for the RoadInfo axis label
        aoChart.View.PlotAreaRowDefinitions.Add(New PlotAreaRowDefinition())
        aoChart.View.PlotAreaRowDefinitions(1).Height = New System.Windows.GridLength(20)
        'The 3rd PlotArea occupies half of the height.
        aoChart.View.PlotAreaRowDefinitions.Add(New PlotAreaRowDefinition())
        aoChart.View.PlotAreaRowDefinitions(2).Height = New System.Windows.GridLength(0.5, System.Windows.GridUnitType.Star)
        'The 4th PlotArea is used for the time axis label
        aoChart.View.PlotAreaRowDefinitions.Add(New PlotAreaRowDefinition())
        aoChart.View.PlotAreaRowDefinitions(3).Height = New System.Windows.GridLength(20)
        'The 5th PlotArea is used for the thermal profile
        aoChart.View.PlotAreaRowDefinitions.Add(New PlotAreaRowDefinition())
        ' This 360-pixel height is only a start value; DrawThermalProfile resets it to the image
        ' height.
        aoChart.View.PlotAreaRowDefinitions(4).Height = New System.Windows.GridLength(360)

        '1st PlotArea occupies the 1st row.
        oPlotArea = New PlotArea()
        oPlotArea.Row = 0
        oPlotArea.Stroke = Windows.Media.Brushes.Black
        aoChart.View.PlotAreas.Add(oPlotArea)
        '3rd PlotArea occupies the 3rd row.
        oPlotArea = New PlotArea()
        oPlotArea.Row = 2
        oPlotArea.Stroke = Windows.Media.Brushes.Black
        aoChart.View.PlotAreas.Add(oPlotArea)

        '5th PlotArea occupies the 5th row.
        oPlotArea = New PlotArea()
        oPlotArea.Row = 4
        aoChart.View.PlotAreas.Add(oPlotArea)
        aoChart.View.AxisX.MajorGridStroke = System.Windows.Media.Brushes.Gainsboro
        aoChart.View.AxisX.MajorGridStrokeThickness = 1
        ' A MinScale of 0.05 limits zooming to 5 percent of the full X range.
        aoChart.View.AxisX.MinScale = 0.05
        aoChart.View.AxisX.AnnoFormat = "#,0"
        aoChart.View.AxisX.FontSize = 14
        ' The X axis is shared by all plot areas, so speed, stops and the profile strip stay
        ' aligned in distance.
        aoChart.View.AxisX.Min = 0


        aoChart.View.AxisY.MajorGridStroke = System.Windows.Media.Brushes.Gainsboro
        aoChart.View.AxisY.MajorGridStrokeThickness = 1
        aoChart.View.AxisY.MinScale = 1

        oPaverStopAxis.AxisType = AxisType.Y
        ' DrawPaverStops binds its series to this axis through this exact name.
        oPaverStopAxis.Name = "PaverStops"
        oPaverStopAxis.MajorGridStroke = System.Windows.Media.Brushes.Gainsboro
        oPaverStopAxis.MajorGridStrokeThickness = 1
        oPaverStopAxis.Min = 0
        oPaverStopAxis.MinScale = 1
        oPaverStopAxis.PlotAreaIndex = 2


        aoChart.View.Axes.Add(oPaverStopAxis)

        oThermalProfileAxis.AxisType = AxisType.Y
        oThermalProfileAxis.FontSize = 13
        oThermalProfileAxis.MinScale = 1
        oThermalProfileAxis.MajorTickHeight = 0
        oThermalProfileAxis.MinorTickHeight = 0
        oThermalProfileAxis.Min = 0
        oThermalProfileAxis.Name = "ThermalProfile"
        ' The axis is reversed so sensor 1 is at the top. DrawThermalProfile sets Max to the
        ' sensor count and places the labels.
        oThermalProfileAxis.Reversed = True
        oThermalProfileAxis.Title = CreateAxisTitle(Strings.ThermalProfile, Windows.HorizontalAlignment.Center)
        oThermalProfileAxis.PlotAreaIndex = 4
        aoChart.View.Axes.Add(oThermalProfileAxis)
        aoChart.EndUpdate()
    End Sub

    ''' <summary>
    ''' Clears all series and redraws speed and paver stops. Paver stops are reprojected from the
    ''' results' own SRS to aoTargetSRS.
    ''' </summary>
    Public Shared Sub DrawChart(ByVal aoChart As C1Chart, ByVal aoView As Norrilia.Common.MachineDataView, ByVal aoResults As Norrilia.Common.ThermalProfileResults, ByVal aoTargetSRS As LORDATIX.GeoFramework.SpatialReferenceSystem, ByVal aoUnits As UnitInformation)
        aoChart.BeginUpdate()
        aoChart.Data.Children.Clear()
        DrawSpeed(aoChart, aoView, aoResults, aoUnits.Units(eDataSource.Speed))
        DrawPaverStops(aoChart, aoResults.PaverStops, aoResults.SpatialReference, aoTargetSRS, aoUnits)
        aoChart.EndUpdate()
        ' UpdateLayout forces a layout pass, so values read afterwards, such as PlotRect and the
        ' axis actual range, reflect the new data.
        aoChart.UpdateLayout()
    End Sub

    ''' <summary>
    ''' Counts how often the filtered distance changes between the samples nearest afDistanceMin and
    ''' afDistanceMax. It returns 0 when there is no data.
    ''' </summary>
    Private Shared Function CountUniqueDistances(ByVal aoView As Norrilia.Common.MachineDataView, ByVal afDistanceMin As Double, ByVal afDistanceMax As Double) As Integer
        'get the index that corresponds to the inside of the machine
        Dim oIndices As ArraySegment(Of Integer) = aoView.GetIndex(DataViewIndex.Filtered)
        If oIndices.Count = 0 Then
            Return 0
        End If
        'get the actual distances
        Dim oDistances() As Single = LORDATIX.Extensions.GetValues(aoView.GetDataSingle(eDataSource.Distance).Item1, oIndices)
        If oDistances.Length = 0 Then
            Return 0
        End If
        'get the distance of the first frame that matches the requested time
        Dim iIndexFirst As Integer = LORDATIX.Arrays.FindNearestIndex(oDistances, CSng(afDistanceMin))
        'get the distance of the last frame that matches the requested time
        Dim iIndexLast As Integer = LORDATIX.Arrays.FindNearestIndex(oDistances, CSng(afDistanceMax))

        ' The Single.MinValue start makes the first distance count as a change. Repeated values
        ' count only once per run, so {5,5,6,7,7} gives 3 and {1,2,1} also gives 3.
        Dim fLastDistance As Single = Single.MinValue
        Dim iCount As Integer
        ' If the nearest index for the minimum lies after the one for the maximum, the loop does
        ' not run and the count is 0.
        For X As Integer = iIndexFirst To iIndexLast
            If fLastDistance <> oDistances(X) Then
                fLastDistance = oDistances(X)
                iCount += 1
            End If
        Next
        Return iCount

    End Function

    ''' <summary>
    ''' Derives the visible distance window from the X axis zoom (Scale) and scroll position
    ''' (Value), then draws the profile for it.
    ''' </summary>
    Public Shared Sub DrawThermalProfile(ByVal aoChart As C1.WPF.C1Chart.C1Chart, ByVal aoView As Norrilia.Common.MachineDataView, ByVal aoLegend As DataLegend)
        Dim fMin As Single
        Dim fMax As Single
        Dim fRange As Double = (aoChart.View.AxisX.ActualMax - aoChart.View.AxisX.ActualMin)
        ' Example: ActualMin 0, ActualMax 1000, Scale 0.2 and Value 0.5 give fMin = 0 + (1000 -
        ' 200) * 0.5 = 400 and fMax = 600.
        fMin = CSng(aoChart.View.AxisX.ActualMin + ((fRange - (aoChart.View.AxisX.Scale * fRange)) * aoChart.View.AxisX.Value))
        fMax = CSng(fMin + fRange * aoChart.View.AxisX.Scale)
        DrawThermalProfile(aoChart, aoView, fMin, fMax, aoLegend)
    End Sub


    ''' <summary>
    ''' Draws the ThermalProfile chart 
    ''' </summary>
    Public Shared Sub DrawThermalProfile(ByVal aoChart As C1.WPF.C1Chart.C1Chart, ByVal aoView As Norrilia.Common.MachineDataView, ByVal afDistanceMin As Double, ByVal afDistanceMax As Double, ByVal aoLegend As DataLegend)
        Dim oAxis As C1.WPF.C1Chart.Axis

        oAxis = aoChart.View.Axes("ThermalProfile")

        'first count the unique distances
        Dim iUniqueLocations As Integer = CountUniqueDistances(aoView, afDistanceMin, afDistanceMax)
        ' With no data in range, the sensor labels and the old image are cleared, so a stale
        ' profile is not left on screen.
        If iUniqueLocations = 0 Then
            oAxis.ItemsSource = Nothing
            aoChart.View.PlotAreas(2).Background = Nothing
            Return
        End If
        Try
            Dim iLocationHeight As Integer
            Dim iLocationWidth As Integer
            ' Example: a 600-pixel plot with 150 unique distances gives 3 * ceil(4) = 12 pixels
            ' per location and 50 locations. When locations outnumber pixels, each one is 2 pixels
            ' wide.
            If aoChart.View.PlotRect.Width > iUniqueLocations Then
                iLocationWidth = 3 * CInt(Math.Ceiling(aoChart.View.PlotRect.Width / iUniqueLocations))
            Else
                iLocationWidth = 2
            End If
            ' Convert.ToInt32 rounds half to even, so 8 sensors give 380 / 8 = 47.5, which becomes
            ' 48, and an image height of 386. A sensor count of 0 gives Infinity, which throws
            ' here and is logged by the Catch below.
            iLocationHeight = Convert.ToInt32(380 / aoView.MaxSensorCount)

            Dim iImageHeight As Integer = 2 + iLocationHeight * aoView.MaxSensorCount 'two extra pixels for borders
            aoChart.View.PlotAreaRowDefinitions(4).Height = New Windows.GridLength(iImageHeight)

            Dim iLocations As Integer
            ' A location wider than the whole plot is reduced to a single location.
            If iLocationWidth > aoChart.View.PlotRect.Width Then
                iLocations = 1
            Else
                iLocations = CInt(aoChart.View.PlotRect.Width / iLocationWidth)
            End If

            'create the profile segments
            Dim oProfile As ThermalProfile = CreateProfile(CSng(afDistanceMin), CSng(afDistanceMax), iLocations, aoView, aoLegend)

            'create the image
            Dim oImage As System.Windows.Media.Imaging.WriteableBitmap = System.Windows.Media.Imaging.BitmapFactory.[New](CInt(aoChart.View.PlotRect.Width), iImageHeight)
            ' The bitmap context keeps the pixel buffer locked while drawing, and the Using block
            ' releases it afterwards.
            Using oContext As System.Windows.Media.Imaging.BitmapContext = oImage.GetBitmapContext()
                For X As Integer = 0 To oProfile.Length - 1
                    ' DistanceIndex starts at -1, so the first column's rectangle begins one
                    ' location width to the left of pixel 0.
                    Dim iLocation As Integer = oProfile.DistanceIndex(X) * iLocationWidth
                    Dim iSensor As Integer = 1 + oProfile.SensorIndex(X) * iLocationHeight
                    Dim oColor As System.Windows.Media.Color = System.Windows.Media.Color.FromRgb(oProfile.Color2(X).R, oProfile.Color2(X).G, oProfile.Color2(X).B)
                    oImage.FillRectangle(iLocation, iSensor, iLocation + iLocationWidth, iSensor + iLocationHeight, oColor)
                Next
                ' Draws a one-pixel black frame around the whole image, on top of the filled
                ' cells.
                oImage.DrawRectangle(0, 0, Convert.ToInt32(Math.Truncate(aoChart.View.PlotRect.Width)), iImageHeight - 1, System.Windows.Media.Colors.Black)
            End Using

            Dim oBrush As New System.Windows.Media.ImageBrush(oImage)
            oBrush.AlignmentX = Windows.Media.AlignmentX.Left
            ' Stretch None with left alignment keeps bitmap pixels one to one with plot pixels, so
            ' columns line up with the X axis.
            oBrush.Stretch = System.Windows.Media.Stretch.None

            aoChart.BeginUpdate()

            'create the annotations on the Y-axis to indicate the sensor (as such, the axis Max is the sensor count, so half values will yield the tick positions
            oAxis.Max = aoView.MaxSensorCount


            ' Each label is placed at the middle of its sensor band. With 4 sensors, labels "1" to
            ' "4" sit at 0.5, 1.5, 2.5 and 3.5.
            Dim oList As New List(Of KeyValuePair(Of Object, Double))(12)

            For X As Integer = 1 To aoView.MaxSensorCount
                oList.Add(New KeyValuePair(Of Object, Double)(X.ToString(Globalization.CultureInfo.CurrentCulture), Convert.ToDouble(X) - 0.5))
            Next
            oAxis.ItemsSource = oList
            If oAxis.AxisLine IsNot Nothing Then
                oAxis.AxisLine.Visibility = Windows.Visibility.Hidden
                oAxis.AxisLine.StrokeThickness = 0
            End If

            ' PlotAreas(2) is the third plot area added, the one in row 4.
            aoChart.View.PlotAreas(2).Background = oBrush
            aoChart.EndUpdate()
        Catch ex As Exception
            Instrumentation.AddException(Of ThermalProfileReports)(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Wraps axis title text in a WPF Label with a fixed font size of 17.
    ''' </summary>
    Private Shared Function CreateAxisTitle(ByVal asText As String, ByVal aiHorizontalAlignment As System.Windows.HorizontalAlignment) As System.Windows.Controls.Label
        Return New Label() With {.Content = asText, .FontSize = 17, .HorizontalAlignment = aiHorizontalAlignment}
    End Function

    ''' <summary>
    ''' The member order must match the column order in PaverStopsToTable, because the members are
    ''' used as column ordinals.
    ''' </summary>
    Public Enum ePaverStopTableColumn
        Y
        X
        Distance
        Duration
        StartTime
        StopTime
    End Enum

    ''' <summary>
    ''' The member order matches the column order in SpeedResultsToTable, where the members are used
    ''' as column ordinals.
    ''' </summary>
    Private Enum eSpeedTableColumn
        Distance
        Speed
    End Enum

    ''' <summary>
    ''' Three parallel arrays hold one grid cell per index. A copy of the structure shares the same
    ''' arrays, because arrays are reference types.
    ''' </summary>
    Private Structure ThermalProfile
        Private ReadOnly miDistanceIndex() As Integer
        Private ReadOnly miSensorIndex() As Integer
        Private ReadOnly miColor2() As Drawing.Color
        Public ReadOnly Property Length As Integer


        ''' <summary>
        ''' As the default property, profile(i) returns the cell's distance column, which may be -1.
        ''' </summary>
        Default Public Property DistanceIndex(ByVal Index As Integer) As Integer
            Get
                Return miDistanceIndex(Index)
            End Get
            Friend Set(ByVal value As Integer)
                miDistanceIndex(Index) = value
            End Set
        End Property
        Public Property SensorIndex(ByVal Index As Integer) As Integer
            Get
                Return miSensorIndex(Index)
            End Get
            Friend Set(ByVal value As Integer)
                miSensorIndex(Index) = value
            End Set
        End Property

        Public Property Color2(ByVal Index As Integer) As Drawing.Color
            Get
                Return miColor2(Index)
            End Get
            Friend Set(ByVal value As Drawing.Color)
                miColor2(Index) = value
            End Set
        End Property


        ''' <summary>
        ''' Array.Resize on a Nothing array allocates a new one of aiCount elements. A structure
        ''' created without this constructor has no arrays and a Length of 0.
        ''' </summary>
        Friend Sub New(ByVal aiCount As Integer)
            _Length = aiCount
            Array.Resize(miDistanceIndex, aiCount)
            Array.Resize(miSensorIndex, aiCount)
            Array.Resize(miColor2, aiCount)
        End Sub
    End Structure


End Class
