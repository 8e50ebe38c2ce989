' Reads a compaction text export into a DataFile. The export has tab-separated header lines keyed
' by numeric codes, a "Date Stamp;" header row, and then semicolon-separated data rows.
' DetermineFileType tags the source. CreateImportSettings either reuses saved settings or reads
' the first data row to pick a UTM zone. ImportData retrieves the source and hands a UTF-8 reader
' to ReadData. ReadData collects the header values, gathers each row into the column lists of
' DataStorage, copies the columns into a new DataFile, and runs Process, which calculates impacts
' before the base processing. Failures are recorded on the FileImportResult instead of being
' thrown to the caller.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.GeoFramework
Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports Norrilia.Languages

Public NotInheritable Class HammReader : Inherits DataFileReaderBase

#Region " Constructors "

    Public Sub New(aoLookupTables As LookupTables, aMappingPath As String)
        MyBase.New(aoLookupTables, aMappingPath)

        Me.AllPassesVersion = 9
        Me.AllPassesProcessorVersion = 9

        Me.FinalCoverageVersion = 8
        Me.FCProcessorVersion = 21
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' The major type is always set to compaction. The minor type is set only when the first path
    ''' ends with "_AMD.VEXP" (case-insensitive); otherwise it keeps its current value. An empty
    ''' Paths list throws here.
    ''' </summary>
    Public Overrides Sub DetermineFileType(aFileSourceManager As FileSourceManager, aFileSource As FileSource)

        If aFileSource Is Nothing Then Throw New ArgumentNullException(NameOf(aFileSource))

        aFileSource.MajorTypeID = CType(eFileTypeMajor.Compaction, Byte)
        If aFileSource.Paths(0).EndsWith("_AMD.VEXP", StringComparison.OrdinalIgnoreCase) Then
            aFileSource.MinorTypeID = CType(eFileTypeMinor.CompactionRollerVibeAmplitude, Byte)
        End If

    End Sub

    Public Overrides Sub ImportData(
        ByVal aFileSourceManager As FileSourceManager,
        ByVal aFileSource As FileSource,
        ByVal aoParameters As FileInitialization,
        ByVal aoResult As FileImportResult,
        aoCancelToken As Threading.CancellationToken
    )

        If aFileSourceManager Is Nothing Then Throw New ArgumentNullException(NameOf(aFileSourceManager))
        If aFileSource Is Nothing Then Throw New ArgumentNullException(NameOf(aFileSource))
        If aoParameters Is Nothing Then Throw New ArgumentNullException(NameOf(aoParameters))
        If aoResult Is Nothing Then Throw New ArgumentNullException(NameOf(aoResult))

        Try
            ' Reading happens only if retrieval succeeds. Otherwise aoResult keeps whatever Result
            ' it already had. Waiting on .Result blocks until retrieval finishes.
            If aFileSourceManager.RetrieveData(aFileSource, False, aoCancelToken).Result = eFileSourceResult.Success Then
                Using loReader As New StreamReader(aFileSource.OpenStream(), Encoding.UTF8)
                    Me.ReadData(loReader, aFileSource.UncompressedLength, aoParameters, aoResult, aFileSource.MinorTypeID)
                End Using
            End If

            If aoResult.Result = eFileImportResult.Success Then
                ' The file name becomes the text of CoverageType, which ReadData sets from the
                ' source's MinorTypeID.
                aoResult.File.Name.SetValue(aoResult.File.CoverageType.ToString())
            End If
        Catch ex As Exception
            aoResult.Result = eFileImportResult.FailedUnhandledException
            aoResult.Exception = ex
        End Try

    End Sub

    Public Overrides Function CreateImportSettings(
        aFileSourceManager As FileSourceManager,
        aFileSource As FileSource
    ) As FileInitialization

        Dim lsLine As String
        Dim lsValues() As String
        Dim ldLongitude As Double
        Dim ldLatitude As Double

        If aFileSourceManager Is Nothing Then Throw New ArgumentNullException(NameOf(aFileSourceManager))
        If aFileSource Is Nothing Then Throw New ArgumentNullException(NameOf(aFileSource))

        Dim loResult As FileInitialization

        ' Attempt to read previous user settings.
        loResult = ReadImportSettings(aFileSource)

        ' If no settings are read, attempt to load default settings.
        If loResult Is Nothing Then
            ' Read default settings
            loResult = New FileInitialization

            Try
                ' Passing Nothing gives the default CancellationToken, so this retrieval cannot be
                ' cancelled.
                If aFileSourceManager.RetrieveData(aFileSource, False, Nothing).Result = eFileSourceResult.Success Then
                    ' Find the UTM zone of the file.
                    ' The current file source does not have the declination, so the UTM zone and declination is established
                    ' from the code of the file. To achieve this, the data must be read.
                    Using loReader = New StreamReader(aFileSource.OpenStream(), Encoding.ASCII)
                        ' The loop skips lines until the "Date Stamp;" row and then reads only the
                        ' single row after it. It exits after that row whether or not the
                        ' coordinates are valid. If no such row exists, the settings are returned
                        ' without any SRS.
                        Do
                            lsLine = loReader.ReadLine()
                            If lsLine Is Nothing Then Exit Do
                            If Not lsLine.StartsWith("Date Stamp;", StringComparison.Ordinal) Then Continue Do

                            lsLine = loReader.ReadLine()
                            If lsLine Is Nothing Then Exit Do

                            lsValues = lsLine.Split(";"c)

                            ' Columns 2 and 3 hold longitude and latitude, as in ReadData. A
                            ' failed parse leaves the value at 0. A row with fewer than four
                            ' fields throws, and the exception is logged by the Catch below.
                            Double.TryParse(lsValues(2), NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, NumberFormatInfo.InvariantInfo, ldLongitude)
                            Double.TryParse(lsValues(3), NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, NumberFormatInfo.InvariantInfo, ldLatitude)

                            If GeoUtils.IsValidLatitude(ldLatitude) AndAlso GeoUtils.IsValidLongitude(ldLongitude) Then
                                ' The hemisphere comes from the sign of the latitude, and a
                                ' latitude of exactly 0 counts as north. For example, a latitude
                                ' of -33.9 selects the southern UTM zone for the row's longitude.
                                If ldLatitude >= 0.0# Then
                                    loResult.SecondarySRS = KnownSpatialReferences.FromUTMZoneID(GeoUtils.UTMZoneFromLongitude(ldLongitude), eHemisphere.North)
                                Else
                                    loResult.SecondarySRS = KnownSpatialReferences.FromUTMZoneID(GeoUtils.UTMZoneFromLongitude(ldLongitude), eHemisphere.South)
                                End If

                                loResult.PrimarySRS = KnownSpatialReferences.GRS80
                            End If

                            Exit Do
                        Loop
                    End Using
                End If
            Catch ex As Exception
                ' Do nothing. Impossible to detect the UTM Zone, so force the user to select
                ReaderUtils.LogException(Of HammReader)(ex)
            End Try
        End If

        Return loResult
    End Function

    Public Overrides Function Process(ByVal aDataFile As DataFile) As Boolean
        If aDataFile Is Nothing Then Throw New ArgumentNullException(NameOf(aDataFile))

        ' Impacts are calculated before the base processing runs on the same DataFile.
        aDataFile.CalculateImpacts()
        Return MyBase.Process(aDataFile)
    End Function

    ''' <summary>
    ''' Parses the header and the data rows, builds the DataFile, and records the outcome on
    ''' aResult. The Finally block closes aReader in every case, and it disposes the DataFile unless
    ''' the DataFile was handed to aResult.
    ''' </summary>
    Private Sub ReadData(
    aReader As StreamReader,
    aiStreamLength As Long,
    aoInitialization As FileInitialization,
    aResult As FileImportResult,
    aiCoverage As Integer
)

        Dim lsLine As String
        Dim lsHeader As New StringBuilder()
        Dim lsValues(0 To 19) As String
        Dim loValues As New StringSplitter(lsValues, ";"c)

        Dim lbIsTemperatureAvailable As Boolean
        Dim liMachineID As Integer
        Dim loPointWidthLength As PointD
        Dim loCompactionMode As eCompactionMode

        Dim loStorage As DataStorage

        Dim loDateFormatInfo As DateTimeFormatInfo = DateTimeFormatInfo.InvariantInfo
        Dim loNumberFormatInfo As NumberFormatInfo = NumberFormatInfo.InvariantInfo
        Dim loDataFile As DataFile = Nothing

        Try

            ' The header loop ends at the "Date Stamp;" row. If the stream ends first, ReadLine
            ' returns Nothing, StartsWith throws, and the outer Catch reports
            ' FailedUnhandledException. Codes are matched by prefix and in this order, so any line
            ' starting with "6" is treated as the machine line. Unmatched lines are kept as
            ' original headers.
            Do
                lsLine = aReader.ReadLine()
                If lsLine.StartsWith("Date Stamp;", StringComparison.Ordinal) Then
                    Exit Do
                ElseIf lsLine.StartsWith("6", StringComparison.Ordinal) Then
                    Dim lsTokens() As String = lsLine.Split(ControlChars.Tab)
                    Dim lsMachineName As String = lsTokens(2).Trim()
                    If Not String.IsNullOrEmpty(lsMachineName) Then
                        ' One trailing "F" or "R" is dropped, so a name such as "ABCF" is stored
                        ' as "ABC". Only the third tab field is used, so a line with fewer fields
                        ' throws.
                        If lsMachineName.EndsWith("F", StringComparison.Ordinal) OrElse lsMachineName.EndsWith("R", StringComparison.Ordinal) Then
                            lsMachineName = lsMachineName.Substring(0, lsMachineName.Length - 1)
                        End If
                        ' Add the machine name to the machine lookup table and get the id
                        liMachineID = Me.LookupTables(eLookupTable.Machine).Add(lsMachineName)
                    End If
                ElseIf lsLine.StartsWith("12", StringComparison.Ordinal) Then
                    Dim lsTokens() As String = lsLine.Split(ControlChars.Tab)
                    Dim ldLength As Double
                    If Double.TryParse(
                            lsTokens(2).Trim(),
                            NumberStyles.AllowLeadingWhite Or
                            NumberStyles.AllowTrailingWhite Or
                            NumberStyles.AllowLeadingSign Or
                            NumberStyles.AllowDecimalPoint Or
                            NumberStyles.AllowThousands Or
                            NumberStyles.AllowExponent,
                            loNumberFormatInfo,
                            ldLength
                        ) Then

                        ' The third tab field gives the sample width, which is later stored in
                        ' centimetres. If the field cannot be parsed, the width falls back to 300.
                        loPointWidthLength.X = ldLength                        'Point.Width
                    Else

                        loPointWidthLength.X = 300
                    End If

                ElseIf lsLine.StartsWith("13", StringComparison.Ordinal) Then
                    Dim lsTokens() As String = lsLine.Split(ControlChars.Tab)
                    Dim ldLength As Double
                    If Double.TryParse(
                        lsTokens(2).Trim(),
                        NumberStyles.AllowLeadingWhite Or
                        NumberStyles.AllowTrailingWhite Or
                        NumberStyles.AllowLeadingSign Or
                        NumberStyles.AllowDecimalPoint Or
                        NumberStyles.AllowThousands Or
                        NumberStyles.AllowExponent,
                        loNumberFormatInfo,
                        ldLength
                    ) Then

                        ' The sample length is read the same way as the width, with the same
                        ' fallback of 300.
                        loPointWidthLength.Y = ldLength                         'Point.Length
                    Else
                        loPointWidthLength.Y = 300

                    End If
                ElseIf lsLine.StartsWith("16", StringComparison.Ordinal) Then
                    Dim lsTokens() As String = lsLine.Split(ControlChars.Tab)
                    loStorage = New DataStorage(CInt(lsTokens(2)))
                ElseIf lsLine.StartsWith("17", StringComparison.Ordinal) Then
                    Dim lsTokens() As String = lsLine.Split(ControlChars.Tab)
                    ' Temperature is read from column 11 of each data row only when this flag is
                    ' exactly 1.
                    If CInt(lsTokens(2)) = 1 Then
                        lbIsTemperatureAvailable = True
                    End If
                Else
                    lsHeader.AppendLine(lsLine)
                End If
            Loop

            ' If the machine is not defined in the txt header, the element is set as "None"
            If liMachineID = 0 Then
                liMachineID = Me.LookupTables(eLookupTable.Machine).Add(Strings.NoneItem)
            End If


            ' Read all data
            lsLine = aReader.ReadLine
            ' The first data line is read before the storage is created because its length feeds
            ' CountRows, which estimates the row count from the stream length. This replaces any
            ' storage created from a "16" header line. If the file ends right after the header
            ' row, lsLine is Nothing and this line throws.
            loStorage = New DataStorage(DataFileReaderBase.CountRows(aReader.BaseStream, aiStreamLength, lsLine.Length))

            Do
                ' Empty lines are skipped but do not stop the loop; only EndOfStream does.
                ' NumDataFound counts the parsed rows here and is later overwritten with the final
                ' timestamp count.
                If lsLine.Length <> 0 Then
                    ' Split fills the 20-slot lsValues array in place. The columns used are 0 and
                    ' 1 for date and time, 2 and 3 for longitude and latitude, 6 for direction, 7
                    ' for speed, 8 for mode, 9 for frequency, 10 for amplitude, 11 for temperature
                    ' and 12 for HMV.
                    loValues.Split(lsLine)

                    aResult.NumDataFound += 1
                    loStorage.Increment()

                    ' DateTime
                    loStorage.DateTime.Add(Date.ParseExact(lsValues(0) & lsValues(1), "yyyyMMddHHmmss.fff", loDateFormatInfo).Ticks)

                    loStorage.Longitude.Add(Double.Parse(lsValues(2), loNumberFormatInfo))
                    loStorage.Latitude.Add(Double.Parse(lsValues(3), loNumberFormatInfo))

                    Dim hmv = Single.Parse(lsValues(12), loNumberFormatInfo)
                    loCompactionMode = CompactionMode.Parse(lsValues(8))

                    ' A vibe row with an HMV of zero is reclassified as idle. Its frequency,
                    ' amplitude and HMV are then stored as NaN by the branch below.
                    If loCompactionMode = eCompactionMode.WorkingWithVibe AndAlso hmv = 0.0F Then
                        ' Special manipulation for some special combinations of lsValues
                        loCompactionMode = eCompactionMode.IdleNotCompacting
                    End If

                    loStorage.CompactionMode.Add(CByte(loCompactionMode))

                    ' Rows that are not vibe rows get NaN so that every column keeps one value per
                    ' row and the columns stay aligned by index.
                    If loCompactionMode = eCompactionMode.WorkingWithVibe Then
                        loStorage.Frequency.Add(Single.Parse(lsValues(9), loNumberFormatInfo))
                        loStorage.Amplitude.Add(Single.Parse(lsValues(10), loNumberFormatInfo))
                        loStorage.HMV.Add(hmv)
                    Else
                        loStorage.Frequency.Add(Single.NaN)
                        loStorage.Amplitude.Add(Single.NaN)
                        loStorage.HMV.Add(Single.NaN)
                    End If

                    If lbIsTemperatureAvailable Then
                        loStorage.Temperature.Add(Single.Parse(lsValues(11), loNumberFormatInfo))
                    End If

                    loStorage.Speed.Add(Single.Parse(lsValues(7), loNumberFormatInfo))

                    ' A direction of "1" means forward and "2" means reverse. Any other text,
                    ' including an empty field, is stored as unknown.
                    If String.Equals(lsValues(6), "1", StringComparison.Ordinal) Then
                        loStorage.RollerDirection.Add(eRollerDirection.Forward)
                    ElseIf String.Equals(lsValues(6), "2", StringComparison.Ordinal) Then
                        loStorage.RollerDirection.Add(eRollerDirection.Reverse)
                    Else
                        loStorage.RollerDirection.Add(eRollerDirection.Unknown)
                    End If

                    If liMachineID <> 0 Then
                        loStorage.MachineID.Add(liMachineID)
                    End If
                End If

                If aReader.EndOfStream Then Exit Do
                lsLine = aReader.ReadLine
            Loop


            ' The DataFile is created only after all rows are parsed. If this method returns or
            ' fails before the hand-off below, the Finally block disposes it.
            loDataFile = New DataFile(Me.MappingPath)

            ' Static identifiers initialization
            loDataFile.MachineCategory.SetValue(eMachineCategory.Roller)                'Machine Category
            loDataFile.SampleWidth.SetValue(
                CSng(loPointWidthLength.X),             'Point.Width
                    eUnit.Centimetre
            )
            loDataFile.SampleLength.SetValue(
                CSng(loPointWidthLength.Y),             'Point.Length
                    eUnit.Centimetre
            )

            ' When ProcessCoordinates fails, the Return still runs the Finally block, so the
            ' reader is closed and the DataFile is disposed.
            If Not DataFileReaderBase.ProcessCoordinates(loStorage.Longitude, loStorage.Latitude, loDataFile.Easting, loDataFile.Northing, aoInitialization, loDataFile) Then
                aResult.Result = eFileImportResult.FailedNoDataInSelectedTimeRange
                Return
            End If
            loDataFile.CoverageType.SetValue(aiCoverage)

            ' Time
            loDataFile.Timestamp.SetValues(loStorage.DateTime.AsSegment)

            ' HMVs
            loDataFile.DataSourceAsSingle(eDataSource.HmvIcmv).SetValues(loStorage.HMV.AsSegment())

            ' Vibe Frequency
            loDataFile.Frequency.SetValues(loStorage.Frequency.AsSegment(), eUnit.Frequency)

            ' Vibe Amplitude (Drum Width that is constant for each machine kind is used)
            loDataFile.Amplitude.SetValues(loStorage.Amplitude.AsSegment(), eUnit.Centimetre)

            ' Speed
            loDataFile.Speed.NumericInfo.InitializeUnits(
                eUnit.MilePerHour, eUnit.MilePerHour, eUnit.KilometerPerHour)
            ' Speeds are stored as km/h values once the unit set has been initialised.
            loDataFile.Speed.SetValues(loStorage.Speed.AsSegment(), eUnit.KilometerPerHour)

            ' Roller direction
            loDataFile.RollerDirection.SetValues(loStorage.RollerDirection.AsSegment())

            ' Compaction Mode
            loDataFile.CompactionMode.SetValues(loStorage.CompactionMode.AsSegment())

            ' Workflow
            loDataFile.DesignName.SetValues(Arrays.Repeat(loDataFile.Timestamp.Length, Me.LookupTables(eLookupTable.Workflow).Add(Strings.NoneItem)))

            ' Machine
            loDataFile.MachineID.SetValues(loStorage.MachineID.AsSegment())

            ' Surface Temperature
            If lbIsTemperatureAvailable Then
                loDataFile.SurfaceTemperature.SetValues(loStorage.Temperature.AsSegment(), eUnit.DegreesCelsius)
            End If

            If lsHeader.Length > 0 Then
                loDataFile.OriginalHeaders.SetValue(lsHeader.ToString.Trim())
            End If

            ' When Process succeeds, ownership of the DataFile passes to aResult. NumDataFound is
            ' reset to the processed timestamp count, and NumImported is set to match.
            If Me.Process(loDataFile) Then
                aResult.File = loDataFile                         ' Pass data file to the result object
                aResult.Result = eFileImportResult.Success
                aResult.NumDataFound = loDataFile.Timestamp.Length
                aResult.NumImported = aResult.NumDataFound

                'Dereference the data file to prevent it being disposed in Finally block
                loDataFile = Nothing
            Else
                aResult.Result = eFileImportResult.FailedNoDataInSelectedTimeRange
            End If
        Catch ex As Exception
            aResult.Exception = ex
            aResult.Result = eFileImportResult.FailedUnhandledException
        Finally
            ' This closes the caller's reader, so the stream is finished once ReadData returns,
            ' whatever the outcome.
            If aReader IsNot Nothing Then aReader.Close()
            loDataFile?.Dispose()
        End Try

    End Sub

