Imports System.IO
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.GeoFramework
Imports LORDATIX.Units
Imports TaggedDataStorage

''' <summary>
''' Reads tagged-data (.TDS) files in the layout of TaggedDataStorage:
''' [file-headers] ("file-signature" = "TaggedDataFormat", "file-version", and header blocks such as
''' "machine-name", "design-name", "epsg"), [lookup-tables], [data-headers] declaring the log columns
''' shared by all sources (a block without payload declares a column), one [data-source] section per
''' sensor or measurement (scalars such as "measurement-name", "index", offsets, thresholds, and its
''' own columns), then [log-data]: value blocks (column ID, value) whose type is the column's; a row
''' ends where a column ID comes again.
''' Shared columns: timestamp, latitude + longitude (degrees) or easting + northing, speed, direction
''' (1 forward, 2 reverse, 3 stationary), compaction-mode (1 static, 2 vibratory, 3 oscillation),
''' frequency, amplitude, temperature. A measurement column is named after its source's
''' "measurement-name" (an ICMV name such as "CCV"); a sensor bar has one source per sensor with
''' "index", "offset-perpendicular" and a column "temperature#index".
''' </summary>
Public NotInheritable Class TaggedDataReader
    Inherits DataFileReaderBase

    ''' <summary>
    ''' Must equal the "file-signature" header scalar, or ReadFile rejects the file by returning
    ''' Nothing after reading it.
    ''' </summary>
    Private Const csSignature As String = "TaggedDataFormat"

    ''' <summary>
    ''' Both raw version numbers are set to 1 here and not changed anywhere in this class.
    ''' </summary>
    Public Sub New(aoLookupTables As LookupTables, aMappingPath As String)
        MyBase.New(aoLookupTables, aMappingPath)
        RawVersion = 1
        RawProcessorVersion = 1
    End Sub

    ''' <summary>
    ''' Classifies every source as tagged raw data without opening it, so the stream is never read
    ''' here.
    ''' </summary>
    Public Overrides Sub DetermineFileType(aFileSourceManager As FileSourceManager, aFileSource As FileSource)
        If aFileSource Is Nothing Then Throw New ArgumentNullException(NameOf(aFileSource))
        aFileSource.MajorTypeID = CInt(DataFileType.TaggedData)
        aFileSource.MinorTypeID = eCoverageType.RawData
    End Sub

    ''' <summary>
    ''' Stored settings from ReadImportSettings win, and the file is read only when none exist. The
    ''' spatial reference is then chosen from the file's content.
    ''' </summary>
    Public Overrides Function CreateImportSettings(aFileSourceManager As FileSourceManager, aFileSource As FileSource) As FileInitialization
        If aFileSourceManager Is Nothing Then Throw New ArgumentNullException(NameOf(aFileSourceManager))
        If aFileSource Is Nothing Then Throw New ArgumentNullException(NameOf(aFileSource))
        Dim oResult As FileInitialization = ReadImportSettings(aFileSource)
        If oResult Is Nothing Then
            oResult = New FileInitialization
            Dim oHeaders As ImportedDataSource = Nothing
            Dim oData As ImportedData = Nothing
            ' Passing Nothing gives the default CancellationToken, so this retrieval cannot be
            ' canceled. If retrieval fails, oData and oHeaders stay Nothing, neither branch below
            ' applies, and the settings keep their defaults.
            If aFileSourceManager.RetrieveData(aFileSource, False, Nothing).Result = eFileSourceResult.Success Then
                oData = ReadFile(aFileSource, oHeaders)
            End If
            ' The null-conditional covers failed retrieval. ReadFile fills oHeaders even when it
            ' returns Nothing for a bad signature, so an "epsg" header can still be found for a
            ' file whose data was rejected.
            Dim oEpsg As ImportedDataBlockScalar = oHeaders?("epsg")
            ' Geographic positions take precedence. A file with both a "latitude" column and an
            ' "epsg" header gets GRS80, and the EPSG code is ignored.
            If oData IsNot Nothing AndAlso oData.GatherArrayData("latitude") IsNot Nothing Then
                ' Positions in degrees; the UTM zone is chosen from the data when importing.
                oResult.PrimarySRS = KnownSpatialReferences.GRS80
            ElseIf oEpsg IsNot Nothing Then
                oResult.DistanceUnit = eUnit.Meter
                ' ReadValue gives every numeric type as ValueDouble, so an integer code n arrives
                ' as n.0, and CInt turns it back into n.
                oResult.PrimarySRS = KnownSpatialReferences.Find("EPSG", CInt(oEpsg.ValueDouble))
            End If
        End If
        Return oResult
    End Function

    ''' <summary>
    ''' Runs retrieve, parse, cancellation check, build, then AddDataToFile. Each failure maps to
    ''' its own eFileImportResult, and only Success hands a file to the caller.
    ''' </summary>
    Public Overrides Sub ImportData(aFileSourceManager As FileSourceManager, aFileSource As FileSource, aoParameters As FileInitialization,
                                    aoResult As FileImportResult, aoCancelToken As Threading.CancellationToken)
        If aFileSourceManager Is Nothing Then Throw New ArgumentNullException(NameOf(aFileSourceManager))
        If aFileSource Is Nothing Then Throw New ArgumentNullException(NameOf(aFileSource))
        If aoParameters Is Nothing Then Throw New ArgumentNullException(NameOf(aoParameters))
        If aoResult Is Nothing Then Throw New ArgumentNullException(NameOf(aoResult))

        ' Nothing has been parsed yet, so a failed retrieval is reported as ReadError rather than
        ' InvalidFile.
        If aFileSourceManager.RetrieveData(aFileSource, False, aoCancelToken).Result <> eFileSourceResult.Success Then
            aoResult.Result = eFileImportResult.ReadError
            Return
        End If
        Dim oFile As DataFile = Nothing
        Try
            Dim oHeaders As ImportedDataSource = Nothing
            Dim oData As ImportedData = ReadFile(aFileSource, oHeaders)
            ' Nothing means the signature was missing or wrong. Parse errors such as an undeclared
            ' log column instead throw InvalidDataException and end up as Failed with the
            ' exception attached.
            If oData Is Nothing Then
                aoResult.Result = eFileImportResult.InvalidFile
                Return
            End If
            ' Apart from RetrieveData, this is the only cancellation check. Parsing runs to
            ' completion, and AddDataToFile cannot be interrupted.
            aoCancelToken.ThrowIfCancellationRequested()
            ' The mapping path handed to the base constructor is used for the new file.
            oFile = New DataFile(MappingPath)
            aoResult.Result = AddDataToFile(oData, oHeaders, aoParameters, oFile, aoResult)
            ' Ownership passes to aoResult only on Success. Clearing oFile keeps the Finally block
            ' from disposing the file that was handed out, while every other result or exception
            ' disposes the partial file.
            If aoResult.Result = eFileImportResult.Success Then
                aoResult.File = oFile
                oFile = Nothing
            End If
        Catch ex As OperationCanceledException
            aoResult.Result = eFileImportResult.Canceled
        Catch ex As Exception
            aoResult.Result = eFileImportResult.Failed
            aoResult.Exception = ex
        Finally
            oFile?.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the whole file. Returns Nothing when the signature is missing.
    ''' </summary>
    Private Shared Function ReadFile(aFileSource As FileSource, ByRef aoHeaders As ImportedDataSource) As ImportedData
        ' aoHeaders is assigned before anything is read, so the caller receives the header blocks
        ' even when the signature check below returns Nothing.
        Dim oData As New ImportedData
        aoHeaders = New ImportedDataSource
        Using oMemory As New MemoryStream
            ' Copied so that archive streams can be measured and skipped in.
            Using oStream As Stream = aFileSource.OpenStream()
                ' The whole file is held in memory, so memory use grows with file size. The loop
                ' below relies on Position and Length of this copy.
                oStream.CopyTo(oMemory)
            End Using
            oMemory.Position = 0
            Using oReader As New Reader(oMemory, True)
                ' Blocks that appear before any section marker go to the headers.
                Dim oTarget As ImportedDataSource = aoHeaders
                Dim iSection As SectionId = SectionId.None
                ' Ends at the end of the stream, or once the log data has been read.
                While oMemory.Position < oMemory.Length
                    ' The section marker for [log-data] is consumed in the previous pass.
                    ' Everything after it is rows, not block information, and ReadLogData reads it
                    ' to the end.
                    If iSection = SectionId.LogData Then
                        ReadLogData(oReader, oData)
                        Exit While
                    End If
                    Dim oInfo As TdsReadInfo = oReader.ReadInformation()
                    ' An information record that is not a data block marks a section.
                    ' [data-headers] and each [data-source] get a fresh ImportedDataSource in
                    ' DataSources, so the shared columns sit in the first entry. [file-headers],
                    ' [lookup-tables] and any other section write into aoHeaders.
                    If oInfo.PositionID <> PositionID.DataBlock Then
                        iSection = oInfo.SectionId
                        If iSection = SectionId.DataHeaders OrElse iSection = SectionId.DataSource Then
                            oTarget = New ImportedDataSource
                            oData.DataSources.Add(oTarget)
                        ElseIf iSection <> SectionId.LogData Then
                            oTarget = aoHeaders
                        End If
                    Else
                        ' ReadBlock returns Nothing for payload types it skips, and those blocks
                        ' are dropped here.
                        Dim oBlock As ImportedDataBlock = ReadBlock(oReader, oInfo)
                        If oBlock IsNot Nothing Then
                            oTarget.Add(oBlock)
                            ' An empty array built from a block without payload is a column
                            ' declaration. It is indexed by BlockID so that ReadLogData can
                            ' resolve each value's column ID to this same object, and log values
                            ' are appended to it.
                            If oInfo.DataByteLength = 0 AndAlso TypeOf oBlock Is ImportedDataBlockArray Then
                                oData.DataBlockArrays(oInfo.BlockID) = DirectCast(oBlock, ImportedDataBlockArray)
                            End If
                        End If
                    End If
                End While
            End Using
        End Using
        ' The signature is checked only after the whole stream has been read, so a foreign file is
        ' fully parsed, and may throw, before being rejected.
        Dim oSignature As ImportedDataBlockScalar = aoHeaders("file-signature")
        If oSignature Is Nothing OrElse oSignature.ValueString <> csSignature Then Return Nothing
        Return oData
    End Function

    ''' <summary>
    ''' Reads the payload of one block. A block without payload and of a single-value type declares a
    ''' log column and becomes an empty array. Payloads of other types are skipped.
    ''' </summary>
    Private Shared Function ReadBlock(aoReader As Reader, aoInfo As TdsReadInfo) As ImportedDataBlock
        ' A declaration carries no bytes: for example, a Double "speed" block of length 0 becomes
        ' an empty array for the log rows to fill. A zero-length string is excluded and falls
        ' through to be read as a string scalar.
        If aoInfo.DataByteLength = 0 AndAlso Not aoInfo.IsArray AndAlso aoInfo.DataTypeID <> TdsDataTypeID.TdsString Then
            Return New ImportedDataBlockArray(aoInfo)
        End If
        ' Element types are taken as the array type's ID minus one, so this depends on
        ' TdsDataTypeID numbering each array type right after its element type. Elements of a type
        ' ReadValue does not handle make it throw.
        If aoInfo.IsArray AndAlso aoInfo.DataTypeID <> TdsDataTypeID.TdsStringArray Then
            Dim oArray As New ImportedDataBlockArray(aoInfo)
            Dim oElement As New TdsReadInfo With {.DataTypeID = CType(aoInfo.DataTypeID - 1, TdsDataTypeID)}
            ' ArrayLength 0 runs no iterations and yields an empty array.
            For I As Integer = 0 To aoInfo.ArrayLength - 1
                AddValue(oArray, ReadValue(aoReader, oElement.DataTypeID))
            Next
            Return oArray
        End If
        ' Only single-value types become scalars. String arrays and every other type are skipped
        ' by their byte length, keeping the stream aligned for the next block.
        Select Case aoInfo.DataTypeID
            Case TdsDataTypeID.TdsByte, TdsDataTypeID.TdsBoolean, TdsDataTypeID.TdsInt16, TdsDataTypeID.TdsInt32,
                 TdsDataTypeID.TdsInt64, TdsDataTypeID.TdsSingle, TdsDataTypeID.TdsDouble, TdsDataTypeID.TdsString,
                 TdsDataTypeID.TdsTimestamp
                Dim oScalar As New ImportedDataBlockScalar(aoInfo)
                If aoInfo.DataTypeID = TdsDataTypeID.TdsString Then
                    oScalar.ValueString = aoReader.ReadDataString()
                Else
                    Dim oValue As ImportedDataValue = ReadValue(aoReader, aoInfo.DataTypeID)
                    oScalar.ValueByte = oValue.ValueByte
                    oScalar.ValueInt64 = oValue.ValueInt64
                    oScalar.ValueDateTime = oValue.ValueDateTime
                    oScalar.ValueDouble = oValue.ValueDouble
                    ' Timestamps never set ValueDouble, so their ValueSingle is 0. CSng keeps
                    ' about seven significant digits, so large integers lose precision here,
                    ' though ValueInt64 and ValueDouble keep them.
                    oScalar.ValueSingle.SetValue(CSng(oValue.ValueDouble), ToUnit(aoInfo.UnitID))
                End If
                Return oScalar
            Case Else
                aoReader.SkipData(aoInfo.DataByteLength)
                Return Nothing
        End Select
    End Function

    ''' <summary>Reads one value; every numeric type is also given as ValueDouble.</summary>
    Private Shared Function ReadValue(aoReader As Reader, aiType As TdsDataTypeID) As ImportedDataValue
        ' Int16 and Int32 both land in ValueInt32, Byte and Boolean land in ValueByte, and a
        ' timestamp fills ValueDateTime and ValueInt64 but leaves ValueDouble at 0. Any other type
        ' throws InvalidDataException.
        Dim oValue As New ImportedDataValue With {.DataTypeID = aiType}
        Select Case aiType
            Case TdsDataTypeID.TdsByte, TdsDataTypeID.TdsBoolean
                oValue.ValueByte = aoReader.ReadByte()
                oValue.ValueDouble = oValue.ValueByte
            Case TdsDataTypeID.TdsInt16
                oValue.ValueInt32 = aoReader.ReadInt16()
                oValue.ValueDouble = oValue.ValueInt32
            Case TdsDataTypeID.TdsInt32
                oValue.ValueInt32 = aoReader.ReadInt32()
                oValue.ValueDouble = oValue.ValueInt32
            Case TdsDataTypeID.TdsInt64
                oValue.ValueInt64 = aoReader.ReadInt64()
                oValue.ValueDouble = oValue.ValueInt64
            Case TdsDataTypeID.TdsSingle
                oValue.ValueSingle = aoReader.ReadSingle()
                oValue.ValueDouble = oValue.ValueSingle
            Case TdsDataTypeID.TdsDouble
                oValue.ValueDouble = aoReader.ReadDouble()
            Case TdsDataTypeID.TdsTimestamp
                ' The offset is normalized away, so 12:00 at +02:00 is stored as 10:00 UTC. Its
                ' Ticks are what timestamp columns hold.
                oValue.ValueDateTime = aoReader.ReadDateTimeOffset().UtcDateTime
                oValue.ValueInt64 = oValue.ValueDateTime.Ticks
            Case Else
                Throw New InvalidDataException("Unsupported log value type " & aiType.ToString())
        End Select
        Return oValue
    End Function

    ''' <summary>
    ''' Int16 shares ValuesInt32 with Int32, and timestamps share ValuesInt64 with Int64 as UTC
    ''' ticks. Types not listed add nothing, but ReadValue has already thrown for them.
    ''' </summary>
    Private Shared Sub AddValue(aoArray As ImportedDataBlockArray, aoValue As ImportedDataValue)
        Select Case aoValue.DataTypeID
            Case TdsDataTypeID.TdsByte, TdsDataTypeID.TdsBoolean : aoArray.ValuesByte.Add(aoValue.ValueByte)
            Case TdsDataTypeID.TdsInt16, TdsDataTypeID.TdsInt32 : aoArray.ValuesInt32.Add(aoValue.ValueInt32)
            Case TdsDataTypeID.TdsInt64, TdsDataTypeID.TdsTimestamp : aoArray.ValuesInt64.Add(aoValue.ValueInt64)
            Case TdsDataTypeID.TdsSingle : aoArray.ValuesSingle.Add(aoValue.ValueSingle)
            Case TdsDataTypeID.TdsDouble : aoArray.ValuesDouble.Add(aoValue.ValueDouble)
        End Select
    End Sub

    ''' <summary>Reads the log rows up to the end of the stream.</summary>
    Private Shared Sub ReadLogData(aoReader As Reader, aoData As ImportedData)
        ' Holds the row being built, keyed by column ID. A row ends at the first repeated ID: the
        ' sequence 1,2,3,1,2,3 gives two full rows, while 1,2,1 gives the rows {1,2} and {1}.
        ' Columns a row lacks are simply absent from it.
        Dim oRow As New Dictionary(Of Short, ImportedDataValue)
        Dim oStream As Stream = aoReader.BaseStream
        While oStream.Position < oStream.Length
            Dim iID As Short = aoReader.ReadInt16()
            Dim oColumn As ImportedDataBlockArray = Nothing
            ' Every log value must belong to a column declared by a zero-length block earlier in
            ' the file.
            If Not aoData.DataBlockArrays.TryGetValue(iID, oColumn) Then
                Throw New InvalidDataException("Undeclared log column " & iID.ToString(Globalization.CultureInfo.InvariantCulture))
            End If
            ' The repeated ID starts the next row, so the finished row is passed on before the new
            ' value is added.
            If oRow.ContainsKey(iID) Then
                aoData.AddValues(oRow)
                oRow.Clear()
            End If
            Dim oValue As ImportedDataValue = ReadValue(aoReader, oColumn.Info.DataTypeID)
            ' The value already sits in ValueInt32, and relabelling it as Int32 lets it be handled
            ' like the Int32 values, as AddValue does.
            If oValue.DataTypeID = TdsDataTypeID.TdsInt16 Then oValue.DataTypeID = TdsDataTypeID.TdsInt32
            oRow.Add(iID, oValue)
        End While
        ' The last row is never followed by a repeated ID, so it is flushed here. Empty log data
        ' adds nothing.
        If oRow.Count > 0 Then aoData.AddValues(oRow)
    End Sub

    ''' <summary>Values of a column as Single, whatever its stored type.</summary>
    Private Shared Function AsSingles(aoArray As ImportedDataBlockArray) As Single()
        ' Picks the first non-empty list in the order Single, Double, Int32, Byte. A column held
        ' only in ValuesInt64 falls through to ValuesByte and yields an empty array, as does a
        ' column with no values.
        If aoArray.ValuesSingle.Count > 0 Then Return aoArray.ValuesSingle.AsSegment().ToArray()
        If aoArray.ValuesDouble.Count > 0 Then Return aoArray.ValuesDouble.Select(Function(v) CSng(v)).ToArray()
        If aoArray.ValuesInt32.Count > 0 Then Return aoArray.ValuesInt32.Select(Function(v) CSng(v)).ToArray()
        Return aoArray.ValuesByte.Select(Function(v) CSng(v)).ToArray()
    End Function

    Private Shared Function AsDoubles(aoArray As ImportedDataBlockArray) As FixedList(Of Double)
        ' A Double column is returned as the same list, not a copy. Any other type passes through
        ' Single, so the Int32 value 16777217 becomes 16777216.0.
        If aoArray.ValuesDouble.Count > 0 Then Return aoArray.ValuesDouble
        Return New FixedList(Of Double)(AsSingles(aoArray).Select(Function(v) CDbl(v)))
    End Function

    Private Function AddDataToFile(aoData As ImportedData, aoHeaders As ImportedDataSource, aoInit As FileInitialization,
                                   aoFile As DataFile, aoResult As FileImportResult) As eFileImportResult
        ' The number of timestamps sets the record count. Other columns are not checked against
        ' it.
        Dim oTime As ImportedDataBlockArray = aoData.GatherArrayData("timestamp")
        If oTime Is Nothing OrElse oTime.ValuesInt64.Count = 0 Then Return eFileImportResult.NoData
        Dim iRecords As Integer = oTime.ValuesInt64.Count

        ' Easting and northing are used only when either longitude or latitude is missing. If
        ' neither pair is complete, the import stops with InvalidData.
        Dim oX As ImportedDataBlockArray = aoData.GatherArrayData("longitude")
        Dim oY As ImportedDataBlockArray = aoData.GatherArrayData("latitude")
        If oX Is Nothing OrElse oY Is Nothing Then
            oX = aoData.GatherArrayData("easting")
            oY = aoData.GatherArrayData("northing")
        End If
        If oX Is Nothing OrElse oY Is Nothing Then Return eFileImportResult.InvalidData

        ' A sensor bar gives one row per record and sensor, sensor by sensor.
        Dim oSensors As New List(Of ImportedDataSource)
        Dim oSensorBlocks As New List(Of ImportedDataBlockArray)
        ' Collects every "temperature" column together with its source. At least one sensor is
        ' counted, so an import without temperature still gets one point per record, and more than
        ' one column means a sensor bar.
        aoData.GatherArrayData("temperature", oSensors, oSensorBlocks)
        Dim iSensors As Integer = Math.Max(1, oSensorBlocks.Count)
        Dim bBar As Boolean = oSensorBlocks.Count > 1
        ' Found counts as imported does: one point per record and sensor.
        aoResult.NumDataFound = iRecords * iSensors

        With aoFile
            .Name.SetValue(If(aoHeaders("machine-name")?.ValueString, String.Empty))
            .MachineCategory.SetValue(If(bBar, eMachineCategory.PavingThermalProfiler, eMachineCategory.Compactor))
            .CoverageType.SetValue(eCoverageType.Linear)
            ' Missing names go into the lookup tables as NoneItem, while the file's Name gets an
            ' empty string instead.
            Dim iMachine As Integer = LookupTables(eLookupTable.Machine).Add(If(aoHeaders("machine-name")?.ValueString, Norrilia.Languages.Strings.NoneItem))
            Dim iDesign As Integer = LookupTables(eLookupTable.DesignName).Add(If(aoHeaders("design-name")?.ValueString, Norrilia.Languages.Strings.NoneItem))
            Dim oWidth As ImportedDataBlockScalar = aoHeaders("sample-width")
            ' The stored width is converted from the unit its block declared to meters.
            If oWidth IsNot Nothing Then .SampleWidth.SetValue(oWidth.ValueSingle.GetValue(eUnit.Meter), eUnit.Meter)

            Dim aTicks() As Long = oTime.ValuesInt64.AsSegment().ToArray()
            If bBar Then
                ' Rows are laid out sensor by sensor, with index S * iRecords + R. With 3 records
                ' and 2 sensors, row 4 is sensor 1 at record 1 and carries aTicks(1). A sensor
                ' with fewer values than records is padded with NaN, and CByte throws from the
                ' 257th sensor on.
                Dim aRowTicks(iRecords * iSensors - 1) As Long
                Dim aSensor(aRowTicks.Length - 1) As Byte
                Dim aOriginal(aRowTicks.Length - 1) As Integer
                Dim aTemperature(aRowTicks.Length - 1) As Single
                For S As Integer = 0 To iSensors - 1
                    Dim aValues() As Single = AsSingles(oSensorBlocks(S))
                    For R As Integer = 0 To iRecords - 1
                        Dim I As Integer = S * iRecords + R
                        aRowTicks(I) = aTicks(R)
                        aSensor(I) = CByte(S)
                        aOriginal(I) = R
                        aTemperature(I) = If(R < aValues.Length, aValues(R), Single.NaN)
                    Next
                Next
                .Timestamp.SetValues(aRowTicks)
                .SensorIndex.SetValues(aSensor)
                .OriginalIndex.SetValues(aOriginal)
                .MaxSensorCount.SetValue(iSensors)
                ' Every sensor's temperature is read in the unit of the first sensor's column.
                .SurfaceTemperature.SetValues(aTemperature, ToUnit(oSensorBlocks(0).Info.UnitID))
                ' Only iRecords coordinates are passed, one per record rather than per sensor row,
                ' into the recorded columns. Per-row positions come from CreateSensorPositions
                ' after Process.
                If Not ProcessCoordinates(AsDoubles(oX), AsDoubles(oY), .RecordedEasting, .RecordedNorthing, aoInit, aoFile) Then
                    Return eFileImportResult.CoordinateProcessingFailed
                End If
            Else
                .Timestamp.SetValues(aTicks)
                ' A single temperature column is treated as one machine's surface temperature, one
                ' value per record.
                If oSensorBlocks.Count = 1 Then .SurfaceTemperature.SetValues(AsSingles(oSensorBlocks(0)), ToUnit(oSensorBlocks(0).Info.UnitID))
                If Not ProcessCoordinates(AsDoubles(oX), AsDoubles(oY), .Easting, .Northing, aoInit, aoFile) Then
                    Return eFileImportResult.CoordinateProcessingFailed
                End If
                ' The unit set is prepared first. SetColumn then states the column's own unit,
                ' which is None when its code is not mapped.
                .Speed.NumericInfo.InitializeUnits(eUnit.MetersPerHour, eUnit.MetersPerHour, eUnit.KilometerPerHour)
                SetColumn(aoData, "speed", .Speed)
                SetColumn(aoData, "frequency", .Frequency)
                SetColumn(aoData, "amplitude", .Amplitude)
                Dim oDirection As ImportedDataBlockArray = aoData.GatherArrayData("direction")
                ' TDS directions 1/2/3 are forward/reverse/stationary, the same numbers as eRollerDirection.
                If oDirection IsNot Nothing Then .RollerDirection.SetValues(oDirection.ValuesByte.AsSegment())
                Dim oMode As ImportedDataBlockArray = aoData.GatherArrayData("compaction-mode")
                If oMode IsNot Nothing Then
                    ' Codes other than 1, 2 and 3 become eCompactionMode.Unknown.
                    .CompactionMode.SetValues(oMode.ValuesByte.Select(Function(v) CByte(ToCompactionMode(v))).ToArray())
                End If
                ' Each source names its measurement; its column carries the same name.
                For Each oSource As ImportedDataSource In aoData.DataSources
                    Dim oName As ImportedDataBlockScalar = oSource("measurement-name")
                    If oName Is Nothing Then Continue For
                    Dim oValues As ImportedDataBlockArray = oSource.ArrayBlock(oName.ValueString)
                    Dim oTarget As LORDATIX.Properties.TGSingleArray = .IcmvDataSourceFromName(oName.ValueString)
                    If oValues IsNot Nothing AndAlso oTarget IsNot Nothing Then oTarget.SetValues(AsSingles(oValues))
                Next
            End If
            ' Both columns follow the Timestamp length, so a sensor bar gets one entry per sensor
            ' row.
            .MachineID.SetValues(Arrays.Repeat(.Timestamp.Length, iMachine))
            .DesignName.SetValues(Arrays.Repeat(.Timestamp.Length, iDesign))
            ' Only string scalars are kept, one "name: value" per line. This includes those from
            ' [lookup-tables], and numeric headers such as "epsg" are left out.
            .OriginalHeaders.SetValue(String.Join(Environment.NewLine,
                aoHeaders.Blocks.OfType(Of ImportedDataBlockScalar).Where(Function(b) b.Info.DataTypeID = TdsDataTypeID.TdsString).Select(Function(b) b.Info.BlockName & ": " & b.ValueString)))
        End With

        ' Sensor positions are built only after Process succeeds, and they are sized to the row
        ' count at that point.
        If Not Process(aoFile) Then Return eFileImportResult.Failed
        If bBar AndAlso Not CreateSensorPositions(oSensors, aoFile.Timestamp.Length, aoFile) Then Return eFileImportResult.Failed
        ' For a sensor bar this equals NumDataFound set above, while a single machine reports its
        ' timestamp count.
        aoResult.NumImported = aoFile.Timestamp.Length
        Return eFileImportResult.Success
    End Function

    Public Overrides Function Process(aDataFile As DataFile) As Boolean
        If aDataFile Is Nothing Then Throw New ArgumentNullException(NameOf(aDataFile))
        ' AndAlso short-circuits, so the base processing runs only when CreateMachineSpecificData
        ' returns True.
        Return CreateMachineSpecificData(aDataFile) AndAlso MyBase.Process(aDataFile)
    End Function

    Private Shared Sub SetColumn(aoData As ImportedData, asName As String, aoTarget As LORDATIX.Properties.TGSingleArray)
        Dim oColumn As ImportedDataBlockArray = aoData.GatherArrayData(asName)
        ' A missing column leaves the target untouched rather than clearing it.
        If oColumn IsNot Nothing Then aoTarget.SetValues(AsSingles(oColumn), ToUnit(oColumn.Info.UnitID))
    End Sub

    ''' <summary>TDS compaction modes (1 static, 2 vibratory, 3 oscillation) as eCompactionMode.</summary>
    Private Shared Function ToCompactionMode(aiValue As Byte) As eCompactionMode
        ' The byte is cast directly to the TaggedDataStorage enum. Any value outside the three
        ' known modes, including 0, reaches Case Else.
        Select Case CType(aiValue, TaggedDataStorage.CompactionMode)
            Case TaggedDataStorage.CompactionMode.StaticCompaction : Return eCompactionMode.StaticMode
            Case TaggedDataStorage.CompactionMode.Vibratory : Return eCompactionMode.Vibratory
            Case TaggedDataStorage.CompactionMode.Oscillation : Return eCompactionMode.Osz
            Case Else : Return eCompactionMode.Unknown
        End Select
    End Function

    ''' <summary>The unit of a TDS unit code; codes without a counterpart give None.</summary>
    Friend Shared Function ToUnit(aiUnit As UnitID) As eUnit
        ' Friend Shared, so other readers in this assembly can translate unit codes the same way.
        ' Callers pass the result straight to SetValues, so an unmapped code arrives there as
        ' eUnit.None.
        Select Case aiUnit
            Case UnitID.Meters : Return eUnit.Meters
            Case UnitID.InternationalFeet : Return eUnit.Feet
            Case UnitID.SurveyFeet : Return eUnit.USFeet
            Case UnitID.Inches : Return eUnit.Inches
            Case UnitID.Millimeters : Return eUnit.Millimeters
            Case UnitID.Centimeters : Return eUnit.Centimeters
            Case UnitID.Kilometers : Return eUnit.Kilometers
            Case UnitID.InternationalMile : Return eUnit.Miles
            Case UnitID.Celsius : Return eUnit.Celsius
            Case UnitID.Fahrenheit : Return eUnit.Fahrenheit
            Case UnitID.MetersPerSecond : Return eUnit.MetersPerSecond
            Case UnitID.FeetPerMinute : Return eUnit.FeetPerMinute
            Case UnitID.KilometersPerHour : Return eUnit.KilometerPerHour
            Case UnitID.MilesPerHour : Return eUnit.MilePerHour
            Case UnitID.Hertz : Return eUnit.Hertz
            Case UnitID.VPM : Return eUnit.VibrationsPerMinute
            Case UnitID.Degree : Return eUnit.PlaneAngleDegrees
            Case UnitID.Radian : Return eUnit.PlaneAngleRadians
            Case Else : Return eUnit.None
        End Select
    End Function

End Class
