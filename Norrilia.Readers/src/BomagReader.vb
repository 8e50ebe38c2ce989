' Imports roller compaction CSV logs, either raw (.CSVR) or gridded (.CSVA), into DataFile
' objects. DetermineFileType picks the minor type from the file extension. CreateImportSettings
' scans the header preamble for the coordinate system and distance unit, and ImportData dispatches
' to ImportRaw or ReadGriddedData. Both importers call ReadHeaders, which records the zone prefix
' length and lets DetectColumns map header names to column positions. The rows are then parsed
' into the parallel lists of DataStorage, copied into a DataFile and finished by Process. The
' instance fields mColumns and miZoneLength are overwritten on every header read, so column
' lookups are only valid after the header of the current file has been read.
Imports System.IO
Imports System.Globalization
Imports System.Text
Imports LORDATIX
Imports LORDATIX.Units
Imports LORDATIX.GeoFramework
Imports LORDATIX.Collections
Imports LORDATIX.Properties

Public NotInheritable Class BomagReader
    Inherits DataFileReaderBase

#Region " Private "

    ''' <summary>
    ''' Number of characters in the value of the "Zone:" header line, set by ReadHeaders; that many
    ''' leading characters are cut from every Easting field before parsing. For "Zone: 32" it is 2,
    ''' so "32512345.6" parses as 512345.6.
    ''' </summary>
    Private miZoneLength As Integer

#End Region ' Private

#Region " Private Types "

    ''' <summary>
    ''' Parallel per-row lists for the accepted rows of one import, plus a shared capacity counter
    ''' that keeps every list sized alike.
    ''' </summary>
    Private NotInheritable Class DataStorage

        ''' <summary>
        ''' Sizes all lists to the initial row estimate at once, so normal imports never grow them.
        ''' </summary>
        Public Sub New(ByVal aiInitialCapacity As Integer)

            mCapacity = aiInitialCapacity
            ResizeToCapacity()

        End Sub

        ''' <summary>
        ''' Must be called once before the Add calls for each row, so the lists always have room for
        ''' the row being added.
        ''' </summary>
        Public Sub Increment()

            If mLength = mCapacity Then
                ' Grows by about 20%, but by at least one slot: capacity 10 becomes Max(11, 12) =
                ' 12, and capacity 0 becomes Max(1, 0) = 1, so a zero estimate still works.
                mCapacity = Math.Max(mCapacity + 1, Convert.ToInt32(1.2 * mCapacity))
                ResizeToCapacity()
            End If

            mLength += 1

        End Sub

        ''' <summary>
        ''' Every list gets the same capacity, so a row index stays valid across all of them.
        ''' </summary>
        Public Sub ResizeToCapacity()

            Timestamp.Resize(mCapacity)
            Northing.Resize(mCapacity)
            Easting.Resize(mCapacity)
            ICMV.Resize(mCapacity)
            Amplitude.Resize(mCapacity)
            Frequency.Resize(mCapacity)
            Speed.Resize(mCapacity)
            Temperature.Resize(mCapacity)
            RollerDirection.Resize(mCapacity)
            CompactionMode.Resize(mCapacity)

        End Sub

        Public Timestamp As New FixedList(Of Long)()
        Public Northing As New FixedList(Of Double)()
        Public Easting As New FixedList(Of Double)()
        Public ICMV As New FixedList(Of Single)()
        Public Amplitude As New FixedList(Of Single)()
        Public Frequency As New FixedList(Of Single)()
        Public Speed As New FixedList(Of Single)()
        Public Temperature As New FixedList(Of Single)()
        Public RollerDirection As New FixedList(Of Byte)()
        Public CompactionMode As New FixedList(Of Byte)()

        ''' <summary>
        ''' Slots currently allocated in each list.
        ''' </summary>
        Private mCapacity As Integer
        ''' <summary>
        ''' Number of rows reserved through Increment; compared with mCapacity to decide when to
        ''' grow.
        ''' </summary>
        Private mLength As Integer

    End Class

#End Region 'Private Types

#Region " Enumerations "

    ''' <summary>
    ''' Values are slot numbers in mColumns, not file column positions. They follow the documented
    ''' column layout, and 12 (Material) has no slot.
    ''' </summary>
    Private Enum eColumn

        Timestamp = 1
        Northing = 2
        Easting = 3
        Speed = 4
        PositionQuality = 5
        Frequency = 6
        Amplitude = 7
        ICMV = 8
        Elevation = 9
        Jump = 10
        Temperature = 11
        Direction = 13
        CompactionMode = 14

    End Enum

