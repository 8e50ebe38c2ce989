' Imports text files ending in .PLN that hold a bracketed header followed by comma-separated
' compaction rows, and turns them into a DataFile. CreateImportSettings scans the header for a UTM
' or MGA94 coordinate system and a length unit. ImportData fetches the source and opens an ASCII
' reader for ReadData. ReadData parses header sections up to "[Current Data]", then collects each
' row into the parallel lists of DataStorage, copies them into the DataFile and completes it
' through Process. TdsKnownBlocks is a separate holder of block-name string constants.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports LORDATIX
Imports LORDATIX.Arrays
Imports LORDATIX.GeoFramework
Imports LORDATIX.Units
Imports Norrilia.Languages

Public NotInheritable Class PlnReader
    Inherits DataFileReaderBase

    ''' <summary>
    ''' Tracks which bracketed header section the current line belongs to. It stays None until the
    ''' first section line. Only ZAHYOUINFO, EquipmentInfo and ConstructionArea gate key parsing,
    ''' but every listed section still resets the state, so a key under another section is not
    ''' mistaken for one of those.
    ''' </summary>
    Private Enum eHeaderSection
        None
        ConstructionArea
        EquipmentInfo
        CoordinateSystemInfo
        Unit
        ConstructionInfo
        ZAHYOUINFO
        CurrentData
    End Enum

    Public Sub New(aoLookupTables As LookupTables, aMappingPath As String)
        MyBase.New(aoLookupTables, aMappingPath)

        AllPassesVersion = 6
        AllPassesProcessorVersion = 9

    End Sub

    ''' <summary>
    ''' The major type is set for every source. The minor type is set only when the first path ends
    ''' in .PLN, in any letter case, so Paths must hold at least one entry.
    ''' </summary>
    Public Overrides Sub DetermineFileType(aFileSourceManager As FileSourceManager, aFileSource As FileSource)
        If aFileSource Is Nothing Then Throw New ArgumentNullException("aFileSource")

        aFileSource.MajorTypeID = eFileSourceMajorType.GpsKinematicFile
        If aFileSource.Paths(0).EndsWith(".PLN", StringComparison.OrdinalIgnoreCase) Then aFileSource.MinorTypeID = eFileSourceMinorType.Topcon

    End Sub

    ''' <summary>
    ''' The source is fully retrieved before it is opened. A retrieval result other than Success,
    ''' Empty or Error leaves aoResult untouched.
    ''' </summary>
    Public Overrides Sub ImportData(aFileSourceManager As FileSourceManager, aFileSource As FileSource, aoParameters As FileInitialization, aoResult As FileImportResult, aoCancelToken As Threading.CancellationToken)
        If aFileSourceManager Is Nothing Then Throw New ArgumentNullException("aFileSourceManager")
        If aFileSource Is Nothing Then Throw New ArgumentNullException("aFileSource")
        If aoParameters Is Nothing Then Throw New ArgumentNullException("aoParameters")
        If aoResult Is Nothing Then Throw New ArgumentNullException("aoResult")

        Try
            ' Result waits synchronously on the retrieval task, passing the cancel token through.
            Select Case aFileSourceManager.RetrieveData(aFileSource, False, aoCancelToken).Result
                Case eFileSourceResult.Success

                    Using loStream = aFileSource.OpenStream()
                        Using loReader As New StreamReader(loStream, Encoding.ASCII)
                            ' ReadData catches its own exceptions into aoResult without logging.
                            ' This outer handler therefore mainly logs failures from retrieval or
                            ' from opening the stream.
                            ReadData(loReader, aFileSource.UncompressedLength, aoParameters, aoResult)
                        End Using
                    End Using

                Case eFileSourceResult.Empty
                    aoResult.Result = eFileImportResult.FileIsEmpty
                Case eFileSourceResult.Error
                    aoResult.Result = eFileImportResult.Exception
            End Select
        Catch ex As Exception
            ReaderUtils.LogException(Of PlnReader)(ex)
            aoResult.Result = eFileImportResult.Exception
            aoResult.Exception = ex
        End Try

    End Sub

    ''' <summary>
    ''' Settings saved earlier, as returned by ReadImportSettings, are returned unchanged. Otherwise
    ''' the header is scanned line by line, stopping at "[Current Data]" or at the end of the
    ''' stream.
    ''' </summary>
    Public Overrides Function CreateImportSettings(aFileSourceManager As FileSourceManager, aFileSource As FileSource) As FileInitialization
        If aFileSourceManager Is Nothing Then Throw New ArgumentNullException("aFileSourceManager")
        If aFileSource Is Nothing Then Throw New ArgumentNullException("aFileSource")

        Dim lsLine As String
        Dim llPosition As Integer

        Dim foResult As FileInitialization = ReadImportSettings(aFileSource)
        If foResult Is Nothing Then
            foResult = New FileInitialization
            If aFileSourceManager.RetrieveData(aFileSource, False, Nothing).Result = eFileSourceResult.Success Then

                Using loReader As New StreamReader(aFileSource.OpenStream, Encoding.ASCII)
                    While Not loReader.EndOfStream
                        lsLine = loReader.ReadLine()
                        ' Lines that do not start with this exact, case-sensitive key are ignored.
                        If lsLine.StartsWith("Plane Rectangular Coordinates=", StringComparison.Ordinal) Then
                            llPosition = lsLine.IndexOf("=", StringComparison.Ordinal) + 1
                            If lsLine.Substring(llPosition).StartsWith("UTM", StringComparison.Ordinal) Then
                                If foResult.DistanceUnit = eUnit.eNone Then foResult.DistanceUnit = eUnit.eMetres
                                ' The zone is taken as the four characters ending five places
                                ' before "(". For "=UTM 54N (WGS84)" they are " 54N", which trims
                                ' to "54N" and gives zone 54 in the northern hemisphere. Without a
                                ' "(" the start becomes negative and Substring throws, so the
                                ' exception leaves this method.
                                llPosition = lsLine.IndexOf("(", StringComparison.Ordinal) - 5
                                lsLine = lsLine.Substring(llPosition, 4).Trim()
                                If lsLine.EndsWith("N", StringComparison.OrdinalIgnoreCase) Then
                                    foResult.PrimarySRS = KnownSpatialReferences.FromUTMZoneID(CInt(lsLine.Substring(0, lsLine.Length - 1)), eHemisphere.eHSNorthern)
                                ElseIf lsLine.EndsWith("S", StringComparison.OrdinalIgnoreCase) Then
                                    foResult.PrimarySRS = KnownSpatialReferences.FromUTMZoneID(CInt(lsLine.Substring(0, lsLine.Length - 1)), eHemisphere.eHSSouthern)
                                End If
                            ElseIf lsLine.Substring(llPosition).StartsWith("MGA94-", StringComparison.Ordinal) Then
                                If foResult.DistanceUnit = eUnit.eNone Then foResult.DistanceUnit = eUnit.eMetres
                                lsLine = lsLine.Substring(llPosition)
                                lsLine = lsLine.Replace("-", " ")
                                lsLine = lsLine.Replace("_", " ")
                                ' "MGA94-55" becomes "MGA94 55" before it is compared with each
                                ' zone's FriendlyShortName, ignoring case. No match leaves
                                ' PrimarySRS Nothing, which the fallback below replaces.
                                foResult.PrimarySRS = KnownSpatialReferences.AustraliaZones.SingleOrDefault(Function(loItem) loItem.FriendlyShortName.Equals(lsLine, StringComparison.OrdinalIgnoreCase))
                            End If
                        ElseIf lsLine.StartsWith("Length", StringComparison.Ordinal) Then
                            ' Substring(7) skips the seven characters "Length=". Inches read from
                            ' the file are stored as eSmallInches.
                            foResult.DistanceUnit = Unit.FromString(lsLine.Substring(7))
                            If foResult.DistanceUnit = eUnit.eInches Then foResult.DistanceUnit = eUnit.eSmallInches
                        ElseIf lsLine.StartsWith("[Current Data]", StringComparison.Ordinal) Then
                            Exit While
                        End If
                    End While
                End Using

                ' WebMercator is used whenever no coordinate line yields a system. This happens
                ' only when the file was retrieved here; otherwise the settings come back empty.
                If foResult.PrimarySRS Is Nothing Then foResult.PrimarySRS = KnownSpatialReferences.WebMercator
            End If
        End If

        Return foResult

    End Function

    ''' <summary>
    ''' Impacts are calculated before the base processing runs. ReadData relies on this sequence for
    ''' every file it builds.
    ''' </summary>
    Public Overrides Function Process(aDataFile As DataFile) As Boolean
        If aDataFile Is Nothing Then Throw New ArgumentNullException("aDataFile")

        aDataFile.CalculateImpacts()
        Return MyBase.Process(aDataFile)

    End Function

    ''' <summary>
    ''' Any exception becomes an Exception result. A header with no "[Current Data]" line, for
    ''' example, makes ReadLine return Nothing and the next IndexOf call throw.
    ''' </summary>
    Private Sub ReadData(aReader As StreamReader, aStreamLength As Long, aInitialization As FileInitialization, aResult As FileImportResult)

        Dim lsLine As String
        Dim lfValue As Single
        Dim foHeader As New StringBuilder
        ' The splitter writes fields into this 20-slot array and returns the field count.
        Dim lsParts(19) As String
        Dim loStringSplitter As New StringSplitter(lsParts, ","c)
        Dim lbHasTemperature, lbHasCompactionValue As Boolean
        Dim lfHeight As Single
        Dim llMachineID, llDesignID As Integer
        Dim lsMachineName As String
        Dim loStorage As DataStorage

        ' Invariant formats make '.' the decimal separator whatever the machine's culture.
        Dim lfiNumFormat As NumberFormatInfo = NumberFormatInfo.InvariantInfo
        Dim ldfi As DateTimeFormatInfo = DateTimeFormatInfo.InvariantInfo
        Dim loFile As DataFile = Nothing
        Dim seHeaderSection As eHeaderSection
        ' CCV is assumed until a "Compactor Measurement Value" header line says otherwise.
        Dim seDataSource As eDataSource = eDataSource.CcvIcmv
        Dim llValueStart As Integer

        Try
            Dim llFieldCount As Integer

            While True '1) Header
                lsLine = aReader.ReadLine
                ' A line without "=" gives 0, so the value is then the whole line.
                llValueStart = lsLine.IndexOf("=", StringComparison.Ordinal) + 1
                If lsLine.StartsWith("[Construction Area]", StringComparison.OrdinalIgnoreCase) Then
                    seHeaderSection = eHeaderSection.ConstructionArea
                ElseIf lsLine.StartsWith("[Equipment Info]", StringComparison.OrdinalIgnoreCase) Then
                    seHeaderSection = eHeaderSection.EquipmentInfo
                ElseIf lsLine.StartsWith("[Coordinate System Info]", StringComparison.OrdinalIgnoreCase) Then
                    seHeaderSection = eHeaderSection.CoordinateSystemInfo
                ElseIf lsLine.StartsWith("[Unit]", StringComparison.OrdinalIgnoreCase) Then
                    seHeaderSection = eHeaderSection.Unit
                ElseIf lsLine.StartsWith("[Construction Info]", StringComparison.OrdinalIgnoreCase) Then
                    seHeaderSection = eHeaderSection.ConstructionInfo
                ElseIf lsLine.StartsWith("[ZAHYOUINFO]", StringComparison.OrdinalIgnoreCase) Then
                    seHeaderSection = eHeaderSection.ZAHYOUINFO
                ElseIf lsLine.StartsWith("[Current Data]", StringComparison.OrdinalIgnoreCase) Then
                    Exit While
                Else
                    foHeader.AppendLine(lsLine)
                    If seHeaderSection = eHeaderSection.ZAHYOUINFO AndAlso lsLine.StartsWith("MESHSIZE=", StringComparison.OrdinalIgnoreCase) Then
                        ' MESHSIZE is read only inside ZAHYOUINFO. If parsing fails, lfHeight
                        ' becomes 0, which the default below replaces.
                        Single.TryParse(
                            lsLine.Substring(llValueStart),
                            NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or NumberStyles.AllowExponent,
                            lfiNumFormat,
                            lfHeight
                        )
                    ElseIf seHeaderSection = eHeaderSection.EquipmentInfo AndAlso lsLine.StartsWith("Machine Model=", StringComparison.OrdinalIgnoreCase) Then
                        lsMachineName = lsLine.Substring(llValueStart).Trim
                        If String.IsNullOrWhiteSpace(lsMachineName) Then lsMachineName = Strings.NoneItem
                        ' Add returns the lookup ID for the name. A blank model is stored as the
                        ' None item.
                        llMachineID = LookupTables.Item(eLookupTable.Machine).Add(lsMachineName)
                    ElseIf seHeaderSection = eHeaderSection.ConstructionArea AndAlso lsLine.StartsWith("Name=", StringComparison.OrdinalIgnoreCase) Then
                        llDesignID = LookupTables.Item(eLookupTable.DesignName).Add(lsLine.Substring(llValueStart).Trim)
                    ElseIf lsLine.StartsWith("Compactor Measurement Value=", StringComparison.OrdinalIgnoreCase) Then
                        ' The comparison needs "=CCV" or "=CMV" at the very end of the line. Any
                        ' other ending leaves the previous choice in place. This key is accepted
                        ' in any section.
                        If lsLine.EndsWith("=CCV", StringComparison.OrdinalIgnoreCase) Then
                            seDataSource = eDataSource.CcvIcmv
                        ElseIf lsLine.EndsWith("=CMV", StringComparison.OrdinalIgnoreCase) Then
                            seDataSource = eDataSource.TopconIcmv
                        End If
                    End If
                End If
            End While

            ' The first data line is read here so its length can help size the storage. If there
            ' is no data line, Length throws and the import fails.
            lsLine = aReader.ReadLine() '2) Read data
            ' Increment grows the lists past this capacity if CountRows returns too few rows.
            loStorage = New DataStorage(CountRows(aReader.BaseStream, aStreamLength, lsLine.Length))

            While True
                llFieldCount = loStringSplitter.Split(lsLine)
                ' Rows whose fourth field ends in ".5" add nothing to any list.
                If Not lsParts(3).EndsWith(".5", StringComparison.Ordinal) Then
                    loStorage.Increment()
                    loStorage.Easting.Add(Double.Parse(lsParts(0), lfiNumFormat))
                    loStorage.Northing.Add(Double.Parse(lsParts(1), lfiNumFormat))
                    loStorage.Frequency.Add(Single.Parse(lsParts(4), lfiNumFormat))
                    lfValue = Single.Parse(lsParts(5), lfiNumFormat)
                    ' A parsed value of exactly 1.4 is stored as NaN and does not count as
                    ' temperature data. Any other value switches temperature output on.
                    If lfValue = 1.4F Then
                        lfValue = Single.NaN
                    ElseIf Not lbHasTemperature Then
                        lbHasTemperature = True
                    End If
                    loStorage.Temperature.Add(lfValue)
                    lfValue = Single.Parse(lsParts(6), lfiNumFormat)
                    ' A zero value marks the row RollerOff with a NaN value. Any nonzero value
                    ' marks it Compacting and switches value output on.
                    If lfValue = 0 Then
                        loStorage.Icmv.Add(Single.NaN)
                        loStorage.CompactionMode.Add(eCompactionMode.RollerOff)
                    Else
                        lbHasCompactionValue = True
                        loStorage.Icmv.Add(lfValue)
                        loStorage.CompactionMode.Add(eCompactionMode.Compacting)
                    End If
                    ' Fourteen digits, from year down to seconds, read with the invariant
                    ' culture. Stored as ticks.
                    loStorage.DateTime.Add(DateTime.ParseExact(lsParts(7), "yyyyMMddHHmmss", ldfi).Ticks)
                    ' "0" and "1" are the two known directions. Any other value, or an empty
                    ' field, adds Unknown, so every row gets a direction entry.
                    If String.Equals(lsParts(9), "0", StringComparison.Ordinal) Then
                        loStorage.RollerDirection.Add(eRollerDirection.ClockWise)
                    ElseIf String.Equals(lsParts(9), "1", StringComparison.Ordinal) Then
                        loStorage.RollerDirection.Add(eRollerDirection.AntiClockWise)
                    Else
                        loStorage.RollerDirection.Add(eRollerDirection.Unknown)
                    End If
                    ' Speed is added only for rows with exactly 13 fields. Whenever some kept rows
                    ' lack that field, Speed ends up with fewer entries than the other lists.
                    If llFieldCount = 13 Then
                        'Speed does not appear in all current files
                        loStorage.Speed.Add(Single.Parse(lsParts(11), lfiNumFormat))
                    End If
                End If
                ' The check comes after the row is handled, so the first data line and the last
                ' line are both processed.
                If aReader.EndOfStream Then Exit While
                lsLine = aReader.ReadLine
            End While

            ' Zero means MESHSIZE was missing or unreadable. The 0.3 m default then serves as both
            ' sample length and width.
            If lfHeight = 0F Then lfHeight = 0.3F

            loFile = New DataFile(MappingPath)
            loFile.MachineCategory.SetValue(eMachineCategory.RollerDrum)
            loFile.CoverageType.SetValue(eCoverageType.ConstructedSurface)
            loFile.SampleLength.SetValue(lfHeight, eUnit.eMetres)
            loFile.SampleWidth.SetValue(lfHeight, eUnit.eMetres)

            ' Converts the collected coordinates into the file's Easting and Northing. A False
            ' result is reported as ProjectCreationExtentsTooLarge.
            If ProcessCoordinates(loStorage.Easting, loStorage.Northing, loFile.Easting, loFile.Northing, aInitialization, loFile) Then

                loFile.Timestamp.SetValues(loStorage.DateTime.AsSegment)
                ' Values and frequency are written only if some row had a nonzero value. They go
                ' to the data source chosen in the header.
                If lbHasCompactionValue Then
                    loFile.DataSourceAsSingle(seDataSource).SetValues(loStorage.Icmv.AsSegment)
                    loFile.Frequency.SetValues(loStorage.Frequency.AsSegment, eUnit.eHertz)
                End If
                loFile.CompactionMode.SetValues(loStorage.CompactionMode.AsSegment)
                ' Speed units are initialized even when no row carried a speed.
                loFile.Speed.NumericInfo.InitializeUnits(eUnit.eKilometresPerHour, eUnit.eKilometresPerHour, eUnit.eMilesPerHour)
                If loStorage.Speed.Count > 0 Then
                    loFile.Speed.SetValues(loStorage.Speed.AsSegment)
                End If
                loFile.RollerDirection.SetValues(loStorage.RollerDirection.AsSegment)

                ' An ID of 0 means the header gave no machine or design name, so the None item is
                ' used. Each timestamp then gets the same ID through Repeat.
                If llMachineID = 0 Then llMachineID = LookupTables.Item(eLookupTable.Machine).Add(Strings.NoneItem)
                loFile.MachineID.SetValues(Repeat(Of Integer)(loFile.Timestamp.Length, llMachineID))
                If llDesignID = 0 Then llDesignID = LookupTables.Item(eLookupTable.DesignName).Add(Strings.NoneItem)
                loFile.DesignName.SetValues(Repeat(Of Integer)(loFile.Timestamp.Length, llDesignID))

                If lbHasTemperature Then loFile.SurfaceTemperature.SetValues(loStorage.Temperature.AsSegment, eUnit.eCelsius)
                ' The collected header lines are kept as text, excluding the section lines and
                ' everything after "[Current Data]".
                If foHeader.Length <> 0 Then loFile.OriginalHeaders.SetValue(foHeader.ToString.Trim)

                ' On success aResult takes ownership of the file. Setting loFile to Nothing keeps
                ' the Finally block from disposing it.
                If Process(loFile) Then
                    aResult.File = loFile
                    aResult.Result = eFileImportResult.Success
                    aResult.NumDataFound = loFile.Timestamp.Length
                    aResult.NumImported = aResult.NumDataFound
                    loFile = Nothing
                Else
                    aResult.Result = eFileImportResult.Exception
                End If
            Else
                aResult.Result = eFileImportResult.ProjectCreationExtentsTooLarge
            End If

        Catch ex As Exception
            ' A partly built file is disposed when an exception occurs.
            If loFile IsNot Nothing Then loFile.Dispose()
            aResult.Result = eFileImportResult.Exception
            aResult.Exception = ex
        Finally
            ' Disposes the file whenever it was not handed to aResult, including the cases where
            ' coordinates fail or Process returns False.
            If loFile IsNot Nothing Then loFile.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Holds nine parallel lists that share one capacity and one row count. Increment must be
    ''' called before the values of each kept row are added.
    ''' </summary>
    Private NotInheritable Class DataStorage
        Public Easting As New Collections.FixedList(Of Double)
        Public Northing As New Collections.FixedList(Of Double)
        Public Frequency As New Collections.FixedList(Of Single)
        Public Temperature As New Collections.FixedList(Of Single)
        Public Icmv As New Collections.FixedList(Of Single)
        Public [DateTime] As New Collections.FixedList(Of Long)
        Public Speed As New Collections.FixedList(Of Single)
        Public RollerDirection As New Collections.FixedList(Of Byte)
        Public CompactionMode As New Collections.FixedList(Of Byte)
        ''' <summary>
        ''' mCapacity is the size every list is resized to. mLength counts rows passed to Increment.
        ''' </summary>
        Private mCapacity As Integer, mLength As Integer

        Public Sub New(aiInitialCapacity As Integer)

            mCapacity = aiInitialCapacity
            ResizeToCapacity()

        End Sub

        ''' <summary>
        ''' When the count reaches capacity, capacity grows to the larger of capacity + 1 and 1.2 ×
        ''' capacity rounded. For example, 10 grows to 12, while 1 grows to 2 because 1.2 rounds to
        ''' 1.
        ''' </summary>
        Public Sub Increment()

            If mLength = mCapacity Then
                mCapacity = Math.Max(mCapacity + 1, Convert.ToInt32(1.2 * mCapacity))
                ResizeToCapacity()
            End If
            mLength += 1

        End Sub

        ''' <summary>
        ''' Every list is resized together so that the lists stay the same size.
        ''' </summary>
        Public Sub ResizeToCapacity()

            Easting.Resize(mCapacity)
            Northing.Resize(mCapacity)
            Frequency.Resize(mCapacity)
            Temperature.Resize(mCapacity)
            Icmv.Resize(mCapacity)
            [DateTime].Resize(mCapacity)
            Speed.Resize(mCapacity)
            RollerDirection.Resize(mCapacity)
            CompactionMode.Resize(mCapacity)

        End Sub

    End Class

End Class

''' <summary>
''' Holds seven hyphenated, lower-case block-name constants. Friend access limits them to this
''' assembly.
''' </summary>
Friend NotInheritable Class TdsKnownBlocks

    Friend Const ThresholdMinimum As String = "threshold-minimum"
    Friend Const ThresholdMinimumComparison As String = "threshold-minimum-comparison"
    Friend Const ThresholdMaximum As String = "threshold-maximum"
    Friend Const ThresholdMaximumComparison As String = "threshold-maximum-comparison"
    Friend Const OffsetParallel As String = "offset-parallel"
    Friend Const OffsetPerpendicular As String = "offset-perpendicular"
    Friend Const Quality As String = "quality"

End Class