#End Region

#Region " Nested Types "

    ''' <summary>
    ''' Holds one list per imported column together with a shared capacity and row count. Increment
    ''' grows every list at once so the columns always keep equal sizes and stay aligned by row
    ''' index.
    ''' </summary>
    Private NotInheritable Class DataStorage

        Public Longitude As New FixedList(Of Double)
        Public Latitude As New FixedList(Of Double)

        Public Frequency As New FixedList(Of Single)
        Public Amplitude As New FixedList(Of Single)
        Public Temperature As New FixedList(Of Single)

        Public CompactionMode As New FixedList(Of Byte)
        Public HMV As New FixedList(Of Single)

        Public DateTime As New FixedList(Of Long)

        Public Speed As New FixedList(Of Single)
        Public RollerDirection As New FixedList(Of Byte)

        Public MachineID As New FixedList(Of Integer)

        Private mCapacity As Integer
        Private mLength As Integer

        Public Sub New(aiInitialCapacity As Integer)
            Me.mCapacity = aiInitialCapacity

            Me.ResizeToCapacity()
        End Sub

        Public Sub Increment()
            If Me.mLength = mCapacity Then
                ' Capacity grows by about 20%, and by at least one. For example, 10 grows to
                ' max(11, 12) = 12, 2 grows to max(3, 2) = 3, and 0 grows to max(1, 0) = 1.
                Me.mCapacity = Math.Max(Me.mCapacity + 1, Convert.ToInt32(1.2 * Me.mCapacity))

                Me.ResizeToCapacity()
            End If

            Me.mLength += 1
        End Sub

        ''' <summary>
        ''' Every list is resized, including Temperature, even when the file has no temperature
        ''' column.
        ''' </summary>
        Public Sub ResizeToCapacity()
            Me.DateTime.Resize(Me.mCapacity)
            Me.Latitude.Resize(Me.mCapacity)
            Me.Longitude.Resize(Me.mCapacity)

            Me.HMV.Resize(Me.mCapacity)
            Me.Amplitude.Resize(Me.mCapacity)
            Me.Frequency.Resize(Me.mCapacity)
            Me.Speed.Resize(Me.mCapacity)
            Me.Temperature.Resize(Me.mCapacity)

            Me.RollerDirection.Resize(Me.mCapacity)
            Me.CompactionMode.Resize(Me.mCapacity)

            Me.MachineID.Resize(Me.mCapacity)
        End Sub

    End Class

#End Region

End Class