#End Region ' Enumerations 

    ''' <summary>
    ''' Header-derived column map indexed by eColumn. An entry is Nothing when its header was not
    ''' found. Rebuilt by DetectColumns from both CreateImportSettings and ReadHeaders.
    ''' </summary>
    Private mColumns() As ColumnInfo

    Public Sub New(ByVal aoLookupTables As LookupTables, ByVal aMappingPath As String)

        MyBase.New(aoLookupTables, aMappingPath)

        ' Sets the version numbers exposed through the base class for the raw, all-passes and
        ' final-coverage outputs of this reader.
        RawVersion = 5
        RawProcessorVersion = 12
        RawProcessorVersionIC = 12

        AllPassesVersion = 5
        AllPassesProcessorVersion = 9

        FinalCoverageVersion = 4
        FCProcessorVersion = 21

    End Sub

    Public Overrides Sub DetermineFileType(ByVal aFileSourceManager As FileSourceManager, ByVal aFileSource As FileSource)

        If aFileSource Is Nothing Then
            Throw New ArgumentNullException("aFileSource")
        End If

        ' The minor type selects the importer in ImportData: 2 (.CSVA) goes to ReadGriddedData and
        ' 1 (.CSVR) to ImportRaw. For any other extension MinorTypeID is left unchanged.
        aFileSource.MajorTypeID = 1

        If aFileSource.Paths(0).EndsWith(".CSVA", StringComparison.OrdinalIgnoreCase) Then
            aFileSource.MinorTypeID = 2
        ElseIf aFileSource.Paths(0).EndsWith(".CSVR", StringComparison.OrdinalIgnoreCase) Then
            aFileSource.MinorTypeID = 1
        End If

    End Sub

    Public Overrides Sub ImportData(ByVal aFileSourceManager As FileSourceManager, ByVal aFileSource As FileSource, ByVal aoParameters As FileInitialization, ByVal aoResult As FileImportResult, ByVal aoCancelToken As System.Threading.CancellationToken)

        If aFileSourceManager Is Nothing Then
            Throw New ArgumentNullException("aFileSourceManager")
        ElseIf aFileSource Is Nothing Then
            Throw New ArgumentNullException("aFileSource")
        ElseIf aoParameters Is Nothing Then
            Throw New ArgumentNullException("aoParameters")
        ElseIf aoResult Is Nothing Then
            Throw New ArgumentNullException("aoResult")
        End If

        ' The source data must be available locally before OpenStream is called; otherwise the
        ' file is rejected without reading.
        If (aFileSourceManager.RetrieveData(aFileSource, False, aoCancelToken).Result <> eFileSourceResult.Success) Then
            aoResult.Result = eFileImportResult.InvalidFile
            Exit Sub
        End If

        Try

            ' The files are read as Windows-1252 text.
            Using loReader As New StreamReader(aFileSource.OpenStream(), Encoding.GetEncoding(1252))

                ' If MinorTypeID is neither 1 nor 2, no importer runs and aoResult keeps whatever
                ' result it already had.
                If aFileSource.MinorTypeID = 2 Then
                    ReadGriddedData(loReader, aFileSource.UncompressedLength, aoParameters, aoResult, aFileSource.MinorTypeID)
                ElseIf aFileSource.MinorTypeID = 1 Then
                    ImportRaw(loReader, aFileSource.UncompressedLength, aoParameters, aoResult)
                End If

                If aoResult.Result = eFileImportResult.Success Then
                    ' Only a successful import names the file after its coverage type.
                    aoResult.File.Name.SetValue(aoResult.File.CoverageType.ToString())
                End If

            End Using

        Catch ex As Exception   'Catch any kind of error in the file and skip it...
            ' Any exception, including a missing required column, a malformed number or a bad
            ' timestamp, marks the file invalid instead of propagating.
            aoResult.Result = eFileImportResult.InvalidFile
            aoResult.Exception = ex
        Finally
            ' Disposes a partly built DataFile whenever the import did not end in Success, so a
            ' failed result never carries a file.
            If aoResult.Result <> eFileImportResult.Success Then
                If aoResult.File IsNot Nothing Then
                    aoResult.File.Dispose()
                    aoResult.File = Nothing
                End If
            End If
        End Try

    End Sub


    Public Overrides Function CreateImportSettings(ByVal aFileSourceManager As FileSourceManager, ByVal aFileSource As FileSource) As FileInitialization

        If aFileSourceManager Is Nothing Then
            Throw New ArgumentNullException("aFileSourceManager")
        ElseIf aFileSource Is Nothing Then
            Throw New ArgumentNullException("aFileSource")
        End If

        Dim lsLine As String
        ' Previously saved settings win; the file header is only scanned when none exist.
        Dim loInitialization As FileInitialization = ReadImportSettings(aFileSource)

        If loInitialization Is Nothing Then

            loInitialization = New FileInitialization()

            If (aFileSourceManager.RetrieveData(aFileSource, False, Nothing).Result = eFileSourceResult.Success) Then

                Dim loHemi As eHemisphere
                Dim liZone As Integer

                Using loStream As StreamReader = New StreamReader(aFileSource.OpenStream(), System.Text.Encoding.GetEncoding(1252))

                    ' Reads the preamble line by line and stops at the column header line, so data
                    ' rows are never scanned.
                    Do

                        lsLine = loStream.ReadLine()

                        If Not String.IsNullOrEmpty(lsLine) Then

                            ' Quotes are stripped so prefix and suffix tests work on quoted header
                            ' cells.
                            lsLine = lsLine.Replace("""", String.Empty)

                            If lsLine.StartsWith("Coordinate system:", StringComparison.OrdinalIgnoreCase) Then

                                ' Only UTM_N and UTM_S set a hemisphere; any other coordinate
                                ' system falls straight to Web Mercator.
                                If lsLine.EndsWith("UTM_N", StringComparison.Ordinal) Then
                                    loHemi = eHemisphere.North
                                ElseIf lsLine.EndsWith("UTM_S", StringComparison.Ordinal) Then
                                    loHemi = eHemisphere.South
                                Else
                                    loInitialization.PrimarySRS = GeoFramework.KnownSpatialReferences.WebMercator
                                End If

                            ElseIf lsLine.StartsWith("Zone:", StringComparison.Ordinal) Then

                                ' The zone is parsed only after a hemisphere has been set, so a
                                ' "Zone:" line that comes before the "Coordinate system:" line is
                                ' ignored.
                                If loHemi <> eHemisphere.Undefined Then
                                    liZone = Int32.Parse(lsLine.Substring(lsLine.IndexOf(":", StringComparison.Ordinal) + 1).Trim(), NumberFormatInfo.InvariantInfo)
                                End If

                            ElseIf lsLine.Contains("Timestamp") Then

                                ' Calling DetectColumns here also replaces mColumns on this
                                ' instance.
                                DetectColumns(lsLine)

                                If mColumns(eColumn.Northing) Is Nothing Then
                                    Exit Do
                                Else
                                    ' The distance unit comes from the bracketed unit in the
                                    ' Northing header. An exact "Northing" header produces a
                                    ' ColumnInfo built without a unit.
                                    loInitialization.DistanceUnit = mColumns(eColumn.Northing).Unit
                                End If

                                Exit Do

                            End If

                        End If

                    Loop While Not loStream.EndOfStream

                    ' A UTM reference is only built when both a hemisphere and a positive zone
                    ' were found, for example zone 32 with North.
                    If loHemi <> eHemisphere.Undefined AndAlso liZone > 0 Then
                        loInitialization.PrimarySRS = KnownSpatialReferences.FromUTMZoneID(liZone, loHemi)
                    End If

                End Using

            End If

            ' Fallback when no reference was set: Web Mercator, carrying the detected distance
            ' unit when one is known.
            If loInitialization.PrimarySRS Is Nothing Then
                If loInitialization.DistanceUnit = eUnit.None Then
                    loInitialization.PrimarySRS = KnownSpatialReferences.WebMercator
                Else
                    loInitialization.PrimarySRS = New SpatialReferenceSystem(KnownSpatialReferences.WebMercator, loInitialization.DistanceUnit)
                End If
            End If


        End If

        Return loInitialization

    End Function

    Public Overrides Function Process(ByVal aDataFile As DataFile) As Boolean

        If aDataFile Is Nothing Then
            Throw New ArgumentNullException("aDataFile")
        End If

        Dim lbReply As Boolean

        ' Machine-specific data and drum edges are built only for raw coverage, and the drum edges
        ' only after the machine-specific data succeeds. Other coverage types go straight to the
        ' shared steps.
        If aDataFile.CoverageType.GetValue() = eCoverageType.RawData Then

            If CreateMachineSpecificData(aDataFile) Then
                lbReply = CreateDrumEdges(aDataFile)
            End If

        Else

            lbReply = True

        End If

        ' Impacts are calculated before the base processing runs, and only when the earlier steps
        ' succeeded.
        If lbReply Then
            aDataFile.CalculateImpacts()
            lbReply = MyBase.Process(aDataFile)
        End If

        Return lbReply

    End Function

    ''' <summary>
    ''' Maps one header to mColumns(aiColumn). An exact name match wins and carries no unit.
    ''' Otherwise the first header that starts with asMatch and has a recognised bracketed unit is
    ''' used. If nothing qualifies, the slot stays Nothing.
    ''' </summary>
    Private Sub AddColumn(ByVal asHeaders() As String, ByVal asMatch As String, ByVal aiColumn As eColumn)

        For liColumn As Integer = 0 To asHeaders.Length - 1

            Dim lsHeader As String = asHeaders(liColumn)

            If String.Equals(lsHeader, asMatch, StringComparison.Ordinal) Then
                mColumns(aiColumn) = New ColumnInfo(liColumn)
                Exit Sub
            End If

        Next

        For liColumn As Integer = 0 To asHeaders.Length - 1

            Dim lsHeader As String = asHeaders(liColumn)

            ' Prefix matching lets headers such as "Speed [km/h]" match "Speed".
            If lsHeader.StartsWith(asMatch, StringComparison.Ordinal) Then

                Dim liStartIndex As Integer

                liStartIndex = lsHeader.IndexOf("[", StringComparison.Ordinal)

                ' A prefix match without "[" ends the whole search, so later headers are not
                ' tried.
                If liStartIndex = -1 Then
                    Exit For
                End If

                ' Takes the text between "[" and the last character, assuming a closing bracket.
                ' For "EVIB [MN/m]" the start is 5 and the length is 11 - 5 - 2 = 4, giving
                ' "MN/M".
                lsHeader = lsHeader.Substring(liStartIndex + 1, lsHeader.Length - liStartIndex - 2).ToUpperInvariant()

                Dim loUnitID As Units.eUnit

                ' ICMV units are chosen by prefix: "MN..." means NewtonsPerKiloNewton, and any
                ' other bracketed text means PercentPassGreater.
                If aiColumn = eColumn.ICMV Then

                    If lsHeader.StartsWith("MN", StringComparison.OrdinalIgnoreCase) Then
                        loUnitID = eUnit.NewtonsPerKiloNewton
                    Else
                        loUnitID = eUnit.PercentPassGreater
                    End If

                ElseIf aiColumn = eColumn.Temperature Then

                    ' Temperature is judged only by its last letter, so "[°C]" gives Celsius and
                    ' "[°F]" gives Fahrenheit.
                    If lsHeader.EndsWith("C", StringComparison.OrdinalIgnoreCase) Then
                        loUnitID = eUnit.Celsius
                    ElseIf lsHeader.EndsWith("F", StringComparison.OrdinalIgnoreCase) Then
                        loUnitID = eUnit.Fahrenheit
                    End If

                Else

                    loUnitID = Unit.FromString(lsHeader)

                End If

                ' A header whose unit is not recognised is skipped and the search goes on to the
                ' next header.
                If loUnitID <> 0 Then

                    mColumns(aiColumn) = New ColumnInfo(liColumn, loUnitID)
                    Exit Sub

                End If

            End If

        Next

    End Sub

    Private Sub DetectColumns(ByVal asLine As String)

        ' Column indexes (base 0)
        ' ======================================================================
        ' Index		Data
        '   0			LatencyEvents
        '   1			Timestamp
        '   2			Northing (GPS)
        '   3			Easting (GPS)
        '   4			Velocity
        '   5			PositionQuality
        '   6			Frequency
        '   7			Amplitude
        '   8			EVIB
        '   9			Z Coordinate
        '  10			Jump
        '  11			Temperature
        '  12			Material
        '  13			Direction
        '  14			Compaction Mode
        ' ======================================================================

        mColumns = New ColumnInfo(19) {}

        Dim lsHeaders() As String
        ' Quotes are removed before splitting on commas, so any commas inside quoted header names
        ' would split them.
        lsHeaders = asLine.Replace("""", String.Empty).Split(","c)

        AddColumn(lsHeaders, "Timestamp", eColumn.Timestamp)
        AddColumn(lsHeaders, "Northing", eColumn.Northing)
        AddColumn(lsHeaders, "Easting", eColumn.Easting)
        AddColumn(lsHeaders, "EVIB", eColumn.ICMV)
        AddColumn(lsHeaders, "Elevation", eColumn.Elevation)
        AddColumn(lsHeaders, "Position quality", eColumn.PositionQuality)
        AddColumn(lsHeaders, "Amplitude", eColumn.Amplitude)
        AddColumn(lsHeaders, "Frequency", eColumn.Frequency)
        ' Exact or prefix match on "Speed" first; "Velocity" is tried only if no Speed column was
        ' found.
        AddColumn(lsHeaders, "Speed", eColumn.Speed)

        If mColumns(eColumn.Speed) Is Nothing Then
            AddColumn(lsHeaders, "Velocity", eColumn.Speed)
        End If

        ' Elevation, Jump and Direction get slots, but CompactionMode is not looked up; the
        ' compaction mode is derived from ICMV and Jump during import.
        AddColumn(lsHeaders, "Temperature", eColumn.Temperature)
        AddColumn(lsHeaders, "Direction", eColumn.Direction)
        AddColumn(lsHeaders, "Jump", eColumn.Jump)

    End Sub

    ''' <summary>
    ''' Parses a raw log. Rows with zero position quality are counted but not stored. Each stored
    ''' row fills every DataStorage list, except RollerDirection when the file has no Direction
    ''' column. The lists are then copied into a new DataFile, which is kept only if Process
    ''' succeeds.
    ''' </summary>
    Private Sub ImportRaw(ByVal aReader As StreamReader, ByVal aiStreamLength As Long, ByVal aoInitialization As FileInitialization, ByVal aResult As FileImportResult)

        Dim lsLine As String
        Dim lasFields() As String
        Dim loStorage As DataStorage
        Dim lbHasTemperature As Boolean
        Dim lsTemperature As String
        Dim loDataFile As DataFile = Nothing

        Dim lsValue As String
        Dim lsHeaders As String
        Dim loNumberFormatInfo As NumberFormatInfo
        Dim loDateFormatInfo As DateTimeFormatInfo
        Dim loSplitter As StringSplitter

        loDateFormatInfo = DateTimeFormatInfo.InvariantInfo
        loNumberFormatInfo = NumberFormatInfo.InvariantInfo

        ' The splitter writes into this fixed 20-slot array on every row, so lasFields always
        ' holds the fields of the current line.
        lasFields = New String(19) {}
        loSplitter = New StringSplitter(lasFields, ","c, """"c)

        Try

            ' Headers
            lsHeaders = ReadHeaders(aReader)

            ' First Data Row
            lsLine = aReader.ReadLine()
            ' The first data row's length is passed to CountRows to estimate the row count;
            ' DataStorage grows past that estimate if needed. With no data row, lsLine is Nothing
            ' and this line throws, which the Catch reports as InvalidFile.
            loStorage = New DataStorage(CountRows(aReader.BaseStream, aiStreamLength, lsLine.Length))

            Do

                loSplitter.SplitAndTrim(lsLine)

                ' Counts every data line read, including rows rejected for position quality.
                aResult.NumDataFound += 1

                ' Position quality, Timestamp, Northing, Easting, Speed, ICMV, Jump and
                ' Temperature columns are dereferenced without a Nothing check. If any is missing,
                ' the import throws and ends as InvalidFile.
                If (Int32.Parse(lasFields(mColumns(eColumn.PositionQuality).Index), loNumberFormatInfo) <> 0) Then

                    loStorage.Increment()

                    ' Record
                    loStorage.Timestamp.Add(DateTime.ParseExact(lasFields(mColumns(eColumn.Timestamp).Index), "yyyy-MM-dd HH:mm:ss.fff", loDateFormatInfo).Ticks)
                    loStorage.Northing.Add(Double.Parse(lasFields(mColumns(eColumn.Northing).Index), loNumberFormatInfo))
                    ' Strips the zone prefix measured by ReadHeaders before parsing the Easting
                    ' value.
                    loStorage.Easting.Add(Double.Parse(lasFields(mColumns(eColumn.Easting).Index).Substring(miZoneLength), loNumberFormatInfo))
                    loStorage.Speed.Add(Single.Parse(lasFields(mColumns(eColumn.Speed).Index), loNumberFormatInfo))

                    ' Direction is optional, so RollerDirection is either empty or exactly one
                    ' entry per stored row.
                    If mColumns(eColumn.Direction) IsNot Nothing Then

                        lsValue = lasFields(mColumns(eColumn.Direction).Index)

                        ' "1" is forward and "2" backward. Any other value is stored as unknown.
                        If String.Equals(lsValue, "1", StringComparison.Ordinal) Then
                            loStorage.RollerDirection.Add(eRollerDirection.Forward)
                        ElseIf String.Equals(lsValue, "2", StringComparison.Ordinal) Then
                            loStorage.RollerDirection.Add(eRollerDirection.Backward)
                        Else
                            loStorage.RollerDirection.Add(eRollerDirection.Unknown)
                        End If

                    End If

                    lsValue = lasFields(mColumns(eColumn.ICMV).Index)

                    ' A NaN ICMV or a nonzero Jump flag marks the row as not compacting, and ICMV,
                    ' amplitude and frequency become NaN together, so those three lists stay
                    ' aligned.
                    If String.Equals(lsValue, "NaN", StringComparison.OrdinalIgnoreCase) OrElse Int32.Parse(lasFields(mColumns(eColumn.Jump).Index), loNumberFormatInfo) <> 0 Then
                        loStorage.CompactionMode.Add(eCompactionMode.Off)
                        loStorage.ICMV.Add(Single.NaN)
                        loStorage.Amplitude.Add(Single.NaN)
                        loStorage.Frequency.Add(Single.NaN)
                    Else
                        loStorage.CompactionMode.Add(eCompactionMode.On)
                        loStorage.ICMV.Add(Single.Parse(lsValue, loNumberFormatInfo))
                        loStorage.Amplitude.Add(Single.Parse(lasFields(mColumns(eColumn.Amplitude).Index), loNumberFormatInfo))
                        loStorage.Frequency.Add(Single.Parse(lasFields(mColumns(eColumn.Frequency).Index), loNumberFormatInfo))
                    End If

                    lsTemperature = lasFields(mColumns(eColumn.Temperature).Index)

                    ' A NaN temperature is stored as NaN, so the list keeps one entry per row.
                    If String.Equals(lsTemperature, "NaN", StringComparison.OrdinalIgnoreCase) Then
                        loStorage.Temperature.Add(Single.NaN)
                    Else
                        loStorage.Temperature.Add(Single.Parse(lsTemperature, loNumberFormatInfo))
                        ' Surface temperature is written later only if at least one row had a real
                        ' reading.
                        If lbHasTemperature = False Then lbHasTemperature = True
                    End If

                End If

                ' EndOfStream is checked before reading, so the loop ends right after the last
                ' line has been processed.
                If aReader.EndOfStream Then
                    Exit Do
                End If

                lsLine = aReader.ReadLine()

            Loop

            ' Every stored row adds a timestamp, so zero timestamps means no row passed the
            ' position quality check.
            If loStorage.Timestamp.Count = 0 Then

                aResult.Result = eFileImportResult.NoData
                Exit Sub

            End If

            ' DataFile Creation
            ' ================================================================================================

            loDataFile = New DataFile(MappingPath)

            loDataFile.MachineCategory.SetValue(eMachineCategory.Compactor)
            loDataFile.CoverageType.SetValue(eCoverageType.RawData)

            ' ProcessCoordinates fills the DataFile's Easting and Northing from the parsed values
            ' using the import settings. If it fails, the file is reported as InvalidData.
            If ProcessCoordinates(loStorage.Easting, loStorage.Northing, loDataFile.Easting, loDataFile.Northing, aoInitialization, loDataFile) Then

                ' Each sample is treated as covering 0.2 seconds; the sample width is the drum
                ' width from the settings, in that setting's unit.
                loDataFile.SampleLength.SetValue(0.2F, eUnit.Second)
                loDataFile.SampleWidth.SetValue(aoInitialization.DrumWidth.GetValue(), aoInitialization.DrumWidth.NumericInfo.Unit.ID)

                loDataFile.OriginalHeaders.SetValue(lsHeaders)

                ' Populate arrays
                loDataFile.Timestamp.SetValues(loStorage.Timestamp.AsSegment())
                loDataFile.DataSourceAsSingle(eDataSource.BomagICMV).SetValues(loStorage.ICMV.AsSegment(), mColumns(eColumn.ICMV).Unit)
                loDataFile.Frequency.SetValues(loStorage.Frequency.AsSegment(), mColumns(eColumn.Frequency).Unit)
                loDataFile.Amplitude.SetValues(loStorage.Amplitude.AsSegment(), mColumns(eColumn.Amplitude).Unit)
                ' Sets up the Speed units before the values are assigned with the unit taken from
                ' the Speed header.
                loDataFile.Speed.NumericInfo.InitializeUnits(eUnit.MetersPerHour, eUnit.MetersPerHour, eUnit.MetersPerSecond)
                loDataFile.Speed.SetValues(loStorage.Speed.AsSegment(), mColumns(eColumn.Speed).Unit)
                loDataFile.CompactionMode.SetValues(loStorage.CompactionMode.AsSegment())

                If loStorage.RollerDirection.Count <> 0 Then
                    loDataFile.RollerDirection.SetValues(loStorage.RollerDirection.AsSegment())
                End If

                If lbHasTemperature Then
                    loDataFile.SurfaceTemperature.SetValues(loStorage.Temperature.AsSegment(), mColumns(eColumn.Temperature).Unit)
                End If

                Dim liNoneID As Integer

                'Design Name
                liNoneID = LookupTables.Item(eLookupTable.DesignName).Add(Norrilia.Languages.Strings.NoneItem)
                ' Every row gets the lookup ID of the shared "none" entry for design name and
                ' machine, one ID per timestamp.
                loDataFile.DesignName.SetValues(Arrays.Repeat(loDataFile.Timestamp.Length, liNoneID))

                liNoneID = LookupTables.Item(eLookupTable.Machine).Add(Norrilia.Languages.Strings.NoneItem)
                loDataFile.MachineID.SetValues(Arrays.Repeat(loDataFile.Timestamp.Length, liNoneID))

                ' On success the DataFile moves to aResult, and the local is cleared so the
                ' Finally block does not dispose it.
                If Process(loDataFile) Then

                    aResult.File = loDataFile
                    aResult.Result = eFileImportResult.Success
                    aResult.NumImported = loDataFile.Timestamp.Length

                    loDataFile = Nothing

                Else
                    aResult.Result = eFileImportResult.InvalidData
                End If

            Else
                aResult.Result = eFileImportResult.InvalidData
            End If

        Catch lex As Exception
            aResult.Result = eFileImportResult.InvalidFile
            aResult.Exception = lex
        Finally
            ' Disposes the DataFile on every failure path after it was created.
            If loDataFile IsNot Nothing Then loDataFile.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Same row parsing as ImportRaw, but the coverage type is set from aiCoverage, which
    ''' ImportData passes as the minor type 2. Process then runs its machine-specific and drum-edge
    ''' steps only if that value equals RawData.
    ''' </summary>
    Private Sub ReadGriddedData(ByVal aReader As StreamReader, ByVal aiStreamLength As Long, ByVal aoInitialization As FileInitialization, ByVal aResult As FileImportResult, ByVal aiCoverage As Integer)

        Dim lsLine As String
        Dim lasFields() As String
        Dim loStorage As DataStorage
        Dim lbHasTemperature As Boolean
        Dim lsTemperature As String
        Dim loDataFile As DataFile = Nothing

        Dim lsValue As String
        Dim lsHeaders As String
        Dim loNumberFormatInfo As NumberFormatInfo
        Dim loDateFormatInfo As DateTimeFormatInfo
        Dim loSplitter As StringSplitter

        loDateFormatInfo = DateTimeFormatInfo.InvariantInfo
        loNumberFormatInfo = NumberFormatInfo.InvariantInfo

        lasFields = New String(19) {}
        loSplitter = New StringSplitter(lasFields, ","c, """"c)

        Try

            ' Headers
            lsHeaders = ReadHeaders(aReader)

            ' First Data Row
            lsLine = aReader.ReadLine()
            ' The row estimate comes from the first data row's length, as in ImportRaw. A file
            ' with no data row throws here and is reported as InvalidFile.
            loStorage = New DataStorage(CountRows(aReader.BaseStream, aiStreamLength, lsLine.Length))

            Do

                loSplitter.SplitAndTrim(lsLine)

                aResult.NumDataFound += 1

                ' Rows with zero position quality are counted in NumDataFound but not stored.
                If (Int32.Parse(lasFields(mColumns(eColumn.PositionQuality).Index), loNumberFormatInfo) <> 0) Then

                    loStorage.Increment()

                    ' Record
                    loStorage.Timestamp.Add(DateTime.ParseExact(lasFields(mColumns(eColumn.Timestamp).Index), "yyyy-MM-dd HH:mm:ss.fff", loDateFormatInfo).Ticks)
                    loStorage.Northing.Add(Double.Parse(lasFields(mColumns(eColumn.Northing).Index), loNumberFormatInfo))
                    ' Removes the zone prefix measured by ReadHeaders before parsing.
                    loStorage.Easting.Add(Double.Parse(lasFields(mColumns(eColumn.Easting).Index).Substring(miZoneLength), loNumberFormatInfo))
                    loStorage.Speed.Add(Single.Parse(lasFields(mColumns(eColumn.Speed).Index), loNumberFormatInfo))

                    If mColumns(eColumn.Direction) IsNot Nothing Then

                        lsValue = lasFields(mColumns(eColumn.Direction).Index)

                        If String.Equals(lsValue, "1", StringComparison.Ordinal) Then
                            loStorage.RollerDirection.Add(eRollerDirection.Forward)
                        ElseIf String.Equals(lsValue, "2", StringComparison.Ordinal) Then
                            loStorage.RollerDirection.Add(eRollerDirection.Backward)
                        Else
                            loStorage.RollerDirection.Add(eRollerDirection.Unknown)
                        End If

                    End If

                    lsValue = lasFields(mColumns(eColumn.ICMV).Index)

                    ' A NaN ICMV or a nonzero Jump flag turns compaction off and stores NaN for
                    ' ICMV, amplitude and frequency.
                    If String.Equals(lsValue, "NaN", StringComparison.OrdinalIgnoreCase) OrElse Int32.Parse(lasFields(mColumns(eColumn.Jump).Index), loNumberFormatInfo) <> 0 Then
                        loStorage.CompactionMode.Add(eCompactionMode.Off)
                        loStorage.ICMV.Add(Single.NaN)
                        loStorage.Amplitude.Add(Single.NaN)
                        loStorage.Frequency.Add(Single.NaN)
                    Else
                        loStorage.CompactionMode.Add(eCompactionMode.On)
                        loStorage.ICMV.Add(Single.Parse(lsValue, loNumberFormatInfo))
                        loStorage.Amplitude.Add(Single.Parse(lasFields(mColumns(eColumn.Amplitude).Index), loNumberFormatInfo))
                        loStorage.Frequency.Add(Single.Parse(lasFields(mColumns(eColumn.Frequency).Index), loNumberFormatInfo))
                    End If

                    lsTemperature = lasFields(mColumns(eColumn.Temperature).Index)

                    If String.Equals(lsTemperature, "NaN", StringComparison.OrdinalIgnoreCase) Then
                        loStorage.Temperature.Add(Single.NaN)
                    Else
                        loStorage.Temperature.Add(Single.Parse(lsTemperature, loNumberFormatInfo))
                        ' Surface temperature is written only if some row had a real reading.
                        If lbHasTemperature = False Then lbHasTemperature = True
                    End If

                End If

                If aReader.EndOfStream Then
                    Exit Do
                End If

                lsLine = aReader.ReadLine()

            Loop

            ' No stored timestamps means every row failed the position quality check.
            If loStorage.Timestamp.Count = 0 Then

                aResult.Result = eFileImportResult.NoData
                Exit Sub

            End If

            ' DataFile Creation
            ' ================================================================================================

            ' Recall, these external recording systems did not have continuous recordings for the same vibration
            ' frequency, which is required for gridded data to be useful.

            loDataFile = New DataFile(MappingPath)

            loDataFile.MachineCategory.SetValue(eMachineCategory.Compactor)
            loDataFile.CoverageType.SetValue(aiCoverage)

            ' Coordinate conversion must succeed before any other values are copied; otherwise the
            ' result is InvalidData.
            If ProcessCoordinates(loStorage.Easting, loStorage.Northing, loDataFile.Easting, loDataFile.Northing, aoInitialization, loDataFile) Then

                loDataFile.SampleLength.SetValue(0.2F, eUnit.Second)
                loDataFile.SampleWidth.SetValue(aoInitialization.DrumWidth.GetValue(), aoInitialization.DrumWidth.NumericInfo.Unit.ID)
                loDataFile.OriginalHeaders.SetValue(lsHeaders)

                ' Populate arrays
                loDataFile.Timestamp.SetValues(loStorage.Timestamp.AsSegment())
                ' Values keep the units read from their headers, so a missing ICMV, Frequency or
                ' Amplitude column throws here.
                loDataFile.DataSourceAsSingle(eDataSource.BomagICMV).SetValues(loStorage.ICMV.AsSegment(), mColumns(eColumn.ICMV).Unit)
                loDataFile.Frequency.SetValues(loStorage.Frequency.AsSegment(), mColumns(eColumn.Frequency).Unit)
                loDataFile.Amplitude.SetValues(loStorage.Amplitude.AsSegment(), mColumns(eColumn.Amplitude).Unit)
                loDataFile.Speed.NumericInfo.InitializeUnits(eUnit.MetersPerHour, eUnit.MetersPerHour, eUnit.MetersPerSecond)
                loDataFile.Speed.SetValues(loStorage.Speed.AsSegment(), mColumns(eColumn.Speed).Unit)
                loDataFile.CompactionMode.SetValues(loStorage.CompactionMode.AsSegment())

                If loStorage.RollerDirection.Count <> 0 Then
                    loDataFile.RollerDirection.SetValues(loStorage.RollerDirection.AsSegment())
                End If

                If lbHasTemperature Then
                    loDataFile.SurfaceTemperature.SetValues(loStorage.Temperature.AsSegment(), mColumns(eColumn.Temperature).Unit)
                End If

                Dim liNoneID As Integer

                'Design Name
                liNoneID = LookupTables.Item(eLookupTable.DesignName).Add(Norrilia.Languages.Strings.NoneItem)
                ' Design name and machine ID are filled with the "none" lookup entry for every
                ' row.
                loDataFile.DesignName.SetValues(Arrays.Repeat(loDataFile.Timestamp.Length, liNoneID))

                liNoneID = LookupTables.Item(eLookupTable.Machine).Add(Norrilia.Languages.Strings.NoneItem)
                loDataFile.MachineID.SetValues(Arrays.Repeat(loDataFile.Timestamp.Length, liNoneID))

                If Process(loDataFile) Then

                    aResult.Result = eFileImportResult.Success
                    aResult.NumImported = loDataFile.Timestamp.Length
                    ' Ownership of the DataFile moves to aResult; clearing the local keeps the
                    ' Finally block from disposing it.
                    aResult.File = loDataFile

                    loDataFile = Nothing

                Else
                    aResult.Result = eFileImportResult.InvalidData
                End If

            Else
                aResult.Result = eFileImportResult.InvalidData
            End If

        Catch lex As Exception
            aResult.Result = eFileImportResult.InvalidFile
            aResult.Exception = lex
        Finally
            ' Disposes the DataFile whenever it was created but not handed to aResult.
            If loDataFile IsNot Nothing Then loDataFile.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Reads the preamble up to and including the first line that contains "Timestamp". Each
    ''' non-empty line is stored with its quotes removed, and the zone prefix length is recorded
    ''' along the way. The reader is left at the first data row.
    ''' </summary>
    Private Function ReadHeaders(ByVal aoReader As StreamReader) As String

        Dim lsLine As String
        Dim loBuilder As New StringBuilder()

        ' Reset per file, so a file without a "Zone:" line strips nothing from Easting values.
        miZoneLength = 0

        Do

            lsLine = aoReader.ReadLine()

            If Not String.IsNullOrEmpty(lsLine) Then
                lsLine = lsLine.Replace("""", String.Empty)
                loBuilder.AppendLine(lsLine)
                If (lsLine.Contains("Timestamp")) Then
                    Exit Do
                ElseIf lsLine.StartsWith("Zone:", StringComparison.Ordinal) Then
                    ' Only the length of the zone text is kept; "Zone: 32" gives 2.
                    miZoneLength = lsLine.Substring(lsLine.IndexOf(":", StringComparison.Ordinal) + 1).Trim().Length
                End If
            End If

        Loop While Not aoReader.EndOfStream

        ' Builds mColumns from the last line read, which is the Timestamp header line when one
        ' exists; otherwise it is the final line of the file.
        DetectColumns(lsLine)

        ' The collected preamble, one line per header row, is stored later as the DataFile's
        ' original headers.
        Return loBuilder.ToString()

    End Function
End Class
