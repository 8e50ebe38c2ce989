' Builds DataTables for reports: one row per filtered measurement point of a machine project, one
' row per imported file, and a one-row project information table. Each builder creates the table,
' adds columns with captions and "format" extended properties, then fills the rows. On any
' exception the partly built table is disposed, the error is recorded through Instrumentation and
' rethrown, so callers never receive a half-filled table. The imported-files and project-info
' tables are read by position through the two nested enums, so those enums must match the order in
' which the columns are added.
Imports Norrilia.Common
Imports Norrilia.Readers
Imports LORDATIX.GeoFramework
Imports LORDATIX.Units
Imports LORDATIX.DatabaseFramework
Imports LORDATIX.Collections
Imports System.Globalization
Imports LORDATIX.Common

Public NotInheritable Class FileReports

    Private Sub New()
        'Inhibit concreate
    End Sub

    ''' <summary>
    ''' Rows follow the filtered index of the data view. Row i describes the record at laValue(i) in
    ''' every per-source array, and the location arrays are already in that order. Optional columns
    ''' are added only when the view has data for their source. Each optional fill step later looks
    ''' its column up by the same name and skips it when it is absent, so the two halves must use
    ''' matching names. abMaxPrecision replaces fixed decimal formats with plain "f".
    ''' </summary>
    Public Shared Function FileToDataTable(ByVal aoMachineProject As MachineProject, ByVal aoDataView As MachineDataView, ByVal aoDisplaySRS As SpatialReferenceSystem, ByVal abMaxPrecision As Boolean) As DataTable
        'Returns a datatable containing all of the data in the input machine data set.
        Dim loResultTable As DataTable = Nothing
        Dim loAggTable As LORDATIX.DynamicTable
        Dim laValue As ArraySegment(Of Integer)
        Dim loLocations As ArrayResult
        Dim laSpeed() As Single

        Dim laHSValue() As Integer
        Dim laSidepin() As Byte
        Dim laAirVoids As ValueTuple(Of Single(), eUnit)
        Dim laCompactionMode() As Byte
        Dim laMachineDirection() As Byte

        Dim loCol As DataColumn
        Dim laTimestamps() As Long
        Dim lsMachine As String = Nothing
        Dim lsDesign As String = Nothing
        Dim loFile As ImportedFile = Nothing
        ' File ID of the previous row, so the file-name lookup runs only when the ID changes.
        Dim lnLastFileID As Integer

        Dim loLegend As DataLegend
        Dim loUnit As Unit
        Dim lsFormat As String

        ' Measurement sources written as generic numeric columns. The list is built once and
        ' walked twice, first to add the columns and later to fill them, so both passes see the
        ' same sources in the same order.
        Dim loICMVSources As List(Of eDataSource) = New List(Of eDataSource)


        ' Index entries select records in the view's arrays, and GetLocations projects only those
        ' records into the display SRS.
        laValue = aoDataView.GetIndex(DataViewIndex.Filtered)
        loLocations = aoDataView.GetLocations(laValue, aoDisplaySRS)

        ' If coordinate conversion fails, no table is built and Nothing is returned, so callers
        ' must check for Nothing as well as catch exceptions.
        If loLocations.Result <> eConversionResult.Success Then
            Return Nothing
        End If
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Try
            loResultTable = New DataTable
            loResultTable.Locale = CultureInfo.CurrentCulture

            'Add columns to the results table here

            loCol = loResultTable.Columns.Add("FileName", GetType(String))
            loCol.Caption = Norrilia.Languages.Strings.File

            ' Timestamp holds Date values, and its format string keeps milliseconds.
            loCol = loResultTable.Columns.Add("Timestamp", GetType(Date))
            loCol.Caption = Norrilia.Languages.Strings.Timestamp
#If Debug Then
            loCol.ExtendedProperties.Add("format", "yyyy-MM-dd HH:mm:ss.fff")
#Else
            loCol.ExtendedProperties.Add("format", "yyyy-MM-dd HH:mm:ss.fff")
#End If

            ' Machine and DesignName columns exist only when the view has those sources; the fill
            ' steps below test for the column before writing.
            If aoDataView.HasData(eDataSource.MachineID) Then
                loCol = loResultTable.Columns.Add("Machine", GetType(String))
                loCol.Caption = Norrilia.Languages.Strings.FilterMachineID
            End If

            If aoDataView.HasData(eDataSource.DesignName) Then
                loCol = loResultTable.Columns.Add("DesignName", GetType(String))
                loCol.Caption = Norrilia.Languages.Strings.FilterDesignName
            End If

            ' Northing and Easting are always added. Their captions and formats are set later,
            ' once the unit of the display SRS is checked.
            loResultTable.Columns.Add("Northing", GetType(Double))
            loResultTable.Columns.Add("Easting", GetType(Double))


            ' Direction gets no caption, so DataColumn falls back to its name.
            If aoDataView.HasData(eDataSource.DirectionOfTravel) Then
                loResultTable.Columns.Add("Direction", GetType(String))
            End If


            If aoDataView.HasData(eDataSource.CompactionMode) Then
                loCol = loResultTable.Columns.Add("CompactionMode", GetType(String))
                loCol.Caption = Norrilia.Languages.Strings.CompactionMode
            End If

            If aoDataView.HasData(eDataSource.SensorIndex) Then
                loCol = loResultTable.Columns.Add("Index", GetType(Byte))
                loCol.Caption = Norrilia.Languages.Strings.SensorLocation
            End If

            If aoDataView.HasData(eDataSource.SensorOffset) Then
                loCol = loResultTable.Columns.Add("SensorOffset", GetType(String))
                loCol.Caption = "Sensor offset"
            End If

            If aoDataView.HasData(eDataSource.SensorID) Then
                loCol = loResultTable.Columns.Add("SensorID", GetType(String))
                loCol.Caption = "Sensor ID"
            End If

            'ICMV
            loICMVSources.Add(eDataSource.Speed)
            loICMVSources.Add(eDataSource.Amplitude)
            loICMVSources.Add(eDataSource.PassCount)
            loICMVSources.Add(eDataSource.HSValue)
            loICMVSources.Add(eDataSource.CCValue)
            loICMVSources.AddRange(DataSourceType.IcmvSources)
            loICMVSources.AddRange(DataSourceType.IcmvPercentChangeSources)
            loICMVSources.Add(eDataSource.MatTemperature)
            loICMVSources.Add(eDataSource.Sidepin)
            loICMVSources.Add(eDataSource.Bearings)
            loICMVSources.Add(eDataSource.BandwidthPercentage)
            loICMVSources.Add(eDataSource.HeadingCount)
            loICMVSources.Add(eDataSource.MachineValue)
            loICMVSources.Add(eDataSource.AirVoids)

            ' Each source with data gets a column named by its integer value, because
            ' ToString("d") writes an enum as a number; the fill pass must look columns up in that
            ' same form. PassCount is the only source stored as Int32, and every other source is
            ' stored as Single.
            For Each lnSource As eDataSource In loICMVSources
                If aoDataView.HasData(lnSource) Then
                    If lnSource = eDataSource.PassCount Then
                        loResultTable.Columns.Add(lnSource.ToString("d"), GetType(Int32))
                    Else
                        loResultTable.Columns.Add(lnSource.ToString("d"), GetType(Single))
                    End If
                End If
            Next

            ' With an empty filtered index the table keeps all its columns but gets no rows.
            If laValue.Count <> 0 Then
                ' The initial capacity is 16 * 1024 * 1024 = 16,777,216 rows at most. One blank row
                ' per index entry is added up front so each column can be filled in its own pass by
                ' writing loRows(i) directly.
                loResultTable.MinimumCapacity = Math.Min(laValue.Count, 1024 * 1024 * 16) 'limit initial capacity to around 16 million entries
                loResultTable.BeginLoadData()
                For i As Integer = 1 To laValue.Count
                    loResultTable.Rows.Add(loResultTable.NewRow)
                Next
                Dim loRows As DataRowCollection = loResultTable.Rows

                ' The File lookup table maps file IDs to keys of ImportedFiles, and the shown name
                ' is that file's Name. An ID with no table entry, or no matching file, gives an
                ' empty string. If the lookup table is empty, FileName stays null in every row.
                loAggTable = aoMachineProject.LookupTables(eLookupTable.File)
                If loAggTable.Count > 0 Then
                    loCol = loResultTable.Columns("FileName")
                    Dim laIDArray() As Integer = aoDataView.GetDataInt32(eDataSource.FileID)

                    For i As Integer = 0 To laValue.Count - 1
                        Dim lnFileID As Integer = laIDArray(laValue(i))
                        ' Consecutive rows from the same file skip both dictionary lookups: for
                        ' IDs 7, 7, 7, 9, lookups run only for the first 7 and for 9.
                        If lnLastFileID <> lnFileID Then
                            If loAggTable.TryGetValue(lnFileID, lsMachine) Then
                                If aoMachineProject.ImportedFiles.TryGetValue(lsMachine, loFile) AndAlso loFile IsNot Nothing Then
                                    lsMachine = loFile.Name.GetValue()
                                Else
                                    lsMachine = ""
                                End If
                            Else
                                lsMachine = ""
                            End If
                            lnLastFileID = lnFileID
                        End If
                        loRows(i)(loCol) = lsMachine
                    Next
                End If

                loCol = loResultTable.Columns("Timestamp")
                ' Timestamps come as tick counts and become Date values through the Date(Long)
                ' constructor.
                laTimestamps = aoDataView.GetDataDateTimeTicks()
                For i As Integer = 0 To laValue.Count - 1
                    loRows(i)(loCol) = New Date(laTimestamps(laValue.Array(i)))
                Next

                loCol = loResultTable.Columns("Easting")
                ' In decimal degrees the X value is a longitude, shown with seven decimals (f7).
                ' Otherwise it is an easting, shown with three decimals (f3) and with the short
                ' unit name of the SRS appended to the caption.
                If aoDisplaySRS.Unit = eUnit.DecimalDegrees Then
                    loCol.Caption = Norrilia.Languages.Strings.Longitude & " (°)"
                    loCol.ExtendedProperties.Add("format", "f7")
                Else
                    loCol.Caption = Norrilia.Languages.Strings.Easting & UnitConversion.Units(aoDisplaySRS.Unit).ToString(UnitFormat.[Short])
                    loCol.ExtendedProperties.Add("format", "f3")
                End If
                ' The location arrays are in filtered order, so row i takes point i directly
                ' rather than going through laValue.
                For i As Integer = 0 To loLocations.Length - 1
                    loRows(i)(loCol) = loLocations.X(i)
                Next


                ' Northing follows the same rule as Easting, using latitude and the Y values.
                loCol = loResultTable.Columns("Northing")
                If aoDisplaySRS.Unit = eUnit.DecimalDegrees Then
                    loCol.Caption = Norrilia.Languages.Strings.Latitude & " (°)"
                    loCol.ExtendedProperties.Add("format", "f7")
                Else
                    loCol.Caption = Norrilia.Languages.Strings.Northing & UnitConversion.Units(aoDisplaySRS.Unit).ToString(UnitFormat.[Short])
                    loCol.ExtendedProperties.Add("format", "f3")
                End If
                For i As Integer = 0 To loLocations.Length - 1
                    loRows(i)(loCol) = loLocations.Y(i)
                Next
                ' Columns(name) returns Nothing for a column that was never added, which carries
                ' the HasData choice down to this step. Machine IDs are resolved through the
                ' Machine lookup table, and unknown IDs give an empty string.
                loCol = loResultTable.Columns("Machine")
                loAggTable = aoMachineProject.LookupTables(eLookupTable.Machine)
                If loCol IsNot Nothing AndAlso loAggTable.Count > 0 Then
                    Dim laMachine() As Integer = aoDataView.GetDataInt32(eDataSource.MachineID)
                    For i As Integer = 0 To laValue.Count - 1
                        If Not loAggTable.TryGetValue(laMachine(laValue(i)), lsMachine) Then
                            lsMachine = ""
                        End If
                        loRows(i)(loCol) = lsMachine
                    Next
                End If

                ' Design names are resolved the same way through the DesignName lookup table.
                loCol = loResultTable.Columns("DesignName")
                loAggTable = aoMachineProject.LookupTables(eLookupTable.DesignName)
                If loCol IsNot Nothing AndAlso loAggTable.Count > 0 Then
                    Dim laDesign() As Integer = aoDataView.GetDataInt32(eDataSource.DesignName)
                    For i As Integer = 0 To laValue.Count - 1
                        If Not loAggTable.TryGetValue(laDesign(laValue(i)), lsDesign) Then
                            lsDesign = ""
                        End If
                        loRows(i)(loCol) = lsDesign
                    Next
                End If


                'Measurements

                ' AirVoids
                loCol = loResultTable.Columns("AirVoids")
                ' Air voids use one decimal unless full precision is asked for, and the caption
                ' shows them as a percentage.
                If loCol IsNot Nothing Then
                    If abMaxPrecision Then
                        lsFormat = "f"
                    Else
                        lsFormat = "f1"
                    End If
                    loCol.ExtendedProperties.Add("format", lsFormat)

                    loCol.Caption = MachineProject.MeasurementToString(eDataSource.AirVoids) & " (%)"

                    ' For this source GetDataSingle returns a pair; only the value array in Item1
                    ' is read, indexed through the filtered index.
                    laAirVoids = aoDataView.GetDataSingle(eDataSource.AirVoids)

                    For j As Integer = 0 To laValue.Count - 1
                        loRows(j)(loCol) = laAirVoids.Item1(laValue(j))
                    Next
                End If

                'ICMV values 

                For Each lnSource As eDataSource In loICMVSources
                    ' The column is found by the same numeric name used when it was added; sources
                    ' without data have no column and are skipped.
                    loCol = loResultTable.Columns(lnSource.ToString("d"))
                    If loCol IsNot Nothing Then

                        ' The source's data legend supplies the unit for both the caption and the
                        ' fetched data, and the decimal count for the format.
                        loLegend = aoMachineProject.DataLegends.ItemByType(lnSource)
                        ' A legend unit of None means the caption gets no unit suffix.
                        If loLegend.MeasurementUnit = eUnit.None Then
                            loCol.Caption = Norrilia.Common.MachineProject.MeasurementToString(lnSource)
                        Else
                            loUnit = UnitConversion.Units(loLegend.MeasurementUnit)
                            loCol.Caption = Norrilia.Common.MachineProject.MeasurementToString(lnSource) & loUnit.ToString(UnitFormat.Short)
                        End If

                        ' The column type chosen earlier decides how it is filled. Single columns
                        ' are read in the legend unit and get a format. Int32 columns (only
                        ' PassCount) are read as raw integers and get no format.
                        If loCol.DataType = GetType(Single) Then
                            If abMaxPrecision Then
                                lsFormat = "f"
                            Else
                                ' For example, a legend precision of 2 gives "f2".
                                lsFormat = String.Format("f{0}", loLegend.Precision)
                            End If
                            loCol.ExtendedProperties.Add("format", lsFormat)

                            laSpeed = aoDataView.GetDataSingle(lnSource, loLegend.MeasurementUnit)
                            ' When no values come back, the column stays null in every row.
                            If laSpeed IsNot Nothing Then
                                For j As Integer = 0 To laValue.Count - 1
                                    loRows(j)(loCol) = laSpeed(laValue(j))
                                Next
                            End If
                        ElseIf loCol.DataType = GetType(Int32) Then
                            laHSValue = aoDataView.GetDataInt32(lnSource)
                            For j As Integer = 0 To laValue.Count - 1
                                loRows(j)(loCol) = laHSValue(laValue(j))
                            Next
                        End If
                    End If
                Next

                ' Direction
                loCol = loResultTable.Columns("Direction")
                If loCol IsNot Nothing Then
                    ' Direction is stored as byte codes, and RollerDirection.ToString turns each
                    ' code into text; compaction mode below works the same way through
                    ' CompactionMode.ToString.
                    laMachineDirection = aoDataView.GetDataBytes(eDataSource.DirectionOfTravel)
                    For j As Integer = 0 To laValue.Count - 1
                        loRows(j)(loCol) = RollerDirection.ToString(laMachineDirection(laValue(j)))
                    Next
                End If

                ' Compaction Mode
                loCol = loResultTable.Columns("CompactionMode")
                If loCol IsNot Nothing Then
                    laCompactionMode = aoDataView.GetDataBytes(eDataSource.CompactionMode)

                    For j As Integer = 0 To laValue.Count - 1
                        loRows(j)(loCol) = CompactionMode.ToString(laCompactionMode(laValue(j)))
                    Next
                End If

                loCol = loResultTable.Columns("Index")
                If loCol IsNot Nothing Then
                    ' Sensor index bytes are copied unchanged into the Byte column.
                    laSidepin = aoDataView.GetDataBytes(eDataSource.SensorIndex)
                    For j As Integer = 0 To laValue.Count - 1
                        loRows(j)(loCol) = laSidepin(laValue(j))
                    Next
                End If

                ' SensorID
                loCol = loResultTable.Columns("SensorID")
                ' Sensor IDs, and the sensor offsets after them, are resolved to text through
                ' their own lookup tables, like machine names, with an empty string for unknown
                ' codes.
                loAggTable = aoMachineProject.LookupTables(eLookupTable.SensorID)
                If loCol IsNot Nothing AndAlso loAggTable.Count > 0 Then
                    Dim laMachine() As Integer = aoDataView.GetDataInt32(eDataSource.SensorID)
                    For i As Integer = 0 To laValue.Count - 1
                        If Not loAggTable.TryGetValue(laMachine(laValue(i)), lsMachine) Then
                            lsMachine = ""
                        End If
                        loRows(i)(loCol) = lsMachine
                    Next
                End If

                ' Sensor offset
                loCol = loResultTable.Columns("SensorOffset")
                loAggTable = aoMachineProject.LookupTables(eLookupTable.SensorOffset)
                If loCol IsNot Nothing AndAlso loAggTable.Count > 0 Then
                    Dim laMachine() As Integer = aoDataView.GetDataInt32(eDataSource.SensorOffset)
                    For i As Integer = 0 To laValue.Count - 1
                        If Not loAggTable.TryGetValue(laMachine(laValue(i)), lsMachine) Then
                            lsMachine = ""
                        End If
                        loRows(i)(loCol) = lsMachine
                    Next
                End If

                ' Done!
                loRows = Nothing
            End If
        Catch loEx As Exception
            ' The exception is recorded and then rethrown with Throw, which keeps its original
            ' stack.
            If loResultTable IsNot Nothing Then
                loResultTable.Dispose()
            End If
            Instrumentation.AddException(Of FileReports)(loEx)
            Throw
        End Try


        Return loResultTable
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
    End Function

    ''' <summary>
    ''' Builds one row per file, in list order. Columns are added in eImportedFilesColumn order and
    ''' then addressed by that enum's values, so the two must stay aligned. An empty list gives an
    ''' empty table, not Nothing.
    ''' </summary>
    Public Shared Function ImportedFilesToTable(ByVal aoFiles As IList(Of ImportedFile)) As DataTable
        Dim loResultTable As DataTable = Nothing
        Dim loNumberFormat As NumberFormatInfo = ReportUtils.CreateNumberFormatInfo(0)

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        Try
            loResultTable = New DataTable

            loResultTable.Locale = CultureInfo.CurrentCulture

            With loResultTable.Columns
                .Add("Key", GetType(String))
                .Add("Name", GetType(String))
                .Add("Source", GetType(String))
                .Add("Size", GetType(Integer))
                .Add("TimeImported", GetType(Date))
                .Add("NumDataFound", GetType(Integer))
                .Add("NumInvalidCoordinates", GetType(Integer))
                .Add("NumDataDuplicates", GetType(Integer))
                .Add("NumAdded", GetType(Integer))
                .Item(eImportedFilesColumn.Name).Caption = Norrilia.Languages.Strings.Name
                .Item(eImportedFilesColumn.Source).Caption = "Source"
                .Item(eImportedFilesColumn.Size).Caption = Norrilia.Languages.Strings.Size & " " & "(KB)"
                ' The count captions are the import messages with "#" for their count. The count
                ' columns share one NumberFormatInfo. TimeImported stores a
                ' date-time format string under the same key.
                .Item(eImportedFilesColumn.Size).ExtendedProperties.Add(eFormatTypes.NumberFormat, loNumberFormat)
                .Item(eImportedFilesColumn.TimeImported).Caption = Norrilia.Languages.Strings.TimeImported
                .Item(eImportedFilesColumn.TimeImported).ExtendedProperties.Add(eFormatTypes.NumberFormat, Utils.CreateDateTimeFormatString())
                .Item(eImportedFilesColumn.NumDataFound).Caption = String.Format(CultureInfo.CurrentCulture, Norrilia.Languages.Strings.NumDataFound, "#")
                .Item(eImportedFilesColumn.NumDataFound).ExtendedProperties.Add(eFormatTypes.NumberFormat, loNumberFormat)
                .Item(eImportedFilesColumn.NumInvalidCoordinates).Caption = String.Format(CultureInfo.CurrentCulture, Norrilia.Languages.Strings.NumDataInvalidCoordinates, "#")
                .Item(eImportedFilesColumn.NumInvalidCoordinates).ExtendedProperties.Add(eFormatTypes.NumberFormat, loNumberFormat)
                .Item(eImportedFilesColumn.NumDataDuplicates).Caption = String.Format(CultureInfo.CurrentCulture, Norrilia.Languages.Strings.NumDataDuplicates, "#")
                .Item(eImportedFilesColumn.NumDataDuplicates).ExtendedProperties.Add(eFormatTypes.NumberFormat, loNumberFormat)
                .Item(eImportedFilesColumn.NumAdded).Caption = String.Format(CultureInfo.CurrentCulture, Norrilia.Languages.Strings.NumDataAdded, "#")
                .Item(eImportedFilesColumn.NumAdded).ExtendedProperties.Add(eFormatTypes.NumberFormat, loNumberFormat)
            End With

            ' One row per file is reserved up front. Rows are added between BeginLoadData and
            ' EndLoadData so that notifications and index upkeep are held back while loading.
            loResultTable.MinimumCapacity = aoFiles.Count
            loResultTable.BeginLoadData()

            For Each loFile As ImportedFile In aoFiles
                Dim loRow As DataRow = loResultTable.NewRow
                loRow(eImportedFilesColumn.Key) = loFile.Key
                loRow(eImportedFilesColumn.Name) = loFile.Name.GetValue()
                ' Source is "Direct" for direct downloads and "Manual" for everything else.
                If loFile.IsDirectDownload.GetValue Then
                    loRow(eImportedFilesColumn.Source) = "Direct"
                Else
                    loRow(eImportedFilesColumn.Source) = "Manual"
                End If
                ' Integer division gives whole kilobytes, rounded down: 5000 bytes gives 4.
                loRow(eImportedFilesColumn.Size) = loFile.Size.GetValue() \ 1024
                loRow(eImportedFilesColumn.TimeImported) = loFile.TimeImported.GetValue
                loRow(eImportedFilesColumn.NumDataFound) = loFile.NumDataFound.GetValue
                loRow(eImportedFilesColumn.NumInvalidCoordinates) = loFile.NumInvalidCoordinates
                loRow(eImportedFilesColumn.NumDataDuplicates) = loFile.NumDataDuplicates.GetValue
                loRow(eImportedFilesColumn.NumAdded) = loFile.NumAdded

                loResultTable.Rows.Add(loRow)
            Next
            loResultTable.EndLoadData()
        Catch loEx As Exception
            If loResultTable IsNot Nothing Then
                loResultTable.Dispose()
            End If
            Instrumentation.AddException(Of FileReports)(loEx)
            Throw
        End Try
        Return loResultTable
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
    End Function

    ''' <summary>
    ''' Builds a two-column name/value table with one row, holding the project's selected coordinate
    ''' system. The column names are the localized Name and Value strings, so callers read the
    ''' columns by position through eProjectInfoColumn.
    ''' </summary>
    Friend Shared Function ProjectInfoToTable(ByVal aoProject As Project) As DataTable
        Dim loResultTable As DataTable = Nothing

        Try
            loResultTable = New DataTable

            loResultTable.Locale = CultureInfo.CurrentCulture

            loResultTable.Columns.Add(Norrilia.Languages.Strings.Name, GetType(String))
            loResultTable.Columns.Add(Norrilia.Languages.Strings.Value, GetType(String))

            loResultTable.MinimumCapacity = 1

            Dim loRow As DataRow
            ' Rows.Add() with no arguments creates and appends an empty row, which is then filled
            ' by position.
            loRow = loResultTable.Rows.Add()
            loRow.Item(eProjectInfoColumn.Name) = Norrilia.Languages.Strings.SelectedCoordinateSystem
            loRow.Item(eProjectInfoColumn.Value) = aoProject.DisplaySRS.PrimarySRS.ToString

        Catch loEx As Exception
            If loResultTable IsNot Nothing Then
                loResultTable.Dispose()
            End If
            Instrumentation.AddException(Of FileReports)(loEx)
            Throw
        End Try

        Return loResultTable
    End Function

    ''' <summary>
    ''' Column positions in the ProjectInfoToTable result.
    ''' </summary>
    Public Enum eProjectInfoColumn
        Name = 0
        Value = 1
    End Enum

    ''' <summary>
    ''' Positions of the columns in the ImportedFilesToTable result; the values follow the order in
    ''' which the columns are added there.
    ''' </summary>
    Public Enum eImportedFilesColumn
        Key = 0
        Name = 1
        Source = 2
        Size = 3
        TimeImported = 4
        NumDataFound = 5
        NumInvalidCoordinates = 6
        NumDataDuplicates = 7
        NumAdded = 8
    End Enum

End Class
