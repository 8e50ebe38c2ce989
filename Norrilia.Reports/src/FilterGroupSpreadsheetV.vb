' Writes filter-group report data into C1.Excel worksheets using one column layout per machine
' category: compactor, paving thermal profiler and dielectric profiler. Each layout is a private
' enum of zero-based column indexes. The header method and the row method for a category both use
' that enum, so each label and its value always share a column. AddHeader picks the layout from
' the machine's category and fills row 0, taking units from the first data filter of the machine's
' filter library and from the project's unit and coordinate settings. AddRow picks the layout from
' the model's category, writes one row at the next free index, then top-aligns and word-wraps that
' row. Call AddHeader once before any AddRow on the same sheet, with matching categories.
Imports System.Globalization
Imports C1.Excel
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Strings = Norrilia.Languages.Strings

''' <summary>
''' Class to generate spreadsheet from FilterGroupReportM
''' </summary>
''' <remarks>
''' This has the following functions:
''' To initialize the sheet for Machine and add it's header row
''' To add rows of data to the sheet
''' </remarks>
Public NotInheritable Class FilterGroupSpreadsheetV

#Region "Creation"
    ''' <summary>
    ''' Hidden constructor.  All methods are exposed as
    ''' shared methods.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region "Column Definitions"

    ''' <summary>
    ''' Each member's value is its zero-based column index. ExportDate and NorriliaVersion are set
    ''' explicitly and every later member counts on from there, so inserting, removing or
    ''' reordering a member moves every later column in both the header and the data rows.
    ''' Counting on from 0, ExtraOpFilter lands at 54, which gives 55 columns in this layout.
    ''' </summary>
    Private Enum eColumnDps As Integer
        ExportDate = 0
        NorriliaVersion = 1
        FileName
        GroupName
        Generated
        OperationFilterName

        ''' <summary>
        ''' Columns 6 to 19 hold min/max pairs, with each Max always one index after its Min: air
        ''' voids 6-7, dielectric 8-9, density 10-11, height 12-13, quality 14-15, speed 16-17 and
        ''' temperature 18-19.
        ''' </summary>
        AirVoidsMin
        AirVoidsMax
        DielectricMin
        DielectricMax
        DensityMin
        DensityMax
        DielectricHeightMin
        DielectricHeightMax
        DielectricQualityMin
        DielectricQualityMax

        SpeedMin
        SpeedMax
        TemperatureMin
        TemperatureMax

        ''' <summary>
        ''' Files is column 20 and the sensor block is 21 to 24; the sensor columns appear only in
        ''' this layout. Machines and Designs follow at 25 and 26.
        ''' </summary>
        Files
        SensorLocation
        SensorID
        SensorOffset
        Calibration
        Machines
        Designs

        Time
        TimeExclusions

        ''' <summary>
        ''' The location block takes columns 29 to 40 and the exclusion block 41 to 53. Both blocks
        ''' keep the same member order, so a location column and its matching exclusion column are
        ''' always 12 apart.
        ''' </summary>
        LocSource
        LocAlignment
        LocDrawing
        LocLine
        LocNearOffset
        LocFarOffset
        LocStartRegion
        LocStartStation
        LocStopRegion
        LocStopStation
        LocNorthings
        LocEastings

        ExclusionName
        ExclusionSource
        ExclusionAlignmentFile
        ExclusionAlignment
        ExclusionLine
        ExclusionNearOffset
        ExclusionFarOffset
        ExclusionStartRegion
        ExclusionStartStation
        ExclusionStopRegion
        ExclusionStopStation
        ExclusionNorthings
        ExclusionEastings
        ExtraOpFilter
    End Enum

    ''' <summary>
    ''' Compactor layout, counted the same way as the dielectric one. CompMode is 6, the ICMV pair
    ''' 12-13, Files 21, the location block 26-37, the exclusion block 38-50 and ExtraOpFilter 51,
    ''' giving 52 columns. This is the only layout with a LocAlignmentFile column, and it has no
    ''' LocDrawing column.
    ''' </summary>
    Private Enum eColumnIC As Integer
        ExportDate = 0
        NorriliaVersion = 1
        FileName
        GroupName
        Generated
        OperationFilterName

        ''' <summary>
        ''' CompMode sits at column 6, before the amplitude pair at 7-8. AddHeaderIC writes the
        ''' amplitude labels first, but the enum index alone decides where each cell lands.
        ''' </summary>
        CompMode
        AmpMin
        AmpMax
        FreqMin
        FreqMax
        PassCount

        IcmvMin
        IcmvMax
        Direction

        SpeedMin
        SpeedMax
        ImpactsMin
        ImpactsMax
        TempMin
        TempMax

        Files
        Machines
        Designs

        Time
        TimeExclusions

        LocSource
        LocAlignmentFile
        LocAlignment
        LocLine
        LocNearOffset
        LocFarOffset
        LocStartRegion
        LocStartStation
        LocStopRegion
        LocStopStation
        LocNorthings
        LocEastings

        ExclusionName
        ExclusionSource
        ExclusionAlignmentFile
        ExclusionAlignment
        ExclusionLine
        ExclusionNearOffset
        ExclusionFarOffset
        ExclusionStartRegion
        ExclusionStartStation
        ExclusionStopRegion
        ExclusionStopStation
        ExclusionNorthings
        ExclusionEastings
        ExtraOpFilter
    End Enum

    ''' <summary>
    ''' Thermal profiler layout. The speed pair is 6-7, temperature 8-9, Files 10, Sensors 11,
    ''' Machines 12, Designs 13, Time 14-15, ColdEdge 16, location 17-28, exclusion 29-41 and
    ''' ExtraOpFilter 42, giving 43 columns.
    ''' </summary>
    Private Enum eColumnThermal As Integer
        ExportDate = 0
        NorriliaVersion = 1
        FileName
        GroupName
        Generated
        OperationFilterName

        SpeedMin
        SpeedMax
        TempMin
        TempMax

        Files
        Sensors
        Machines
        Designs

        Time
        TimeExclusions

        ''' <summary>
        ''' ColdEdge exists only in this layout. It sits between the time columns and the location
        ''' block, so adding a member before it shifts every location and exclusion column.
        ''' </summary>
        ColdEdge

        LocSource
        LocAlignment
        LocDrawing
        LocLine
        LocNearOffset
        LocFarOffset
        LocStartRegion
        LocStartStation
        LocStopRegion
        LocStopStation
        LocNorthings
        LocEastings

        ExclusionName
        ExclusionSource
        ExclusionAlignmentFile
        ExclusionAlignment
        ExclusionLine
        ExclusionNearOffset
        ExclusionFarOffset
        ExclusionStartRegion
        ExclusionStartStation
        ExclusionStopRegion
        ExclusionStopStation
        ExclusionNorthings
        ExclusionEastings
        ExtraOpFilter
    End Enum

#End Region

