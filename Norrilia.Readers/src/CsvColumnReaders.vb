Imports System.Globalization
Imports System.IO
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.GeoFramework
Imports LORDATIX.Units

''' <summary>
''' Machine CSV exports known only by a marker in their first line (see FileSourceManagerDataFile):
''' the first line names the columns (';' or ',' separated, invariant numbers). Columns are found by
''' name, ignoring case: a name containing "time" or "date", "lat" and "lon"/"lng" (degrees), "speed"
''' (km/h), "temp" (°C), and the measurement column the format is known by.
''' </summary>
Public MustInherit Class CsvColumnReader
    Inherits DataFileReaderBase

    ''' <summary>
    ''' Each reader shown passes its arguments straight through to this constructor, so RawVersion
    ''' is 1 for every format.
    ''' </summary>
    Protected Sub New(aoLookupTables As LookupTables, aMappingPath As String)
        MyBase.New(aoLookupTables, aMappingPath)
        RawVersion = 1
    End Sub

    ''' <summary>
    ''' Sets the MachineCategory stored on the file; PavingThermalProfiler also switches on the
    ''' row-position and footprint fields in ImportData.
    ''' </summary>
    Protected MustOverride ReadOnly Property Category As eMachineCategory
    ''' <summary>Header text of the measurement column; Nothing when the format has none.</summary>
    Protected MustOverride ReadOnly Property MeasurementColumn As String
    ''' <summary>
    ''' Picks the DataSourceAsSingle channel that receives the measurement column; it is only read
    ''' when MeasurementColumn is not Nothing, so readers without a measurement can return None.
    ''' </summary>
    Protected MustOverride ReadOnly Property Measurement As eDataSource

    ''' <summary>
    ''' The file content is not read here: every CSV source is tagged major type 1 and raw-data
    ''' coverage, whichever machine wrote it.
    ''' </summary>
    Public Overrides Sub DetermineFileType(aFileSourceManager As FileSourceManager, aFileSource As FileSource)
        If aFileSource Is Nothing Then Throw New ArgumentNullException(NameOf(aFileSource))
        aFileSource.MajorTypeID = 1
        aFileSource.MinorTypeID = eCoverageType.RawData
    End Sub

    ''' <summary>
    ''' Settings already stored by ReadImportSettings take precedence; a default is built only when
    ''' none exist.
    ''' </summary>
    Public Overrides Function CreateImportSettings(aFileSourceManager As FileSourceManager, aFileSource As FileSource) As FileInitialization
        If aFileSource Is Nothing Then Throw New ArgumentNullException(NameOf(aFileSource))
        Dim oResult As FileInitialization = ReadImportSettings(aFileSource)
        If oResult Is Nothing Then
            ' Positions are given in degrees; the UTM zone follows from the data.
            oResult = New FileInitialization With {.PrimarySRS = KnownSpatialReferences.GRS80}
        End If
        Return oResult
    End Function

    ''' <summary>
    ''' The headers are scanned in order, and each header is tested against every fragment, so the
    ''' earliest header containing any fragment wins. For headers {"Date","Latitude"} and fragments
    ''' "time","date", index 0 is returned; -1 means no header matched.
    ''' </summary>
    Private Shared Function FindColumn(asHeaders() As String, ParamArray asParts() As String) As Integer
        For I As Integer = 0 To asHeaders.Length - 1
            For Each sPart As String In asParts
                If asHeaders(I).IndexOf(sPart, StringComparison.OrdinalIgnoreCase) >= 0 Then Return I
            Next
        Next
        Return -1
    End Function

    ''' <summary>
    ''' NaN is returned only when the index is -1 or beyond the row's fields; an unparsable field
    ''' gives 0, since TryParse writes zero on failure.
    ''' </summary>
    Private Shared Function ParseSingle(asFields() As String, aiColumn As Integer) As Single
        Dim fValue As Single = Single.NaN
        If aiColumn >= 0 AndAlso aiColumn < asFields.Length Then
            Single.TryParse(asFields(aiColumn), NumberStyles.Float, CultureInfo.InvariantCulture, fValue)
        End If
        Return fValue
    End Function

    ''' <summary>
    ''' Reads the header, locates the columns, collects the rows into parallel lists, then builds a
    ''' DataFile, converts the coordinates, fills the channels and hands the file to
    ''' CreateMachineSpecificData and Process; the file passes to aoResult only on success.
    ''' </summary>
    Public Overrides Sub ImportData(aFileSourceManager As FileSourceManager, aFileSource As FileSource, aoParameters As FileInitialization,
                                    aoResult As FileImportResult, aoCancelToken As Threading.CancellationToken)
        If aFileSourceManager Is Nothing Then Throw New ArgumentNullException(NameOf(aFileSourceManager))
        If aFileSource Is Nothing Then Throw New ArgumentNullException(NameOf(aFileSource))
        If aoParameters Is Nothing Then Throw New ArgumentNullException(NameOf(aoParameters))
        If aoResult Is Nothing Then Throw New ArgumentNullException(NameOf(aoResult))
        ' The retrieval is waited on synchronously; any result other than Success ends the import
        ' as ReadError before the stream is opened.
        If aFileSourceManager.RetrieveData(aFileSource, False, aoCancelToken).Result <> eFileSourceResult.Success Then
            aoResult.Result = eFileImportResult.ReadError
            Return
        End If
        Dim oFile As DataFile = Nothing
        Try
            ' These six lists stay parallel: a row adds to all of them or to none, so index i in
            ' each describes the same row.
            Dim oTimes As New FixedList(Of Long)(64) With {.AutoExpand = True}
            Dim oX As New FixedList(Of Double)(64) With {.AutoExpand = True}
            Dim oY As New FixedList(Of Double)(64) With {.AutoExpand = True}
            Dim oSpeed As New List(Of Single), oTemperature As New List(Of Single), oValues As New List(Of Single)
            Dim sHeader As String
            Using oReader As New StreamReader(aFileSource.OpenStream(), Text.Encoding.UTF8)
                sHeader = oReader.ReadLine()
                ' The separator is chosen from the header alone: any ';' means semicolons for
                ' every row, otherwise commas. Split ignores quotes, and surrounding quotes and
                ' spaces are trimmed afterwards.
                Dim cSeparator As Char = If(sHeader.Contains(";"), ";"c, ","c)
                Dim asHeaders() As String = sHeader.Split(cSeparator).Select(Function(s) s.Trim(""""c, " "c)).ToArray()
                Dim iTime As Integer = FindColumn(asHeaders, "time", "date")
                Dim iLat As Integer = FindColumn(asHeaders, "lat")
                Dim iLon As Integer = FindColumn(asHeaders, "lon", "lng")
                Dim iSpeed As Integer = FindColumn(asHeaders, "speed")
                Dim iTemp As Integer = FindColumn(asHeaders, "temp")
                ' A Nothing MeasurementColumn gives -1, so ParseSingle yields NaN for every row.
                Dim iValue As Integer = If(MeasurementColumn Is Nothing, -1, FindColumn(asHeaders, MeasurementColumn))
                ' Only time, latitude and longitude are required; speed, temperature and
                ' measurement may be missing.
                If iTime < 0 OrElse iLat < 0 OrElse iLon < 0 Then
                    aoResult.Result = eFileImportResult.InvalidData
                    aoResult.ErrorDetails = "Time, latitude or longitude column missing."
                    Return
                End If
                Do Until oReader.EndOfStream
                    aoCancelToken.ThrowIfCancellationRequested()
                    Dim asFields() As String = oReader.ReadLine().Split(cSeparator).Select(Function(s) s.Trim(""""c, " "c)).ToArray()
                    ' Rows too short for the three required fields are skipped before counting.
                    ' Rows that are long enough but fail to parse are counted in NumDataFound yet
                    ' not collected.
                    If asFields.Length <= Math.Max(iTime, Math.Max(iLat, iLon)) Then Continue Do
                    aoResult.NumDataFound += 1
                    Dim dTime As DateTime
                    Dim dLat, dLon As Double
                    ' Time is parsed with the invariant culture and no zone adjustment, and its
                    ' ticks are stored as read.
                    If Not DateTime.TryParse(asFields(iTime), CultureInfo.InvariantCulture, DateTimeStyles.None, dTime) _
                       OrElse Not Double.TryParse(asFields(iLat), NumberStyles.Float, CultureInfo.InvariantCulture, dLat) _
                       OrElse Not Double.TryParse(asFields(iLon), NumberStyles.Float, CultureInfo.InvariantCulture, dLon) Then Continue Do
                    oTimes.Add(dTime.Ticks)
                    ' Latitude becomes Y and longitude becomes X, the order ProcessCoordinates
                    ' receives them in.
                    oY.Add(dLat)
                    oX.Add(dLon)
                    oSpeed.Add(ParseSingle(asFields, iSpeed))
                    oTemperature.Add(ParseSingle(asFields, iTemp))
                    oValues.Add(ParseSingle(asFields, iValue))
                Loop
            End Using
            ' A header-only file, or one where no row parsed, ends as NoData before any DataFile
            ' exists.
            If oTimes.Count = 0 Then
                aoResult.Result = eFileImportResult.NoData
                Return
            End If
            ' From here every exit except success relies on the Finally block to dispose oFile,
            ' including the early Return below.
            oFile = New DataFile(MappingPath)
            With oFile
                .MachineCategory.SetValue(Category)
                .CoverageType.SetValue(eCoverageType.RawData)
                .OriginalHeaders.SetValue(sHeader)
                ' Converts the degree lists into Easting and Northing using aoParameters; on
                ' failure the partly filled file is disposed in Finally.
                If Not ProcessCoordinates(oX, oY, .Easting, .Northing, aoParameters, oFile) Then
                    aoResult.Result = eFileImportResult.CoordinateProcessingFailed
                    Return
                End If
                .Timestamp.SetValues(oTimes.AsSegment())
                .Speed.NumericInfo.InitializeUnits(eUnit.MetersPerHour, eUnit.MetersPerHour, eUnit.KilometerPerHour)
                .Speed.SetValues(oSpeed.ToArray(), eUnit.KilometerPerHour)
                ' Without a temperature column every entry is NaN, and SurfaceTemperature is left
                ' unset.
                If oTemperature.Any(Function(v) Not Single.IsNaN(v)) Then .SurfaceTemperature.SetValues(oTemperature.ToArray(), eUnit.Celsius)
                If MeasurementColumn IsNot Nothing Then .DataSourceAsSingle(Measurement).SetValues(oValues.ToArray())
                ' Every row gets the same ID, the one the lookup table returns for the none item;
                ' DesignName follows the same pattern.
                .MachineID.SetValues(Arrays.Repeat(.Timestamp.Length, LookupTables(eLookupTable.Machine).Add(Norrilia.Languages.Strings.NoneItem)))
                .DesignName.SetValues(Arrays.Repeat(.Timestamp.Length, LookupTables(eLookupTable.DesignName).Add(Norrilia.Languages.Strings.NoneItem)))
                If Category = eMachineCategory.PavingThermalProfiler Then
                    ' As the other paver readers give them: a row ID and row position per line, and a
                    ' footprint, which the file tells only by the mean distance between its rows.
                    Dim aX() As Double = .Easting.GetValues(), aY() As Double = .Northing.GetValues()
                    ' Row IDs run 0 to n-1 in file order, and the converted positions are also
                    ' kept as the recorded positions.
                    .OriginalIndex.SetValues(Arrays.CreateSequentialArrayInt32(0, aX.Length))
                    .RecordedEasting.SetValues(aX)
                    .RecordedNorthing.SetValues(aY)
                    ' fRow is the mean distance between consecutive positions. For points 3 m and
                    ' then 5 m apart, (3+5)/2 = 4 m, used as both sample length and width. With
                    ' one point the range is empty and Math.Max keeps the divisor at 1, so fRow is
                    ' 0.
                    Dim fRow As Single = CSng(Enumerable.Range(1, aX.Length - 1).Sum(Function(i) LORDATIX.Geometry.GeometryUtils.LineLength(aX(i - 1), aY(i - 1), aX(i), aY(i))) / Math.Max(1, aX.Length - 1))
                    .SampleLength.SetValue(fRow, eUnit.Meter)
                    .SampleWidth.SetValue(fRow, eUnit.Meter)
                End If
            End With
            ' Both steps must return True. Clearing oFile after handing it to aoResult stops
            ' Finally from disposing the returned file.
            If CreateMachineSpecificData(oFile) AndAlso Process(oFile) Then
                aoResult.NumImported = oFile.Timestamp.Length
                aoResult.Result = eFileImportResult.Success
                aoResult.File = oFile
                oFile = Nothing
            Else
                aoResult.Result = eFileImportResult.Failed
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

End Class

''' <summary>Volvo compactor CSV (first line holds "LastEDV"): EDV values.</summary>
Public NotInheritable Class VolvoReader
    Inherits CsvColumnReader
    Public Sub New(aoLookupTables As LookupTables, aMappingPath As String)
        MyBase.New(aoLookupTables, aMappingPath)
    End Sub
    Protected Overrides ReadOnly Property Category As eMachineCategory = eMachineCategory.Compactor
    ''' <summary>
    ''' Matched as a case-insensitive substring like every other header, so the first header
    ''' containing "lastedv" is used.
    ''' </summary>
    Protected Overrides ReadOnly Property MeasurementColumn As String = "LastEDV"
    Protected Overrides ReadOnly Property Measurement As eDataSource = eDataSource.EdvIcmv
