' Imports one comma-separated Topcon compaction export, read as ASCII, into a DataFile, using
' site, task and layer JSON taken from a TopconServer. ImportData retrieves the source and opens
' it, then ReadRawSiteLink maps header names to column positions through DetectColumns and
' AddColumn. It then keeps only rows with fixed GPS and non-negative coordinates, collecting them
' column by column in a DataStorage. The collected arrays are written to the DataFile and passed
' through Process, which builds centre points, machine data and impacts. The Columns array and
' HeaderText are instance state filled per import, so DetectColumns must run before any row is
' parsed.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Threading
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.Geometry
Imports LORDATIX.Interop
Imports LORDATIX.Units
Imports LORDATIX.Properties
Imports Norrilia.Languages

''' <summary>
''' Class to reader Topcon data filea.
''' </summary>
Public NotInheritable Class TopconReader
    Inherits DataFileReaderBase

    ''' <summary>
    ''' Values are slots in the Columns array, not positions in the file; the actual field positions
    ''' come from the header through AddColumn.
    ''' </summary>
    Private Enum eColumn
        MachineName = 0
        Timestamp = 1
        GpsMode = 2
        Reverse = 4
        TaskID = 5
        ICMV = 6
        Temperature = 7
        Frequency = 8
        Amplitude = 9
        LeftX = 10
        LeftY = 11
        RightX = 12
        RightY = 13
    End Enum

    ''' <summary>
    ''' Holds parallel growable buffers, one per output field, that share one capacity and one row
    ''' count. Increment must be called once per kept row, before that row's values are added, so
    ''' every listed buffer has room for it.
    ''' </summary>
    Private NotInheritable Class DataStorage
        Public DateTime As FixedList(Of Long) = New FixedList(Of Long)
        Public LeftX As FixedList(Of Double) = New FixedList(Of Double)
        Public LeftY As FixedList(Of Double) = New FixedList(Of Double)
        Public RightX As FixedList(Of Double) = New FixedList(Of Double)
        Public RightY As FixedList(Of Double) = New FixedList(Of Double)
        Public Frequency As FixedList(Of Single) = New FixedList(Of Single)
        Public Amplitude As FixedList(Of Single) = New FixedList(Of Single)
        Public Temperature As FixedList(Of Single) = New FixedList(Of Single)
        Public Icmv As FixedList(Of Single) = New FixedList(Of Single)
        Public Speed As FixedList(Of Single) = New FixedList(Of Single)
        Public MachineID As FixedList(Of Integer) = New FixedList(Of Integer)
        Public DesignID As FixedList(Of Integer) = New FixedList(Of Integer)
        Public RollerDirection As FixedList(Of Byte) = New FixedList(Of Byte)
        Public CompactionMode As FixedList(Of Byte) = New FixedList(Of Byte)

        Private mCapacity As Integer
        Private mLength As Integer

        Public Sub New(aiInitialCapacity As Integer)
            mCapacity = aiInitialCapacity
            ResizeToCapacity()
        End Sub

        ''' <summary>
        ''' Grows the shared capacity by about 20%, with a minimum step of one: capacity 10 becomes
        ''' Max(11, 12) = 12, capacity 2 becomes Max(3, 2) = 3, and capacity 0 becomes 1.
        ''' </summary>
        Public Sub Increment()
            If mLength = mCapacity Then
                mCapacity = System.Math.Max(mCapacity + 1, Convert.ToInt32(1.2 * mCapacity))
                ResizeToCapacity()
            End If
            mLength += 1
        End Sub

        ''' <summary>
        ''' Applies the current capacity to each buffer listed here, so the buffers in this list
        ''' grow in step.
        ''' </summary>
        Public Sub ResizeToCapacity()
            Frequency.Resize(mCapacity)
            Temperature.Resize(mCapacity)
            Icmv.Resize(mCapacity)
            DateTime.Resize(mCapacity)
            RollerDirection.Resize(mCapacity)
            CompactionMode.Resize(mCapacity)
            Amplitude.Resize(mCapacity)
            MachineID.Resize(mCapacity)
            DesignID.Resize(mCapacity)
            LeftX.Resize(mCapacity)
            LeftY.Resize(mCapacity)
            RightX.Resize(mCapacity)
            RightY.Resize(mCapacity)
        End Sub

    End Class


    ''' <summary>
    ''' Scratch record reused for every line; a field is only read under the same column checks that
    ''' set it, so values left over from a previous line are not stored.
    ''' </summary>
    Private NotInheritable Class DataRow
        Public ICMV As Single
        Public Frequency As Single
        Public Amplitude As Single
        Public Temperature As Single
        Public LeftX As Double
        Public LeftY As Double
        Public RightX As Double
        Public RightY As Double
        Public Reverse As Char
        Public TaskID As Integer
    End Class

    Private Property Columns As ColumnInfo()
    Private Property HeaderText As String
    Private Property Server As TopconServer

    ''' <summary>
    ''' Besides storing the server, sets the raw data and processor version numbers that
    ''' DataFileReaderBase keeps for this reader.
    ''' </summary>
    Public Sub New(aoLookupTables As LookupTables, aMappingPath As String, aoServer As TopconServer)
        MyBase.New(aoLookupTables, aMappingPath)
        RawVersion = 5
        RawProcessorVersion = 2
        RawProcessorVersionIC = 2
        Server = aoServer
    End Sub

    ''' <summary>
    ''' See <see cref="Readers.DataFileReaderBase.DetermineFileType"/> 
    ''' </summary>
    ''' <param name="aFileSourceManager">See:<see cref="LORDATIX.FileSourceManager"/></param>
    ''' <param name="aFileSource">See: <see cref="LORDATIX.FileSource"/></param>
    ''' <remarks></remarks>
    Public Overrides Sub DetermineFileType(aFileSourceManager As FileSourceManager, aFileSource As FileSource)
        ' Assigns fixed major and minor type IDs without opening or inspecting the file.
        If aFileSource Is Nothing Then Throw New ArgumentNullException("aFileSource")

        aFileSource.MajorTypeID = 1
        aFileSource.MinorTypeID = 1
    End Sub

    ''' <summary>
    ''' See <see cref="DataFileReaderBase.FindMatch"/> 
    ''' </summary>
    ''' <param name="aSource">See: <see cref="LORDATIX.FileSource"/></param>
    ''' <param name="aComparisons">See: <see cref="LORDATIX.FileSourceManager"/></param>
    ''' <returns>ID of the <see cref="LORDATIX.FileSource"/> that matches aSource if found, and an empty string if there is no match.</returns>
    ''' <remarks></remarks>
    Public Overrides Function FindMatch(aSource As FileSource, aComparisons As FileSourceManager) As String
        If aComparisons Is Nothing Then Throw New ArgumentNullException("aComparisons")

        ' Matches only direct sources whose first path equals this source's first path.
        ' SingleOrDefault throws if more than one such source exists.
        Dim loMatch As FileSource = aComparisons.FileSources.SingleOrDefault(Function(s As FileSource) s.IsDirect AndAlso s.Paths(0) = aSource.Paths(0))
        If loMatch Is Nothing Then Return String.Empty
        Return loMatch.ID
    End Function

    ''' <summary>
    ''' See <see cref="DataFileReaderBase.ImportData"/> 
    ''' </summary>
    ''' <param name="aFileSourceManager">See: <see cref="LORDATIX.FileSourceManager"/></param>
    ''' <param name="aFileSource">See: <see cref="LORDATIX.FileSource"/></param>
    ''' <param name="aoParameters">See: <see cref="Readers.FileInitialization"/></param>
    ''' <param name="aoResult">See: <see cref="Readers.FileImportResult"/></param>
    ''' <param name="aoCancelToken">See: <see cref="System.Threading.CancellationToken"/></param>
    ''' <remarks></remarks>
    Public Overrides Sub ImportData(aFileSourceManager As FileSourceManager, aFileSource As FileSource, aoParameters As FileInitialization, aoResult As FileImportResult, aoCancelToken As CancellationToken)
        If aFileSourceManager Is Nothing Then Throw New ArgumentNullException("aFileSourceManager")
        If aFileSource Is Nothing Then Throw New ArgumentNullException("aFileSource")
        If aoParameters Is Nothing Then Throw New ArgumentNullException("aoParameters")
        If aoResult Is Nothing Then Throw New ArgumentNullException("aoResult")

        Try
            ' Blocks on the retrieval task. If the task is cancelled, the exception is caught
            ' below, where its inner exception is checked.
            Select Case aFileSourceManager.RetrieveData(aFileSource, False, aoCancelToken).Result
                Case eFileSourceResult.Success
                    Using loStream As Stream = aFileSource.OpenStream
                        Using loStreamReader As StreamReader = New StreamReader(loStream, Encoding.ASCII)
                            ' The DataFile is created before parsing so that ReadRawSiteLink can
                            ' fill aoResult.File. The Finally block disposes it again if the
                            ' result is anything other than Success.
                            aoResult.File = New DataFile(MappingPath)
                            aoResult.File.CoverageType.SetValue(aFileSource.MinorTypeID)
                            ReadRawSiteLink(loStreamReader, aFileSource.UncompressedLength, aoParameters, aoResult)
                        End Using
                    End Using

                Case eFileSourceResult.Cancelled
                    aoResult.Result = eFileImportResult.Cancelled
                Case eFileSourceResult.Failure
                    aoResult.Result = eFileImportResult.ReadError
            End Select

        Catch ex As Exception
            ' Reading .Result wraps a task cancellation in an outer exception, so the inner
            ' exception decides between Cancelled and ReadError.
            If TypeOf ex.InnerException Is TaskCanceledException Then
                aoResult.Result = eFileImportResult.Cancelled
            Else
                ReaderUtils.LogException(Of TopconReader)(ex)
                aoResult.Result = eFileImportResult.ReadError
                aoResult.Exception = ex
            End If

        Finally
            ' This also covers NoData and InvalidGpsQuality, so a caller only receives a file on
            ' Success.
            If aoResult.Result <> eFileImportResult.Success AndAlso aoResult.File IsNot Nothing Then
                aoResult.File.Dispose()
                aoResult.File = Nothing
            End If
        End Try
    End Sub


    ''' <summary>
    ''' See <see cref="DataFileReaderBase.CreateImportSettings"/> 
    ''' </summary>
    ''' <param name="aFileSourceManager">See: <see cref="LORDATIX.FileSourceManager"/></param>
    ''' <param name="aFileSource">See: <see cref="LORDATIX.FileSource"/></param>
    ''' <remarks></remarks>
    Public Overrides Function CreateImportSettings(aFileSourceManager As FileSourceManager, aFileSource As FileSource) As FileInitialization
        If aFileSourceManager Is Nothing Then Throw New ArgumentNullException("aFileSourceManager")
        If aFileSource Is Nothing Then Throw New ArgumentNullException("aFileSource")

        ' Settings saved for this source are used if present; otherwise new settings are created
        ' with feet as the distance unit, matching the units DetectColumns assigns to the
        ' coordinate columns.
        Dim loInitialization As FileInitialization = ReadImportSettings(aFileSource)

        If loInitialization Is Nothing Then
            loInitialization = New FileInitialization
            loInitialization.DistanceUnit = eUnit.foot
        End If

        Return loInitialization
    End Function

    Private Sub DetectColumns(aoReader As StreamReader)
        ' A fresh array on each call, so a slot whose header is not found stays Nothing for this
        ' import.
        ReDim Columns(30)
        Dim lsLine As String = aoReader.ReadLine
        ' The trimmed header line is kept so it can later be stored as OriginalHeaders on the
        ' DataFile.
        HeaderText = lsLine.Trim

        Dim lasHeaders As String() = lsLine.Split(","c)

        ' Only Temperature and Density are checked for Nothing when rows are read. The other
        ' columns must be present, or reading a row throws, and ImportData then reports ReadError.
        AddColumn(lasHeaders, "Time", eColumn.Timestamp)
        AddColumn(lasHeaders, "Machine Name", eColumn.MachineName)
        AddColumn(lasHeaders, "GPS Mode", eColumn.GpsMode)
        AddColumn(lasHeaders, "Density", eColumn.ICMV)

        AddColumn(lasHeaders, "Task Id", eColumn.TaskID)
        AddColumn(lasHeaders, "Reverse", eColumn.Reverse)

        Dim loColumn As ColumnInfo = AddColumn(lasHeaders, "Left X", eColumn.LeftX)
        ' Coordinate columns are taken as feet, and this unit is attached to the column for later
        ' use.
        If loColumn IsNot Nothing Then loColumn.Unit = eUnit.foot
        loColumn = AddColumn(lasHeaders, "Left Y", eColumn.LeftY)
        If loColumn IsNot Nothing Then loColumn.Unit = eUnit.foot
        loColumn = AddColumn(lasHeaders, "Right X", eColumn.RightX)
        If loColumn IsNot Nothing Then loColumn.Unit = eUnit.foot
        loColumn = AddColumn(lasHeaders, "Right Y", eColumn.RightY)
        If loColumn IsNot Nothing Then loColumn.Unit = eUnit.foot
        ' Frequency, amplitude and temperature units set here are passed to the DataFile together
        ' with those arrays.
        loColumn = AddColumn(lasHeaders, "Vibration Freq", eColumn.Frequency)
        If loColumn IsNot Nothing Then loColumn.Unit = eUnit.VibrationsPerMinute
        loColumn = AddColumn(lasHeaders, "Vibration Amp", eColumn.Amplitude)
        If loColumn IsNot Nothing Then loColumn.Unit = eUnit.millimeter
        loColumn = AddColumn(lasHeaders, "Temperature", eColumn.Temperature)
        If loColumn IsNot Nothing Then loColumn.Unit = eUnit.degreesCelsius

    End Sub

    ''' <summary>
    ''' An exact, case-insensitive match anywhere in the header takes priority over a prefix match.
    ''' For example, with headers "Vibration Freq (vpm)" and "Vibration Freq", the second is chosen;
    ''' with only the first present, the prefix pass picks it. Returns Nothing and leaves the slot
    ''' empty if neither pass matches.
    ''' </summary>
    Private Function AddColumn(asHeaders As String(), asMatch As String, aiColumn As eColumn) As ColumnInfo

        For liIndex As Integer = 0 To asHeaders.Length - 1
            If String.Equals(asHeaders(liIndex), asMatch, StringComparison.OrdinalIgnoreCase) Then
                Columns(aiColumn) = New ColumnInfo(liIndex)
                Return Columns(aiColumn)
            End If
        Next
        For liIndex As Integer = 0 To asHeaders.Length - 1
            If asHeaders(liIndex).StartsWith(asMatch, StringComparison.OrdinalIgnoreCase) Then
                Columns(aiColumn) = New ColumnInfo(liIndex)
                Return Columns(aiColumn)
            End If
        Next
        Return Nothing
    End Function

    Private Sub ReadRawSiteLink(aoReader As StreamReader,
                                 aiStreamLength As Long,
                                 aoInitialization As FileInitialization,
                                 aResult As FileImportResult)
        Dim lsLine As String
        Dim lasColumns As String()

        Dim loStorage As DataStorage
        Dim lbICMVPresent As Boolean

        Dim liMachineID As Integer
        Dim lsLastMachineName As String = Nothing
        Dim liTaskID As Integer

        Dim loLookupCulture As NumberFormatInfo
        Dim loStringSplitter As StringSplitter
        Dim loRow As DataRow
        Dim lbValid As Boolean
        Dim loDataFile As DataFile
        Dim loLookupTable As DynamicTable
        Dim loTaskTable As DynamicTable
        Dim lsTemp As String
        Dim loTaskLookup As Dictionary(Of Integer, Integer)

        ' The site is built from the server's selected-site JSON. Layer JSON is applied only when
        ' the server holds some, while task JSON is always assigned.
        Dim loSite As TopconSite = New TopconSite(Newtonsoft.Json.Linq.JObject.Parse(Server.SelectedSiteJSON.GetValue))

        If Server.LayersJSON.Length > 0 Then loSite.LayersJSON = Server.LayersJSON.GetValue()
        loSite.TasksJSON = Server.TasksJSON.GetValue()

        ' The site's time zone ID is looked up in the TZDB provider, and the pattern is the exact
        ' text format expected in the Time column.
        Dim time_zone As NodaTime.DateTimeZone = NodaTime.DateTimeZoneProviders.Tzdb.Item(loSite.TimeZone)
        Dim timestamp_pattern As NodaTime.Text.InstantPattern = NodaTime.Text.InstantPattern.CreateWithInvariantCulture("yyyyMMddTHHmmss.fff")
        loTaskTable = LookupTables(eLookupTable.DesignName)
        loLookupTable = LookupTables(eLookupTable.MachineProfileShort)
        ' Caches the design-table ID for each raw task ID, so each distinct task is resolved
        ' against the site and added to the lookup table once.
        loTaskLookup = New Dictionary(Of Integer, Integer)(loSite.Tasks.Count)