#Region "Methods - Sheet"
    ''' <summary>
    ''' Initialize the given sheet for displaying data
    ''' for the given machine
    ''' </summary>
    ''' <param name="aoSheet">Spreadsheet to initialize</param>
    ''' <param name="aoMachine">Machine associated with data</param>
    Public Shared Sub AddHeader(ByVal aoSheet As XLSheet, ByVal aoProject As Project, aoMachine As MachineProject)

        ' Dispatches on the machine's category. Any category other than these three has no Case,
        ' so the sheet is left without a header.
        Select Case aoMachine.Category

            Case eMachineCategory.Compactor
                FilterGroupSpreadsheetV.AddHeaderIC(aoSheet, aoProject, aoMachine)

            Case eMachineCategory.PavingThermalProfiler
                FilterGroupSpreadsheetV.AddHeaderThermal(aoSheet, aoProject, aoMachine)

            Case eMachineCategory.DielectricProfiler
                FilterGroupSpreadsheetV.AddHeaderDps(aoSheet, aoProject, aoMachine)
        End Select

    End Sub

    ''' <summary>
    ''' Initialize the given sheet for displaying data
    ''' for the given machine
    ''' </summary>
    ''' <param name="aoSheet">Spreadsheet to initialize</param>
    ''' <param name="aoMachine">Machine associated with data</param>
    Private Shared Sub AddHeaderDps(ByVal aoSheet As XLSheet, ByVal aoProject As Project, aoMachine As MachineProject)

        ' Only the first data filter in the library supplies units for the measurement headings.
        ' If the library has none, the result is Nothing and every unit suffix that depends on it
        ' becomes empty.
        Dim loOperation = aoMachine.FilterLibrary.DataFilters.FirstOrDefault
        Dim lsUnit As String

        ' Every header cell goes in row 0. Once this row exists, AddRow writes at Rows.Count, so
        ' the first data row lands at index 1.
        aoSheet(0, CInt(eColumnDps.ExportDate)).Value = "Date"
        aoSheet(0, CInt(eColumnDps.NorriliaVersion)).Value = "Norrilia Version"
        aoSheet(0, CInt(eColumnDps.FileName)).Value = "File Name"
        aoSheet(0, CInt(eColumnDps.GroupName)).Value = "Data Lot Filter Group Name"
        aoSheet(0, CInt(eColumnDps.Generated)).Value = "Generator"
        aoSheet(0, CInt(eColumnDps.OperationFilterName)).Value = "Operation Filter Name"

        'Air Voids
        lsUnit = If(loOperation Is Nothing,
                    String.Empty,
                    loOperation.ItemAsSingle(eFilterVariable.AirVoids).MinValue.NumericInfo.Unit.ToString)

        ' The air-voids label text comes from DataSourceType.ToString, so renaming that source's
        ' display text also changes these two headings.
        Dim lsType = DataSourceType.ToString(eDataSource.AirVoids)

        ' The unit text is appended directly after "Minimum" or "Maximum" with no separator, so
        ' any spacing or brackets must come from the unit's own text.
        aoSheet(0, CInt(eColumnDps.AirVoidsMin)).Value = $"{lsType} Minimum{lsUnit}"
        aoSheet(0, CInt(eColumnDps.AirVoidsMax)).Value = $"{lsType} Maximum{lsUnit}"

        'Dielectric
        lsType = DataSourceType.ToString(eDataSource.Dielectric)

        ' The dielectric, height and quality headings carry no unit suffix. Only air voids,
        ' density, speed and temperature take one from the filter.
        aoSheet(0, CInt(eColumnDps.DielectricMin)).Value = $"{lsType} Minimum"
        aoSheet(0, CInt(eColumnDps.DielectricMax)).Value = $"{lsType} Maximum"

        'Depth
        lsType = DataSourceType.ToString(eDataSource.DielectricHeight)

        ' The label comes from the DielectricHeight source text, though the section is marked as
        ' depth.
        aoSheet(0, CInt(eColumnDps.DielectricHeightMin)).Value = $"{lsType} Minimum"
        aoSheet(0, CInt(eColumnDps.DielectricHeightMax)).Value = $"{lsType} Maximum"

        'Quality
        lsType = DataSourceType.ToString(eDataSource.DielectricQuality)

        aoSheet(0, CInt(eColumnDps.DielectricQualityMin)).Value = $"{lsType} Minimum"
        aoSheet(0, CInt(eColumnDps.DielectricQualityMax)).Value = $"{lsType} Maximum"

        'Density
        lsUnit = If(loOperation Is Nothing,
                    String.Empty,
                    loOperation.ItemAsSingle(eFilterVariable.DielectricDensity).MinValue.NumericInfo.Unit.ToString)

        lsType = DataSourceType.ToString(eDataSource.Density)

        ' Density is written after quality here, but its enum index places it at columns 10-11,
        ' between dielectric and height.
        aoSheet(0, CInt(eColumnDps.DensityMin)).Value = $"{lsType} Minimum{lsUnit}"
        aoSheet(0, CInt(eColumnDps.DensityMax)).Value = $"{lsType} Maximum{lsUnit}"

        'Speed
        lsUnit = If(loOperation Is Nothing,
                    String.Empty,
                    loOperation.ItemAsSingle(eFilterVariable.Speed).MinValue.NumericInfo.Unit.ToString)

        ' Speed and temperature use fixed English label text, with only the unit taken from the
        ' filter.
        aoSheet(0, CInt(eColumnDps.SpeedMin)).Value = $"Speed Minimum{lsUnit}"
        aoSheet(0, CInt(eColumnDps.SpeedMax)).Value = $"Speed Maximum{lsUnit}"

        'Temperature
        lsUnit = If(loOperation Is Nothing,
                    String.Empty,
                    loOperation.ItemAsSingle(eFilterVariable.SurfaceTemperature).MinValue.NumericInfo.Unit.ToString)

        aoSheet(0, CInt(eColumnDps.TemperatureMin)).Value = $"Temperature Minimum{lsUnit}"
        aoSheet(0, CInt(eColumnDps.TemperatureMax)).Value = $"Temperature Maximum{lsUnit}"

        'Files
        aoSheet(0, CInt(eColumnDps.Files)).Value = "Imported Files"

        'Sensors
        aoSheet(0, CInt(eColumnDps.SensorLocation)).Value = "Sensor location"
        aoSheet(0, CInt(eColumnDps.SensorID)).Value = "Sensor ID"
        aoSheet(0, CInt(eColumnDps.SensorOffset)).Value = "Sensor offset"
        ' The calibration heading uses a localized resource, while its sensor neighbours use fixed
        ' English text.
        aoSheet(0, CInt(eColumnDps.Calibration)).Value = Strings.Calibration

        'Machines
        aoSheet(0, CInt(eColumnDps.Machines)).Value = "Machines"

        'Designs
        aoSheet(0, CInt(eColumnDps.Designs)).Value = Strings.DataLotNames

        'Time
        aoSheet(0, CInt(eColumnDps.Time)).Value = "Time"
        aoSheet(0, CInt(eColumnDps.TimeExclusions)).Value = "Time Exclusions"

        'Location
        aoSheet(0, CInt(eColumnDps.LocSource)).Value = "Location Source"
        aoSheet(0, CInt(eColumnDps.LocAlignment)).Value = "Location Alignment"
        aoSheet(0, CInt(eColumnDps.LocDrawing)).Value = "Location Drawing"
        aoSheet(0, CInt(eColumnDps.LocLine)).Value = "Location Line"

        'Location - offset
        lsUnit = If(aoProject.CurrentUnits.LocationUnit = eUnit.Meters, "m", "ft")

        ' The offset unit comes from the project's LocationUnit: "m" for Meters and "ft" for any
        ' other value. The localized template is used as the format string, so the unit appears
        ' only where that template places a {0}.
        aoSheet(0, CInt(eColumnDps.LocNearOffset)).Value = String.Format(
            CultureInfo.CurrentCulture, Strings.OffsetFilterStartOffset, lsUnit)

        aoSheet(0, CInt(eColumnDps.LocFarOffset)).Value = String.Format(
            CultureInfo.CurrentCulture, Strings.OffsetFilterStopOffset, lsUnit)

        ' The station headings take their unit from the display SRS distance unit rather than from
        ' LocationUnit. The offset and station headings in the same block can therefore show
        ' different units.
        Dim leUnit = aoProject.DisplaySRS.DistanceUnit
        lsUnit = UnitConversion.Units(leUnit).ToString

        aoSheet(0, CInt(eColumnDps.LocStartRegion)).Value = Strings.StartRegion
        aoSheet(0, CInt(eColumnDps.LocStartStation)).Value = Strings.StartStation & lsUnit

        aoSheet(0, CInt(eColumnDps.LocStopRegion)).Value = Strings.StopRegion
        aoSheet(0, CInt(eColumnDps.LocStopStation)).Value = Strings.StopStation & lsUnit

        ' A geographic primary SRS gives " (°)". Otherwise the same distance-unit text as the
        ' stations is appended.
        lsUnit = If(aoProject.DisplaySRS.PrimarySRS.IsGeographic, " (°)", UnitConversion.Units(aoProject.DisplaySRS.DistanceUnit).ToString)

        aoSheet(0, CInt(eColumnDps.LocNorthings)).Value = "Location Northings" & lsUnit
        aoSheet(0, CInt(eColumnDps.LocEastings)).Value = "Location Eastings" & lsUnit

        'Exclusion
        aoSheet(0, CInt(eColumnDps.ExclusionName)).Value = "Exclusion Name"
        ' Exclusion headings reuse the location wording with an "Exclusion" prefix, so a reader
        ' can pair each exclusion column with its location counterpart.
        aoSheet(0, CInt(eColumnDps.ExclusionSource)).Value = "Exclusion Source"
        aoSheet(0, CInt(eColumnDps.ExclusionAlignmentFile)).Value = "Exclusion Alignment File"
        aoSheet(0, CInt(eColumnDps.ExclusionAlignment)).Value = "Exclusion Alignment"
        aoSheet(0, CInt(eColumnDps.ExclusionLine)).Value = "Exclusion Line"

        'Exclusion - offset
        leUnit = aoProject.DisplaySRS.DistanceUnit
        ' Unlike the location offsets above, the exclusion offset headings take their unit from
        ' the display SRS distance unit.
        lsUnit = UnitConversion.Units(leUnit).ToString

        ' The "Exclusion " prefix is concatenated before the formatted template, so the template's
        ' own text follows it unchanged.
        aoSheet(0, CInt(eColumnDps.ExclusionNearOffset)).Value = "Exclusion " & String.Format(
            CultureInfo.CurrentCulture, Strings.OffsetFilterStartOffset, lsUnit)

        aoSheet(0, CInt(eColumnDps.ExclusionFarOffset)).Value = "Exclusion " & String.Format(
            CultureInfo.CurrentCulture, Strings.OffsetFilterStopOffset, lsUnit)

        leUnit = aoProject.DisplaySRS.DistanceUnit
        ' The exclusion station headings use the same display SRS distance unit as the exclusion
        ' offsets.
        lsUnit = UnitConversion.Units(leUnit).ToString

        aoSheet(0, CInt(eColumnDps.ExclusionStartRegion)).Value = "Exclusion " & Strings.StartRegion
        aoSheet(0, CInt(eColumnDps.ExclusionStartStation)).Value = "Exclusion " & Strings.StartStation & lsUnit

        aoSheet(0, CInt(eColumnDps.ExclusionStopRegion)).Value = "Exclusion " & Strings.StopRegion
        aoSheet(0, CInt(eColumnDps.ExclusionStopStation)).Value = "Exclusion " & Strings.StopStation & lsUnit

        ' The projected case uses leUnit as read just above, and the geographic case uses degrees,
        ' as for location.
        lsUnit = If(aoProject.DisplaySRS.PrimarySRS.IsGeographic, " (°)", UnitConversion.Units(leUnit).ToString)

        aoSheet(0, CInt(eColumnDps.ExclusionNorthings)).Value = "Exclusion Northings" & lsUnit
        aoSheet(0, CInt(eColumnDps.ExclusionEastings)).Value = "Exclusion Eastings" & lsUnit

        'Extra filters
        aoSheet(0, CInt(eColumnDps.ExtraOpFilter)).Value = "Custom Operation Filters"

    End Sub

    ''' <summary>
    ''' Initialize the given sheet for displaying data
    ''' for the given machine
    ''' </summary>
    ''' <param name="aoSheet">Spreadsheet to initialize</param>
    ''' <param name="aoMachine">Machine associated with data</param>
    Private Shared Sub AddHeaderIC(ByVal aoSheet As XLSheet, ByVal aoProject As Project, aoMachine As MachineProject)
        ' Both branches of the ICMV block below assign lsName before it is used, so this starting
        ' value never reaches a heading.
        Dim lsName As String = ""
        Dim lsUnit As String
        ' As in the other layouts, units come from the first data filter only, and an empty
        ' library leaves the unit suffixes empty.
        Dim loOperation = aoMachine.FilterLibrary.DataFilters.FirstOrDefault

        aoSheet(0, CInt(eColumnIC.ExportDate)).Value = "Date"
        aoSheet(0, CInt(eColumnIC.NorriliaVersion)).Value = "Norrilia Version"
        aoSheet(0, CInt(eColumnIC.FileName)).Value = "File Name"
        aoSheet(0, CInt(eColumnIC.GroupName)).Value = "Data Lot Filter Group Name"
        aoSheet(0, CInt(eColumnIC.Generated)).Value = "Generator"
        aoSheet(0, CInt(eColumnIC.OperationFilterName)).Value = "Operation Filter Name"

        'Amplitude - min and max
        lsUnit = If(loOperation Is Nothing,
                    String.Empty,
                    loOperation.ItemAsSingle(eFilterVariable.Amplitude).MinValue.NumericInfo.Unit.ToString)

        ' The amplitude unit is appended with no separator, the same as the other unit headings.
        aoSheet(0, CInt(eColumnIC.AmpMin)).Value = "Amplitude Minimum" & lsUnit
        aoSheet(0, CInt(eColumnIC.AmpMax)).Value = "Amplitude Maximum" & lsUnit

        'Compaction mode
        aoSheet(0, CInt(eColumnIC.CompMode)).Value = "Compaction Mode"

        'Frequency - min and max
        lsUnit = If(loOperation Is Nothing,
                    String.Empty,
                    loOperation.ItemAsSingle(eFilterVariable.Frequency).MinValue.NumericInfo.Unit.ToString)

        ' The frequency pair occupies columns 9-10, after the amplitude pair, whatever order the
        ' headings are written in.
        aoSheet(0, CInt(eColumnIC.FreqMin)).Value = "Frequency Minimum" & lsUnit
        aoSheet(0, CInt(eColumnIC.FreqMax)).Value = "Frequency Maximum" & lsUnit

        'Pass Count
        aoSheet(0, CInt(eColumnIC.PassCount)).Value = "Pass Count"

        'ICMV - min and max
        If loOperation IsNot Nothing Then
            ' Takes the first filter that is applicable and whose variable is in the compactor
            ' ICMV set. TryCast gives Nothing when that filter is not a FilterParameterSingle,
            ' which leaves the default heading in place.
            Dim loIcmvFilter = TryCast(loOperation.FirstOrDefault(
                Function(item As FilterBase) item.IsApplicable.GetValue() AndAlso
                                         CompactorFactory.IcmvFilters.Contains(item.Variable.GetValue())),
                FilterParameterSingle)

            ' Default heading used when no matching filter is found.
            lsName = "ICMV"
            lsUnit = String.Empty

            If loIcmvFilter IsNot Nothing Then

                ' Unlike the other unit headings, this one checks HasUnits first, so a unitless
                ' ICMV variable gets no suffix instead of the unit's text.
                lsUnit = If(loIcmvFilter.MinValue.NumericInfo.HasUnits,
                            loIcmvFilter.MinValue.NumericInfo.Unit.ToString,
                            String.Empty)

                ' The heading takes the variable's own text. For example, a matching variable with
                ' a unit gives "<variable> Minimum<unit>" in column 12 and "<variable>
                ' Maximum<unit>" in column 13.
                lsName = loIcmvFilter.Variable.ToString
            End If
        Else
            ' With no data filter at all, the headings read "ICMV Minimum" and "ICMV Maximum" with
            ' no unit.
            lsName = "ICMV"
            lsUnit = String.Empty
        End If

        aoSheet(0, CInt(eColumnIC.IcmvMin)).Value = lsName & " Minimum" & lsUnit
        aoSheet(0, CInt(eColumnIC.IcmvMax)).Value = lsName & " Maximum" & lsUnit

        'Direction
        aoSheet(0, CInt(eColumnIC.Direction)).Value = "Direction"

        'Speed - min and max
        lsUnit = If(loOperation Is Nothing,
                    String.Empty,
                    loOperation.ItemAsSingle(eFilterVariable.Speed).MinValue.NumericInfo.Unit.ToString)

        ' The speed unit is read from the same first filter, with an empty suffix when there is
        ' none.
        aoSheet(0, CInt(eColumnIC.SpeedMin)).Value = "Speed Minimum" & lsUnit
        aoSheet(0, CInt(eColumnIC.SpeedMax)).Value = "Speed Maximum" & lsUnit

        'Impacts per foot - min and max
        aoSheet(0, CInt(eColumnIC.ImpactsMin)).Value = "Impacts per foot Minimum"
        ' The impacts headings are fixed text with no unit taken from the filter.
        aoSheet(0, CInt(eColumnIC.ImpactsMax)).Value = "Impacts per foot Maximum"

        'Temperature
        lsUnit = If(loOperation Is Nothing,
                    String.Empty,
                    loOperation.ItemAsSingle(eFilterVariable.SurfaceTemperature).MinValue.NumericInfo.Unit.ToString)

        ' The temperature pair is columns 19-20, the last of the compactor measurement columns.
        aoSheet(0, CInt(eColumnIC.TempMin)).Value = "Temperature Minimum" & lsUnit
        aoSheet(0, CInt(eColumnIC.TempMax)).Value = "Temperature Maximum" & lsUnit

        'File
        aoSheet(0, CInt(eColumnIC.Files)).Value = "Imported Files"

        'Machines
        aoSheet(0, CInt(eColumnIC.Machines)).Value = "Machines"

        'Design
        aoSheet(0, CInt(eColumnIC.Designs)).Value = Strings.DataLotNames

        'Time
        aoSheet(0, CInt(eColumnIC.Time)).Value = "Time"
        aoSheet(0, CInt(eColumnIC.TimeExclusions)).Value = "Time Exclusions"

        'Location
        aoSheet(0, CInt(eColumnIC.LocSource)).Value = "Location Source"
        ' This layout labels column 27 as the alignment file. The other two layouts use that
        ' position for an alignment and then a drawing column.
        aoSheet(0, CInt(eColumnIC.LocAlignmentFile)).Value = "Location Alignment File"
        aoSheet(0, CInt(eColumnIC.LocAlignment)).Value = "Location Alignment"
        aoSheet(0, CInt(eColumnIC.LocLine)).Value = "Location Line"

        'Location - offset
        lsUnit = If(aoProject.CurrentUnits.LocationUnit = eUnit.Meters, "m", "ft")

        ' The offset unit follows the same LocationUnit rule as in the other layouts: "m" only for
        ' Meters, otherwise "ft".
        aoSheet(0, CInt(eColumnIC.LocNearOffset)).Value = String.Format(
            CultureInfo.CurrentCulture, Strings.OffsetFilterStartOffset, lsUnit)

        aoSheet(0, CInt(eColumnIC.LocFarOffset)).Value = String.Format(
            CultureInfo.CurrentCulture, Strings.OffsetFilterStopOffset, lsUnit)

        ' The station headings use the display SRS distance unit, which may differ from the offset
        ' unit above.
        Dim leUnit = aoProject.DisplaySRS.DistanceUnit
        lsUnit = UnitConversion.Units(leUnit).ToString

        aoSheet(0, CInt(eColumnIC.LocStartRegion)).Value = Strings.StartRegion
        aoSheet(0, CInt(eColumnIC.LocStartStation)).Value = Strings.StartStation & lsUnit

        aoSheet(0, CInt(eColumnIC.LocStopRegion)).Value = Strings.StopRegion
        aoSheet(0, CInt(eColumnIC.LocStopStation)).Value = Strings.StopStation & lsUnit

        ' Northings and eastings get " (°)" for a geographic SRS and the distance-unit text
        ' otherwise.
        lsUnit = If(aoProject.DisplaySRS.PrimarySRS.IsGeographic, " (°)", UnitConversion.Units(leUnit).ToString)

        aoSheet(0, CInt(eColumnIC.LocNorthings)).Value = "Location Northings" & lsUnit
        aoSheet(0, CInt(eColumnIC.LocEastings)).Value = "Location Eastings" & lsUnit

        'Exclusion
        aoSheet(0, CInt(eColumnIC.ExclusionName)).Value = "Exclusion Name"
        aoSheet(0, CInt(eColumnIC.ExclusionSource)).Value = "Exclusion Source"
        aoSheet(0, CInt(eColumnIC.ExclusionAlignmentFile)).Value = "Exclusion Alignment File"
        aoSheet(0, CInt(eColumnIC.ExclusionAlignment)).Value = "Exclusion Alignment"
        aoSheet(0, CInt(eColumnIC.ExclusionLine)).Value = "Exclusion Line"

        'Exclusion - offset
        leUnit = aoProject.DisplaySRS.DistanceUnit
        ' The exclusion offsets use the display SRS distance unit, not LocationUnit.
        lsUnit = UnitConversion.Units(leUnit).ToString

        aoSheet(0, CInt(eColumnIC.ExclusionNearOffset)).Value = "Exclusion " & String.Format(
            CultureInfo.CurrentCulture, Strings.OffsetFilterStartOffset, lsUnit)

        aoSheet(0, CInt(eColumnIC.ExclusionFarOffset)).Value = "Exclusion " & String.Format(
            CultureInfo.CurrentCulture, Strings.OffsetFilterStopOffset, lsUnit)

        leUnit = aoProject.DisplaySRS.DistanceUnit
        lsUnit = UnitConversion.Units(leUnit).ToString

        aoSheet(0, CInt(eColumnIC.ExclusionStartRegion)).Value = "Exclusion " & Strings.StartRegion
        aoSheet(0, CInt(eColumnIC.ExclusionStartStation)).Value = "Exclusion " & Strings.StartStation & lsUnit

        aoSheet(0, CInt(eColumnIC.ExclusionStopRegion)).Value = "Exclusion " & Strings.StopRegion
        aoSheet(0, CInt(eColumnIC.ExclusionStopStation)).Value = "Exclusion " & Strings.StopStation & lsUnit

        ' Same geographic test as for location, applied to the exclusion northings and eastings.
        lsUnit = If(aoProject.DisplaySRS.PrimarySRS.IsGeographic, " (°)", UnitConversion.Units(leUnit).ToString)

        aoSheet(0, CInt(eColumnIC.ExclusionNorthings)).Value = "Exclusion Northings" & lsUnit
        aoSheet(0, CInt(eColumnIC.ExclusionEastings)).Value = "Exclusion Eastings" & lsUnit

        'Extra filters
        aoSheet(0, CInt(eColumnIC.ExtraOpFilter)).Value = "Custom Operation Filters"

    End Sub

    ''' <summary>
    ''' Initialize the given sheet for displaying data
    ''' for the given machine
    ''' </summary>
    ''' <param name="aoSheet">Spreadsheet to initialize</param>
    ''' <param name="aoMachine">Machine associated with data</param>
    Private Shared Sub AddHeaderThermal(ByVal aoSheet As XLSheet, ByVal aoProject As Project, aoMachine As MachineProject)

        ' Only the first data filter supplies the speed and temperature units.
        Dim loOperation = aoMachine.FilterLibrary.DataFilters.FirstOrDefault
        Dim lsUnit As String

        aoSheet(0, CInt(eColumnThermal.ExportDate)).Value = "Date"
        aoSheet(0, CInt(eColumnThermal.NorriliaVersion)).Value = "Norrilia Version"
        aoSheet(0, CInt(eColumnThermal.FileName)).Value = "File Name"
        aoSheet(0, CInt(eColumnThermal.GroupName)).Value = "Data Lot Filter Group Name"
        aoSheet(0, CInt(eColumnThermal.Generated)).Value = "Generator"
        aoSheet(0, CInt(eColumnThermal.OperationFilterName)).Value = "Operation Filter Name"

        ' Speed - Min
        lsUnit = If(loOperation Is Nothing,
                    String.Empty,
                    loOperation.ItemAsSingle(eFilterVariable.Speed).MinValue.NumericInfo.Unit.ToString)

        ' The speed maximum heading reuses the unit just computed. Min and max always share the
        ' unit read from MinValue.
        aoSheet(0, CInt(eColumnThermal.SpeedMin)).Value = "Speed Minimum" & lsUnit

        ' Speed - Max
        aoSheet(0, CInt(eColumnThermal.SpeedMax)).Value = "Speed Maximum" & lsUnit

        ' Temperature - Min
        lsUnit = If(loOperation Is Nothing,
                    String.Empty,
                    loOperation.ItemAsSingle(eFilterVariable.SurfaceTemperature).MinValue.NumericInfo.Unit.ToString)

        ' The temperature pair likewise shares the unit taken from the filter's minimum value.
        aoSheet(0, CInt(eColumnThermal.TempMin)).Value = "Temperature Minimum" & lsUnit

        ' Temperature - Max
        aoSheet(0, CInt(eColumnThermal.TempMax)).Value = "Temperature Maximum" & lsUnit

        'Files
        aoSheet(0, CInt(eColumnThermal.Files)).Value = "Imported Files"

        ' Sensors
        aoSheet(0, CInt(eColumnThermal.Sensors)).Value = "Sensors"

        ' Machines
        aoSheet(0, CInt(eColumnThermal.Machines)).Value = "Machines"

        ' Designs
        aoSheet(0, CInt(eColumnThermal.Designs)).Value = Strings.DataLotNames

        ' Time
        aoSheet(0, CInt(eColumnThermal.Time)).Value = "Time"
        ' The time columns 14-15 come just before the cold-edge column.
        aoSheet(0, CInt(eColumnThermal.TimeExclusions)).Value = "Time Exclusions"

        ' Cold Edge
        aoSheet(0, CInt(eColumnThermal.ColdEdge)).Value = Strings.ColdEdgeFilter

        ' Location
        aoSheet(0, CInt(eColumnThermal.LocSource)).Value = "Location Source"
        ' Columns 18 and 19 are labelled alignment and drawing, matching the dielectric layout.
        aoSheet(0, CInt(eColumnThermal.LocAlignment)).Value = "Location Alignment"
        aoSheet(0, CInt(eColumnThermal.LocDrawing)).Value = "Location Drawing"
        aoSheet(0, CInt(eColumnThermal.LocLine)).Value = "Location Line"

        'Location - offset
        lsUnit = If(aoProject.CurrentUnits.LocationUnit = eUnit.Meters, "m", "ft")

        ' The offset unit is "m" for Meters and "ft" for any other LocationUnit value.
        aoSheet(0, CInt(eColumnThermal.LocNearOffset)).Value = String.Format(
            CultureInfo.CurrentCulture, Strings.OffsetFilterStartOffset, lsUnit)

        aoSheet(0, CInt(eColumnThermal.LocFarOffset)).Value = String.Format(
            CultureInfo.CurrentCulture, Strings.OffsetFilterStopOffset, lsUnit)

        ' The station headings use the display SRS distance unit.
        Dim leUnit = aoProject.DisplaySRS.DistanceUnit
        lsUnit = UnitConversion.Units(leUnit).ToString

        aoSheet(0, CInt(eColumnThermal.LocStartRegion)).Value = Strings.StartRegion
        aoSheet(0, CInt(eColumnThermal.LocStartStation)).Value = Strings.StartStation & lsUnit

        aoSheet(0, CInt(eColumnThermal.LocStopRegion)).Value = Strings.StopRegion
        aoSheet(0, CInt(eColumnThermal.LocStopStation)).Value = Strings.StopStation & lsUnit

        ' Geographic SRS gives degrees; otherwise the distance-unit text is used.
        lsUnit = If(aoProject.DisplaySRS.PrimarySRS.IsGeographic, " (°)", UnitConversion.Units(aoProject.DisplaySRS.DistanceUnit).ToString)

        aoSheet(0, CInt(eColumnThermal.LocNorthings)).Value = "Location Northings" & lsUnit
        aoSheet(0, CInt(eColumnThermal.LocEastings)).Value = "Location Eastings" & lsUnit

        'Exclusion
        aoSheet(0, CInt(eColumnThermal.ExclusionName)).Value = "Exclusion Name"
        aoSheet(0, CInt(eColumnThermal.ExclusionSource)).Value = "Exclusion Source"
        aoSheet(0, CInt(eColumnThermal.ExclusionAlignmentFile)).Value = "Exclusion Alignment File"
        aoSheet(0, CInt(eColumnThermal.ExclusionAlignment)).Value = "Exclusion Alignment"
        aoSheet(0, CInt(eColumnThermal.ExclusionLine)).Value = "Exclusion Line"

        'Exclusion - offset
        leUnit = aoProject.DisplaySRS.DistanceUnit
        ' The exclusion offsets use the display SRS distance unit rather than LocationUnit.
        lsUnit = UnitConversion.Units(leUnit).ToString

        aoSheet(0, CInt(eColumnThermal.ExclusionNearOffset)).Value = "Exclusion " & String.Format(
            CultureInfo.CurrentCulture, Strings.OffsetFilterStartOffset, lsUnit)

        aoSheet(0, CInt(eColumnThermal.ExclusionFarOffset)).Value = "Exclusion " & String.Format(
            CultureInfo.CurrentCulture, Strings.OffsetFilterStopOffset, lsUnit)

        leUnit = aoProject.DisplaySRS.DistanceUnit
        lsUnit = UnitConversion.Units(leUnit).ToString

        aoSheet(0, CInt(eColumnThermal.ExclusionStartRegion)).Value = "Exclusion " & Strings.StartRegion
        aoSheet(0, CInt(eColumnThermal.ExclusionStartStation)).Value = "Exclusion " & Strings.StartStation & lsUnit

        aoSheet(0, CInt(eColumnThermal.ExclusionStopRegion)).Value = "Exclusion " & Strings.StopRegion
        aoSheet(0, CInt(eColumnThermal.ExclusionStopStation)).Value = "Exclusion " & Strings.StopStation & lsUnit

        ' Degrees for a geographic SRS, otherwise the distance unit read just above.
        lsUnit = If(aoProject.DisplaySRS.PrimarySRS.IsGeographic, " (°)", UnitConversion.Units(leUnit).ToString)

        aoSheet(0, CInt(eColumnThermal.ExclusionNorthings)).Value = "Exclusion Northings" & lsUnit
        aoSheet(0, CInt(eColumnThermal.ExclusionEastings)).Value = "Exclusion Eastings" & lsUnit

        'Extra filters
        aoSheet(0, CInt(eColumnThermal.ExtraOpFilter)).Value = "Custom Operation Filters"

    End Sub