End Class

''' <summary>Vögele paver CSV (first line holds "Installation temperature"): mat temperature.</summary>
Public NotInheritable Class VogeleReader
    Inherits CsvColumnReader
    Public Sub New(aoLookupTables As LookupTables, aMappingPath As String)
        MyBase.New(aoLookupTables, aMappingPath)
    End Sub
    Protected Overrides ReadOnly Property Category As eMachineCategory = eMachineCategory.PavingThermalProfiler
    ''' <summary>
    ''' Nothing means no measurement channel is written, and Measurement is then never read.
    ''' </summary>
    Protected Overrides ReadOnly Property MeasurementColumn As String = Nothing
    Protected Overrides ReadOnly Property Measurement As eDataSource = eDataSource.None
End Class

''' <summary>Trimble compactor CSV (any other CSV): CMV values.</summary>
Public NotInheritable Class TrimbleReader
    Inherits CsvColumnReader
    Public Sub New(aoLookupTables As LookupTables, aMappingPath As String)
        MyBase.New(aoLookupTables, aMappingPath)
    End Sub
    Protected Overrides ReadOnly Property Category As eMachineCategory = eMachineCategory.Compactor
    ''' <summary>
    ''' Any header containing "cmv" in any case matches, and the earliest one is taken.
    ''' </summary>
    Protected Overrides ReadOnly Property MeasurementColumn As String = "CMV"
    Protected Overrides ReadOnly Property Measurement As eDataSource = eDataSource.TrimbleIcmv
End Class