#Region " Content "

        ' Buffer that the splitter fills for each line; the column indexes from DetectColumns are
        ' read from it.
        lasColumns = New String(29) {}
        loStringSplitter = New StringSplitter(lasColumns, ","c)
        loLookupCulture = NumberFormatInfo.InvariantInfo
        loRow = New DataRow
        '------------------
        DetectColumns(aoReader)

        ' A file with only a header line gives NoData.
        If aoReader.EndOfStream Then
            aResult.Result = eFileImportResult.NoData
            Exit Sub
        End If

        lsLine = aoReader.ReadLine

        ' The initial capacity comes from CountRows, given the stream, its length and the first
        ' data line's length. If the estimate is too small, Increment grows the buffers.
        loStorage = New DataStorage(DataFileReaderBase.CountRows(aoReader.BaseStream, aiStreamLength, lsLine.Length))

        '---
        Do

            loStringSplitter.Split(lsLine)
            ' Counts every data line, including lines rejected below.
            aResult.NumDataFound += 1

            ' A row is kept only if its GPS mode is "fixed", compared without case, and all four
            ' wheel coordinates parse as non-negative numbers. Parsing uses the invariant culture,
            ' so the decimal separator is always a period.
            lbValid = (lasColumns(Columns(eColumn.GpsMode).Index).Equals("fixed", StringComparison.OrdinalIgnoreCase))
            If lbValid Then
                loRow.LeftX = Double.Parse(lasColumns(Columns(eColumn.LeftX).Index), loLookupCulture)
                loRow.LeftY = Double.Parse(lasColumns(Columns(eColumn.LeftY).Index), loLookupCulture)
                loRow.RightX = Double.Parse(lasColumns(Columns(eColumn.RightX).Index), loLookupCulture)
                loRow.RightY = Double.Parse(lasColumns(Columns(eColumn.RightY).Index), loLookupCulture)
                If loRow.LeftX < 0.0 OrElse loRow.LeftY < 0.0 OrElse loRow.RightX < 0.0 OrElse loRow.RightY < 0.0 Then
                    lbValid = False
                End If
            End If


            If lbValid Then
                ' Called only for kept rows, before any buffer receives this row's values.
                loStorage.Increment()

                ' The text is parsed as a UTC instant, converted to the site's local time, and
                ' stored as ticks of a DateTime without kind. Value throws if the text does not
                ' fit the pattern.
                Dim tstamp As NodaTime.Instant = timestamp_pattern.Parse(lasColumns(Columns(eColumn.Timestamp).Index)).Value
                loStorage.DateTime.Add(tstamp.InZone(time_zone).ToDateTimeUnspecified().Ticks)

                loRow.Reverse = lasColumns(Columns(eColumn.Reverse).Index)(0)            ' will throw an exception if this is not a Char
                '*** roller temp
                If Columns(eColumn.Temperature) IsNot Nothing Then
                    loRow.Temperature = Single.Parse(lasColumns(Columns(eColumn.Temperature).Index), loLookupCulture)
                End If

                '*** Dens, amp, freq
                If Columns(eColumn.ICMV) IsNot Nothing Then
                    loRow.ICMV = Single.Parse(lasColumns(Columns(eColumn.ICMV).Index), loLookupCulture)
                    loRow.Frequency = Single.Parse(lasColumns(Columns(eColumn.Frequency).Index), loLookupCulture)
                    loRow.Amplitude = Single.Parse(lasColumns(Columns(eColumn.Amplitude).Index), loLookupCulture)
                End If

                '*** machine ID
                lsTemp = lasColumns(Columns(eColumn.MachineName).Index)
                ' The lookup table is consulted only when the name changes from the previous kept
                ' row, so a run of rows from one machine reuses the same ID. An empty name is
                ' stored as the None item.
                If Not String.Equals(lsTemp, lsLastMachineName, StringComparison.OrdinalIgnoreCase) Then
                    lsLastMachineName = lsTemp
                    If lsLastMachineName.Length = 0 Then
                        liMachineID = loLookupTable.Add(Strings.NoneItem)
                    Else
                        liMachineID = loLookupTable.Add(lsLastMachineName)
                    End If
                End If
                loStorage.MachineID.Add(liMachineID)

                loStorage.LeftX.Add(loRow.LeftX)
                loStorage.LeftY.Add(loRow.LeftY)
                loStorage.RightX.Add(loRow.RightX)
                loStorage.RightY.Add(loRow.RightY)

                '*** Temperature
                If Columns(eColumn.Temperature) IsNot Nothing Then
                    ' 65535 marks a missing reading and is stored as NaN.
                    If loRow.Temperature = 65535 Then
                        loStorage.Temperature.Add(Single.NaN)
                    Else
                        loStorage.Temperature.Add(loRow.Temperature)
                    End If
                End If

                '*** Density, Amp, and Freq
                If Columns(eColumn.ICMV) Is Nothing Then
                    'NO CMV
                    loStorage.CompactionMode.Add(eCompactionMode.Missing)
                Else
                    ' If any of density, frequency or amplitude is 65535 or zero, all three are
                    ' stored as NaN and the row is marked Missing. Frequency and Amplitude are
                    ' assumed to exist whenever the Density column does.
                    If loRow.ICMV = 65535 OrElse loRow.Frequency = 65535 OrElse loRow.Amplitude = 65535 OrElse loRow.ICMV = 0 OrElse loRow.Frequency = 0 OrElse loRow.Amplitude = 0 Then
                        'FOR ICMV
                        loStorage.Icmv.Add(Single.NaN)
                        loStorage.Frequency.Add(Single.NaN)
                        loStorage.Amplitude.Add(Single.NaN)
                        loStorage.CompactionMode.Add(eCompactionMode.Missing)
                    Else
                        'FOR ICMV
                        loStorage.Icmv.Add(loRow.ICMV)
                        loStorage.Frequency.Add(loRow.Frequency)
                        ' The raw amplitude is scaled by a tenth before storage, so a raw 12
                        ' becomes 1.2 in the millimetre unit assigned to that column.
                        loStorage.Amplitude.Add(loRow.Amplitude * 0.1F)
                        loStorage.CompactionMode.Add(eCompactionMode.Active)
                        ' Set once any row carries a full valid reading; this later decides
                        ' whether density, frequency and amplitude are written to the file at all.
                        lbICMVPresent = True
                    End If
                End If

                ' Only "0" and "1" are recognised; any other first character gives Unknown.
                If loRow.Reverse = "0"c Then
                    loStorage.RollerDirection.Add(eRollerDirection.Forward)
                ElseIf loRow.Reverse = "1"c Then
                    loStorage.RollerDirection.Add(eRollerDirection.Reverse)
                Else
                    loStorage.RollerDirection.Add(eRollerDirection.Unknown)
                End If

                '*** Task ID 
                lsTemp = lasColumns(Columns(eColumn.TaskID).Index)
                ' An empty task cell is treated as task 0, which maps to the None item.
                If lsTemp.IsNotEmpty Then
                    loRow.TaskID = Integer.Parse(lsTemp, loLookupCulture)
                Else
                    loRow.TaskID = 0
                End If
                If Not loTaskLookup.TryGetValue(loRow.TaskID, liTaskID) Then
                    If loRow.TaskID = 0 Then
                        liTaskID = loTaskTable.Add(Strings.NoneItem)
                    Else
                        Dim task_id As Integer
                        Dim layer_name As String = Nothing
                        ' Two steps: the site's Tasks map takes the raw task ID to a key, and that
                        ' key is looked up in Layers for the name. For example, raw 17 maps to key
                        ' 4, and Layers(4) gives the layer name added to the design table. A miss
                        ' at either step gives the None item.
                        If loSite.Tasks.TryGetValue(loRow.TaskID, task_id) Then
                            If loSite.Layers.TryGetValue(task_id, layer_name) Then
                                liTaskID = loTaskTable.Add(loSite.Layers.Item(task_id))
                            Else
                                liTaskID = loTaskTable.Add(Strings.NoneItem)
                            End If
                        Else
                            liTaskID = loTaskTable.Add(Strings.NoneItem)
                        End If
                    End If
                    ' Cached even when the result is None, so later rows with the same task ID
                    ' skip the site lookups.
                    loTaskLookup.Add(loRow.TaskID, liTaskID)
                End If
                loStorage.DesignID.Add(liTaskID)

            End If

            If aoReader.EndOfStream Then Exit Do
            lsLine = aoReader.ReadLine
        Loop

        ' Every line was rejected, for example none had fixed GPS, so there is nothing to write.
        If loStorage.DateTime.Count = 0 Then
            aResult.Result = eFileImportResult.NoData
            Exit Sub
        End If