#End Region

#Region "Methods - Rows"
    ''' <summary>
    ''' Add a row based on the info for this model and machine
    ''' </summary>
    ''' <param name="aoModel">Data source report model data source</param>
    ''' <param name="aoSheet">Spreadsheet to add information to </param>
    Public Shared Sub AddRow(aoModel As FilterGroupReportM, ByVal aoSheet As XLSheet)

        ' Dispatches on the model's category, not on a machine. It must match the category passed
        ' to AddHeader for this sheet, or values land under another layout's headings.
        Select Case aoModel.MachineCategory
            Case eMachineCategory.Compactor
                FilterGroupSpreadsheetV.AddRowIC(aoModel, aoSheet)
            Case eMachineCategory.DielectricProfiler
                FilterGroupSpreadsheetV.AddRowDps(aoModel, aoSheet)
            Case eMachineCategory.PavingThermalProfiler
                FilterGroupSpreadsheetV.AddRowThermal(aoModel, aoSheet)
        End Select

        ' A new style object is created on each call and assigned to one row only.
        Dim loStyleLine As XLStyle = New XLStyle(aoSheet.Book)

        loStyleLine.AlignVert = XLAlignVert.Top
        loStyleLine.WordWrap = True

        ' Each row method writes at index Rows.Count, so afterwards the written row is the last
        ' one, at Rows.Count - 1. If the category matched no case, no row was written and the
        ' style goes to the previous last row.
        aoSheet.Rows(aoSheet.Rows.Count - 1).Style = loStyleLine

    End Sub


    ''' <summary>
    ''' Add a row based on the info for this model and machine
    ''' </summary>
    ''' <param name="aoModel">Data source report model data source</param>
    ''' <param name="aoSheet">Spreadsheet to add information to </param>
    Public Shared Sub AddRowDps(ByVal aoModel As FilterGroupReportM, ByVal aoSheet As XLSheet)

        ' Next free row index. With only the header present, Rows.Count is 1, so the first data
        ' row is 1. Calling this method directly skips the row styling that AddRow applies.
        Dim liRow As Integer = aoSheet.Rows.Count

        ' Model values are assigned to the cell Value without any conversion or formatting here.
        aoSheet(liRow, CInt(eColumnDps.ExportDate)).Value = aoModel.ExportDate
        aoSheet(liRow, CInt(eColumnDps.NorriliaVersion)).Value = aoModel.NorriliaVersion
        aoSheet(liRow, CInt(eColumnDps.FileName)).Value = aoModel.ProjectFileName
        aoSheet(liRow, CInt(eColumnDps.GroupName)).Value = aoModel.GroupName
        aoSheet(liRow, CInt(eColumnDps.Generated)).Value = aoModel.GeneratorName
        aoSheet(liRow, CInt(eColumnDps.OperationFilterName)).Value = aoModel.OperationFilterName

        ' Each min/max pair from the model goes into adjacent columns, air voids at 6-7.
        aoSheet(liRow, CInt(eColumnDps.AirVoidsMin)).Value = aoModel.AirVoidsMin
        aoSheet(liRow, CInt(eColumnDps.AirVoidsMax)).Value = aoModel.AirVoidsMax

        aoSheet(liRow, CInt(eColumnDps.DielectricMin)).Value = aoModel.DielectricMin
        aoSheet(liRow, CInt(eColumnDps.DielectricMax)).Value = aoModel.DielectricMax

        ' Density goes to columns 10-11, matching where the header placed its label.
        aoSheet(liRow, CInt(eColumnDps.DensityMin)).Value = aoModel.DensityMin
        aoSheet(liRow, CInt(eColumnDps.DensityMax)).Value = aoModel.DensityMax

        aoSheet(liRow, CInt(eColumnDps.DielectricHeightMin)).Value = aoModel.DielectricHeightMin
        aoSheet(liRow, CInt(eColumnDps.DielectricHeightMax)).Value = aoModel.DielectricHeightMax

        aoSheet(liRow, CInt(eColumnDps.DielectricQualityMin)).Value = aoModel.DielectricQualityMin
        aoSheet(liRow, CInt(eColumnDps.DielectricQualityMax)).Value = aoModel.DielectricQualityMax

        ' The speed and temperature values fill columns 16 to 19. The model's TempMin and TempMax
        ' feed the TemperatureMin and TemperatureMax columns.
        aoSheet(liRow, CInt(eColumnDps.SpeedMin)).Value = aoModel.SpeedMin
        aoSheet(liRow, CInt(eColumnDps.SpeedMax)).Value = aoModel.SpeedMax

        aoSheet(liRow, CInt(eColumnDps.TemperatureMin)).Value = aoModel.TempMin
        aoSheet(liRow, CInt(eColumnDps.TemperatureMax)).Value = aoModel.TempMax

        aoSheet(liRow, CInt(eColumnDps.Files)).Value = aoModel.Files

        ' All four sensor values are written only for this layout. The thermal layout writes just
        ' SensorLocation, and the compactor layout writes none.
        aoSheet(liRow, CInt(eColumnDps.SensorLocation)).Value = aoModel.SensorLocation
        aoSheet(liRow, CInt(eColumnDps.SensorID)).Value = aoModel.SensorID
        aoSheet(liRow, CInt(eColumnDps.SensorOffset)).Value = aoModel.SensorOffset
        aoSheet(liRow, CInt(eColumnDps.Calibration)).Value = aoModel.Calibration

        aoSheet(liRow, CInt(eColumnDps.Machines)).Value = aoModel.Machines
        aoSheet(liRow, CInt(eColumnDps.Designs)).Value = aoModel.Designs

        aoSheet(liRow, CInt(eColumnDps.Time)).Value = aoModel.Time
        aoSheet(liRow, CInt(eColumnDps.TimeExclusions)).Value = aoModel.TimeExclusions

        aoSheet(liRow, CInt(eColumnDps.LocSource)).Value = aoModel.LocSource
        ' The Location Alignment column receives the model's LocAlignmentFile, and the Location
        ' Drawing column receives its LocAlignment.
        aoSheet(liRow, CInt(eColumnDps.LocAlignment)).Value = aoModel.LocAlignmentFile
        aoSheet(liRow, CInt(eColumnDps.LocDrawing)).Value = aoModel.LocAlignment
        aoSheet(liRow, CInt(eColumnDps.LocLine)).Value = aoModel.LocLine
        ' Northings and eastings are written before the offsets. Write order does not matter
        ' because each value is addressed by its enum index.
        aoSheet(liRow, CInt(eColumnDps.LocNorthings)).Value = aoModel.LocNorthings
        aoSheet(liRow, CInt(eColumnDps.LocEastings)).Value = aoModel.LocEastings

        aoSheet(liRow, CInt(eColumnDps.LocNearOffset)).Value = aoModel.LocOffsetNear
        aoSheet(liRow, CInt(eColumnDps.LocFarOffset)).Value = aoModel.LocOffsetFar

        aoSheet(liRow, CInt(eColumnDps.LocStartRegion)).Value = aoModel.LocOffsetStartRegion
        aoSheet(liRow, CInt(eColumnDps.LocStartStation)).Value = aoModel.LocOffsetStartStation
        aoSheet(liRow, CInt(eColumnDps.LocStopRegion)).Value = aoModel.LocOffsetStopRegion
        aoSheet(liRow, CInt(eColumnDps.LocStopStation)).Value = aoModel.LocOffsetStopStation

        ' The exclusion values are written out of column order, and each still lands at its own
        ' enum index.
        aoSheet(liRow, CInt(eColumnDps.ExclusionName)).Value = aoModel.ExclusionName
        aoSheet(liRow, CInt(eColumnDps.ExclusionAlignment)).Value = aoModel.ExclusionAlignment
        aoSheet(liRow, CInt(eColumnDps.ExclusionAlignmentFile)).Value = aoModel.ExclusionAlignmentFile
        aoSheet(liRow, CInt(eColumnDps.ExclusionEastings)).Value = aoModel.ExclusionEastings
        aoSheet(liRow, CInt(eColumnDps.ExclusionNearOffset)).Value = aoModel.ExclusionOffsetNear
        aoSheet(liRow, CInt(eColumnDps.ExclusionFarOffset)).Value = aoModel.ExclusionOffsetFar
        aoSheet(liRow, CInt(eColumnDps.ExclusionLine)).Value = aoModel.ExclusionLine
        aoSheet(liRow, CInt(eColumnDps.ExclusionNorthings)).Value = aoModel.ExclusionNorthings
        aoSheet(liRow, CInt(eColumnDps.ExclusionSource)).Value = aoModel.ExclusionSource

        ' The station and region values come from the model's ExclusionOffset properties.
        aoSheet(liRow, CInt(eColumnDps.ExclusionStartRegion)).Value = aoModel.ExclusionOffsetStartRegion
        aoSheet(liRow, CInt(eColumnDps.ExclusionStartStation)).Value = aoModel.ExclusionOffsetStartStation
        aoSheet(liRow, CInt(eColumnDps.ExclusionStopRegion)).Value = aoModel.ExclusionOffsetStopRegion
        aoSheet(liRow, CInt(eColumnDps.ExclusionStopStation)).Value = aoModel.ExclusionOffsetStopStation

        ' The custom operation filters value fills the last column, 54.
        aoSheet(liRow, CInt(eColumnDps.ExtraOpFilter)).Value = aoModel.ExtraOpFilter

    End Sub

    ''' <summary>
    ''' Add a row based on the info for this model and machine
    ''' </summary>
    ''' <param name="aoModel">Data source report model data source</param>
    ''' <param name="aoSheet">Spreadsheet to add information to </param>
    Public Shared Sub AddRowIC(ByVal aoModel As FilterGroupReportM, ByVal aoSheet As XLSheet)

        ' Next free row index, the same as in the other row methods. Called directly, this method
        ' leaves the row unstyled.
        Dim liRow As Integer = aoSheet.Rows.Count

        aoSheet(liRow, CInt(eColumnIC.ExportDate)).Value = aoModel.ExportDate
        aoSheet(liRow, CInt(eColumnIC.NorriliaVersion)).Value = aoModel.NorriliaVersion
        aoSheet(liRow, CInt(eColumnIC.FileName)).Value = aoModel.ProjectFileName
        aoSheet(liRow, CInt(eColumnIC.GroupName)).Value = aoModel.GroupName
        aoSheet(liRow, CInt(eColumnIC.Generated)).Value = aoModel.GeneratorName
        aoSheet(liRow, CInt(eColumnIC.OperationFilterName)).Value = aoModel.OperationFilterName

        aoSheet(liRow, CInt(eColumnIC.AmpMin)).Value = aoModel.AmpMin
        aoSheet(liRow, CInt(eColumnIC.AmpMax)).Value = aoModel.AmpMax

        ' The compaction mode goes to column 6, ahead of the amplitude values at 7-8.
        aoSheet(liRow, CInt(eColumnIC.CompMode)).Value = aoModel.CompMode

        aoSheet(liRow, CInt(eColumnIC.FreqMin)).Value = aoModel.FreqMin
        aoSheet(liRow, CInt(eColumnIC.FreqMax)).Value = aoModel.FreqMax
        aoSheet(liRow, CInt(eColumnIC.PassCount)).Value = aoModel.PassCount
        ' The ICMV values fill columns 12-13 under whichever heading AddHeaderIC chose for them.
        aoSheet(liRow, CInt(eColumnIC.IcmvMin)).Value = aoModel.IcmvMin
        aoSheet(liRow, CInt(eColumnIC.IcmvMax)).Value = aoModel.IcmvMax
        aoSheet(liRow, CInt(eColumnIC.Direction)).Value = aoModel.Direction
        aoSheet(liRow, CInt(eColumnIC.SpeedMin)).Value = aoModel.SpeedMin
        aoSheet(liRow, CInt(eColumnIC.SpeedMax)).Value = aoModel.SpeedMax
        ' The impacts values go to columns 17-18, between speed and temperature.
        aoSheet(liRow, CInt(eColumnIC.ImpactsMin)).Value = aoModel.ImpactsMin
        aoSheet(liRow, CInt(eColumnIC.ImpactsMax)).Value = aoModel.ImpactsMax
        aoSheet(liRow, CInt(eColumnIC.TempMin)).Value = aoModel.TempMin
        aoSheet(liRow, CInt(eColumnIC.TempMax)).Value = aoModel.TempMax

        aoSheet(liRow, CInt(eColumnIC.Files)).Value = aoModel.Files

        aoSheet(liRow, CInt(eColumnIC.Machines)).Value = aoModel.Machines
        aoSheet(liRow, CInt(eColumnIC.Designs)).Value = aoModel.Designs

        aoSheet(liRow, CInt(eColumnIC.Time)).Value = aoModel.Time
        aoSheet(liRow, CInt(eColumnIC.TimeExclusions)).Value = aoModel.TimeExclusions

        aoSheet(liRow, CInt(eColumnIC.LocSource)).Value = aoModel.LocSource
        ' Here each location alignment property goes to the column of the same name: the file to
        ' 27 and the alignment to 28.
        aoSheet(liRow, CInt(eColumnIC.LocAlignmentFile)).Value = aoModel.LocAlignmentFile
        aoSheet(liRow, CInt(eColumnIC.LocAlignment)).Value = aoModel.LocAlignment
        aoSheet(liRow, CInt(eColumnIC.LocLine)).Value = aoModel.LocLine
        aoSheet(liRow, CInt(eColumnIC.LocNorthings)).Value = aoModel.LocNorthings
        aoSheet(liRow, CInt(eColumnIC.LocEastings)).Value = aoModel.LocEastings

        aoSheet(liRow, CInt(eColumnIC.LocNearOffset)).Value = aoModel.LocOffsetNear
        aoSheet(liRow, CInt(eColumnIC.LocFarOffset)).Value = aoModel.LocOffsetFar

        aoSheet(liRow, CInt(eColumnIC.LocStartRegion)).Value = aoModel.LocOffsetStartRegion
        aoSheet(liRow, CInt(eColumnIC.LocStartStation)).Value = aoModel.LocOffsetStartStation
        aoSheet(liRow, CInt(eColumnIC.LocStopRegion)).Value = aoModel.LocOffsetStopRegion
        aoSheet(liRow, CInt(eColumnIC.LocStopStation)).Value = aoModel.LocOffsetStopStation

        ' The exclusion values are addressed by index, so their out-of-order writes still fill
        ' columns 38 to 50 correctly.
        aoSheet(liRow, CInt(eColumnIC.ExclusionName)).Value = aoModel.ExclusionName
        aoSheet(liRow, CInt(eColumnIC.ExclusionAlignment)).Value = aoModel.ExclusionAlignment
        aoSheet(liRow, CInt(eColumnIC.ExclusionAlignmentFile)).Value = aoModel.ExclusionAlignmentFile
        aoSheet(liRow, CInt(eColumnIC.ExclusionEastings)).Value = aoModel.ExclusionEastings
        aoSheet(liRow, CInt(eColumnIC.ExclusionNearOffset)).Value = aoModel.ExclusionOffsetNear
        aoSheet(liRow, CInt(eColumnIC.ExclusionFarOffset)).Value = aoModel.ExclusionOffsetFar
        aoSheet(liRow, CInt(eColumnIC.ExclusionLine)).Value = aoModel.ExclusionLine
        aoSheet(liRow, CInt(eColumnIC.ExclusionNorthings)).Value = aoModel.ExclusionNorthings
        aoSheet(liRow, CInt(eColumnIC.ExclusionSource)).Value = aoModel.ExclusionSource

        aoSheet(liRow, CInt(eColumnIC.ExclusionStartRegion)).Value = aoModel.ExclusionOffsetStartRegion
        aoSheet(liRow, CInt(eColumnIC.ExclusionStartStation)).Value = aoModel.ExclusionOffsetStartStation
        aoSheet(liRow, CInt(eColumnIC.ExclusionStopRegion)).Value = aoModel.ExclusionOffsetStopRegion
        aoSheet(liRow, CInt(eColumnIC.ExclusionStopStation)).Value = aoModel.ExclusionOffsetStopStation

        ' The custom operation filters value fills the last compactor column, 51.
        aoSheet(liRow, CInt(eColumnIC.ExtraOpFilter)).Value = aoModel.ExtraOpFilter

    End Sub

    ''' <summary>
    ''' Add a row based on the info for this model and machine
    ''' </summary>
    ''' <param name="aoModel">Data source report model data source</param>
    ''' <param name="aoSheet">Spreadsheet to add information to </param>
    Public Shared Sub AddRowThermal(ByVal aoModel As FilterGroupReportM, ByVal aoSheet As XLSheet)

        ' Next free row index. Rows written by calling this directly are not styled.
        Dim liRow As Integer = aoSheet.Rows.Count

        aoSheet(liRow, CInt(eColumnThermal.ExportDate)).Value = aoModel.ExportDate
        aoSheet(liRow, CInt(eColumnThermal.NorriliaVersion)).Value = aoModel.NorriliaVersion
        aoSheet(liRow, CInt(eColumnThermal.FileName)).Value = aoModel.ProjectFileName
        aoSheet(liRow, CInt(eColumnThermal.GroupName)).Value = aoModel.GroupName
        aoSheet(liRow, CInt(eColumnThermal.Generated)).Value = aoModel.GeneratorName
        aoSheet(liRow, CInt(eColumnThermal.OperationFilterName)).Value = aoModel.OperationFilterName

        ' The speed and temperature values fill columns 6 to 9, the only measurement ranges in
        ' this layout.
        aoSheet(liRow, CInt(eColumnThermal.SpeedMin)).Value = aoModel.SpeedMin
        aoSheet(liRow, CInt(eColumnThermal.SpeedMax)).Value = aoModel.SpeedMax

        aoSheet(liRow, CInt(eColumnThermal.TempMin)).Value = aoModel.TempMin
        aoSheet(liRow, CInt(eColumnThermal.TempMax)).Value = aoModel.TempMax

        aoSheet(liRow, CInt(eColumnThermal.Files)).Value = aoModel.Files

        ' The single Sensors column receives the model's SensorLocation.
        aoSheet(liRow, CInt(eColumnThermal.Sensors)).Value = aoModel.SensorLocation

        aoSheet(liRow, CInt(eColumnThermal.Machines)).Value = aoModel.Machines
        aoSheet(liRow, CInt(eColumnThermal.Designs)).Value = aoModel.Designs

        aoSheet(liRow, CInt(eColumnThermal.Time)).Value = aoModel.Time
        aoSheet(liRow, CInt(eColumnThermal.TimeExclusions)).Value = aoModel.TimeExclusions

        ' The cold-edge column (16) receives the model's EdgeFilter value.
        aoSheet(liRow, CInt(eColumnThermal.ColdEdge)).Value = aoModel.EdgeFilter

        aoSheet(liRow, CInt(eColumnThermal.LocSource)).Value = aoModel.LocSource
        ' As in the dielectric layout, the alignment column receives LocAlignmentFile and the
        ' drawing column receives LocAlignment.
        aoSheet(liRow, CInt(eColumnThermal.LocAlignment)).Value = aoModel.LocAlignmentFile
        aoSheet(liRow, CInt(eColumnThermal.LocDrawing)).Value = aoModel.LocAlignment
        aoSheet(liRow, CInt(eColumnThermal.LocLine)).Value = aoModel.LocLine
        aoSheet(liRow, CInt(eColumnThermal.LocNorthings)).Value = aoModel.LocNorthings
        aoSheet(liRow, CInt(eColumnThermal.LocEastings)).Value = aoModel.LocEastings

        aoSheet(liRow, CInt(eColumnThermal.LocNearOffset)).Value = aoModel.LocOffsetNear
        aoSheet(liRow, CInt(eColumnThermal.LocFarOffset)).Value = aoModel.LocOffsetFar

        aoSheet(liRow, CInt(eColumnThermal.LocStartRegion)).Value = aoModel.LocOffsetStartRegion
        aoSheet(liRow, CInt(eColumnThermal.LocStartStation)).Value = aoModel.LocOffsetStartStation
        aoSheet(liRow, CInt(eColumnThermal.LocStopRegion)).Value = aoModel.LocOffsetStopRegion
        aoSheet(liRow, CInt(eColumnThermal.LocStopStation)).Value = aoModel.LocOffsetStopStation

        ' The exclusion values are written out of column order and still land in columns 29 to 41
        ' by their enum indexes.
        aoSheet(liRow, CInt(eColumnThermal.ExclusionName)).Value = aoModel.ExclusionName
        aoSheet(liRow, CInt(eColumnThermal.ExclusionAlignment)).Value = aoModel.ExclusionAlignment
        aoSheet(liRow, CInt(eColumnThermal.ExclusionAlignmentFile)).Value = aoModel.ExclusionAlignmentFile
        aoSheet(liRow, CInt(eColumnThermal.ExclusionEastings)).Value = aoModel.ExclusionEastings
        aoSheet(liRow, CInt(eColumnThermal.ExclusionNearOffset)).Value = aoModel.ExclusionOffsetNear
        aoSheet(liRow, CInt(eColumnThermal.ExclusionFarOffset)).Value = aoModel.ExclusionOffsetFar
        aoSheet(liRow, CInt(eColumnThermal.ExclusionLine)).Value = aoModel.ExclusionLine
        aoSheet(liRow, CInt(eColumnThermal.ExclusionNorthings)).Value = aoModel.ExclusionNorthings
        aoSheet(liRow, CInt(eColumnThermal.ExclusionSource)).Value = aoModel.ExclusionSource

        aoSheet(liRow, CInt(eColumnThermal.ExclusionStartRegion)).Value = aoModel.ExclusionOffsetStartRegion
        aoSheet(liRow, CInt(eColumnThermal.ExclusionStartStation)).Value = aoModel.ExclusionOffsetStartStation
        aoSheet(liRow, CInt(eColumnThermal.ExclusionStopRegion)).Value = aoModel.ExclusionOffsetStopRegion
        aoSheet(liRow, CInt(eColumnThermal.ExclusionStopStation)).Value = aoModel.ExclusionOffsetStopStation

        ' The custom operation filters value fills the last thermal column, 42.
        aoSheet(liRow, CInt(eColumnThermal.ExtraOpFilter)).Value = aoModel.ExtraOpFilter

    End Sub

#End Region

End Class