#End Region

        loDataFile = aResult.File
        With loDataFile
            '*** calculated fields
            .MachineCategory.SetValue(eMachineCategory.Compactor)
            .CoverageType.SetValue(eCoverageType.DirectRaw)
            .Name.SetValue(.CoverageType.ToString) 'OK because legacy only, before Mass Processing
            .Speed.NumericInfo.InitializeUnits(eUnit.mph, eUnit.mph, eUnit.kph)
            .SampleLength.SetValue(0.3F, eUnit.foot)
            .SampleWidth.SetValue(0.3F, eUnit.foot)
            .Speed.NumericInfo.InitializeUnits(eUnit.mph, eUnit.mph, eUnit.kph)

            '*** Handle Coordinates
            If DataFileReaderBase.ProcessCoordinates(loStorage.LeftX, loStorage.LeftY, .LeftX, .LeftY, aoInitialization, loDataFile) AndAlso DataFileReaderBase.ProcessCoordinates(loStorage.RightX, loStorage.RightY, .RightX, .RightY, aoInitialization, loDataFile) Then
                If loStorage.DateTime.Count = 0 Then
                    .SampleWidth.SetValue(0)
                Else
                    ' The sample width becomes the distance between the first stored row's left
                    ' and right points, in feet, replacing the fixed value set above.
                    .SampleWidth.SetValue(GeometryUtils.LineLength(loStorage.LeftX.SourceArray(0), loStorage.LeftY.SourceArray(0), loStorage.RightX.SourceArray(0), loStorage.RightY.SourceArray(0)), eUnit.foot)
                End If
                .Timestamp.SetValues(loStorage.DateTime.AsSegment)
                If lbICMVPresent Then
                    ' Density, frequency and amplitude are written only when at least one row had
                    ' a valid reading; otherwise those fields stay unset.
                    .DataSourceAsSingle(eDataSource.TopconIcmv).SetValues(loStorage.Icmv.AsSegment)
                    .Frequency.SetValues(loStorage.Frequency.AsSegment, Columns(eColumn.Frequency).Unit)
                    .Amplitude.SetValues(loStorage.Amplitude.AsSegment, Columns(eColumn.Amplitude).Unit)
                End If
                .CompactionMode.SetValues(loStorage.CompactionMode.AsSegment)
                .RollerDirection.SetValues(loStorage.RollerDirection.AsSegment)
                .MachineID.SetValues(loStorage.MachineID.AsSegment)
                .DesignName.SetValues(loStorage.DesignID.AsSegment)
                ' The Temperature buffer only receives values when the Temperature column exists,
                ' so a zero count means the column was absent.
                If loStorage.Temperature.Count > 0 Then .SurfaceTemperature.SetValues(loStorage.Temperature.AsSegment, Columns(eColumn.Temperature).Unit)
                .OriginalHeaders.SetValue(HeaderText)
                ' NumImported counts kept rows, not all lines read. A failure in Process is
                ' reported as a GPS quality problem.
                If Process(loDataFile) Then
                    aResult.Result = eFileImportResult.Success
                    aResult.NumImported = .Timestamp.Length
                Else
                    aResult.Result = eFileImportResult.InvalidGpsQuality
                End If
            Else
                aResult.Result = eFileImportResult.InvalidGpsQuality
            End If
        End With

    End Sub

    ''' <summary>
    ''' Centre points and machine-specific data must both be created before the base processing
    ''' runs. If that first base pass succeeds, impacts are calculated and the base pass runs a
    ''' second time, and that second pass decides the result. The method returns False as soon as
    ''' any step fails.
    ''' </summary>
    Public Overrides Function Process(aDataFile As DataFile) As Boolean
        If aDataFile Is Nothing Then Throw New ArgumentNullException("aDataFile")
        Dim lbReturn As Boolean

        If DataFileReaderBase.CreateCenterPoints(aDataFile) AndAlso DataFileReaderBase.CreateMachineSpecificData(aDataFile) Then
            lbReturn = MyBase.Process(aDataFile)
        End If

        If lbReturn Then
            aDataFile.CalculateImpacts()
            lbReturn = MyBase.Process(aDataFile)
        End If

        Return lbReturn
    End Function


End Class
