Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Threading
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.GeoFramework
Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports Norrilia.Languages

''' <summary>
''' Provides the functionality to read Dynapac .rtl data files that contain compaction data for rollers ("all passes").
''' </summary>
Public NotInheritable Class DynapacReader
  Inherits DataFileReaderBase

  ''' <summary>
  ''' Indexed directly by eColumn values. A slot stays Nothing when its title is missing from the
  ''' column line, so optional columns are tested for Nothing before use.
  ''' </summary>
  Private mColumns() As ColumnInfo
  ''' <summary>
  ''' This is a structure, so header values are written into this field in place.
  ''' </summary>
  Private moFileHeaderInfo As HeaderInfo
  ''' <summary>
  ''' Timestamps must match this format exactly, including three fractional-second digits. A
  ''' mismatch throws, and ImportData reports it as EncodingError.
  ''' </summary>
  Private Const csTimestampFormat As String = "yyyy-MM-dd HH:mm:ss.fff"

  Public Sub New( _
    ByVal aoLookupTables As LookupTables, _
    ByVal aMappingPath As String)
    MyBase.New(aoLookupTables, aMappingPath)

    AllPassesVersion = 4
    AllPassesProcessorVersion = 9
    FinalCoverageVersion = 4
    FCProcessorVersion = 21
  End Sub

  ''' <summary>
  ''' The values are slots in mColumns, which holds indexes 0 to 15, so any new member must stay
  ''' within that range.
  ''' </summary>
  Private Enum eColumn As Integer
    Timestamp = 1
    MachineID = 2
    Temperature = 3
    Easting = 4
    Northing = 5
    Direction = 7
    Speed = 8
    CompMode = 9
    Frequency = 10
    Amplitude = 11
    ICMV = 12
    LayerID = 13
    MachineModel = 14
    GPSQuality = 15
  End Enum

  Public Overrides Sub DetermineFileType( _
    ByVal aFileSourceManager As FileSourceManager, _
    ByVal aFileSource As FileSource)
    If aFileSourceManager Is Nothing Then
      Throw New ArgumentNullException("aFileSourceManager")
    ElseIf aFileSource Is Nothing Then
      Throw New ArgumentNullException("aFileSource")
    End If

    If aFileSourceManager.RetrieveData(aFileSource, False, Nothing).Result = eFileSourceResult.Available Then
      ' Set before scanning, so a file without a "Type of file:" entry gets no minor type here.
      aFileSource.MajorTypeID = eMajorFileTypes.ElevationMonitored

      Dim lsLine As String

      Using loReader As StreamReader = New StreamReader(aFileSource.OpenStream, Encoding.UTF8)

        Do
          'Look for the file type and begin of data.
          lsLine = loReader.ReadLine
          If lsLine Is Nothing Then Exit Sub

          ' Header labels must fill the whole line. Case is ignored but surrounding spaces are
          ' not.
          Select Case lsLine.ToUpperInvariant
            Case "TYPE OF FILE:"
              'This entry determines the minor type as shown by the line after "Type of file:".
              'Read the next line and examine the contents.
              lsLine = loReader.ReadLine
              Select Case lsLine.ToUpperInvariant
                Case "ALL PASSES"
                  aFileSource.MinorTypeID = eMinorFileTypes.AllPasses
                Case Else
                  'Do not import.
              End Select
            Case "BEGIN OF DATA"
              'No point in further reading.
              Exit Sub
          End Select
        Loop Until loReader.EndOfStream
      End Using
    End If
  End Sub

  Public Overrides Sub ImportData( _
    ByVal aFileSourceManager As FileSourceManager, _
    ByVal aFileSource As FileSource, _
    ByVal aoParameters As FileInitialization, _
    ByVal aoResult As FileImportResult, _
    ByVal aoCancelToken As CancellationToken)
    Dim loData As DataStorage = Nothing

    If aFileSourceManager Is Nothing Then
      Throw New ArgumentNullException("aFileSourceManager")
    ElseIf aFileSource Is Nothing Then
      Throw New ArgumentNullException("aFileSource")
    ElseIf aoParameters Is Nothing Then
      Throw New ArgumentNullException("aoParameters")
    ElseIf aoResult Is Nothing Then
      Throw New ArgumentNullException("aoResult")
    End If

    Try
      If aFileSourceManager.RetrieveData(aFileSource, False, aoCancelToken).Result = eFileSourceResult.Available Then
        Using loReader As StreamReader = New StreamReader(aFileSource.OpenStream, Encoding.UTF8)
          ' This must run first. It consumes everything up to "Begin of data" and fills mColumns,
          ' which ReadAllPasses indexes into.
          ReadHeaders(loReader)
          If aFileSource.MinorTypeID = eMinorFileTypes.AllPasses Then
            loData = ReadAllPasses(loReader, aFileSource.UncompressedLength, aoResult)
          End If
        End Using

        'Add the data.
        aoResult.File = New DataFile(MappingPath)
        aoResult.File.MachineCategory.SetValue(eMachineCategory.Roller)
        aoResult.File.CoverageType.SetValue(aFileSource.MinorTypeID)
        aoResult.File.Name.SetValue(aoResult.File.CoverageType.ToString)
        AddDataToFile(aoResult.File, loData, aoParameters, aoResult)
      End If
    Catch loEx As Exception
      ' Any failure while reading or parsing, such as a malformed number or timestamp, ends up
      ' here with the exception attached. The argument checks above still throw.
      aoResult.Result = eFileImportResult.EncodingError
      aoResult.Exception = loEx
    End Try
  End Sub

  Public Overrides Function CreateImportSettings( _
    ByVal aFileSourceManager As FileSourceManager, _
    ByVal aFileSource As FileSource) As FileInitialization
    Dim lsLine As String
    Dim lsNext As String

    If aFileSourceManager Is Nothing Then
      Throw New ArgumentNullException("aFileSourceManager")
    ElseIf aFileSource Is Nothing Then
      Throw New ArgumentNullException("aFileSource")
    End If

    ' Stored settings take precedence, and the file is scanned only when none exist.
    CreateImportSettings = ReadImportSettings(aFileSource)
    If CreateImportSettings Is Nothing Then
      CreateImportSettings = New FileInitialization

      If aFileSourceManager.RetrieveData(aFileSource, False, Nothing).Result = eFileSourceResult.Available Then

        Using loReader As StreamReader = New StreamReader(aFileSource.OpenStream, Encoding.UTF8)
          Do
            'Look for the coordinate system, the unit and begin of data.
            lsLine = loReader.ReadLine
            ' Exiting here returns the settings gathered so far.
            If lsLine Is Nothing Then Exit Function

            Select Case lsLine.ToUpperInvariant
              Case "EPSG CODE, COORDINATE SYSTEM:"
                'Next line contains coordinate system info.
                lsNext = loReader.ReadLine
                If lsNext Is Nothing Then Exit Function
                ParseCoordinateSystem(lsNext, CreateImportSettings)
              Case "UNIT:"
                lsNext = loReader.ReadLine
                If lsNext Is Nothing Then Exit Function
                lsNext = lsNext.ToUpperInvariant
                ' The unit line is compared untrimmed. Any other text leaves DistanceUnit at its
                ' default.
                If lsNext.Equals("Metric", StringComparison.OrdinalIgnoreCase) Then
                  CreateImportSettings.DistanceUnit = eUnit.Meter
                ElseIf lsNext.Equals("Imperial ft int.", StringComparison.OrdinalIgnoreCase) Then
                  CreateImportSettings.DistanceUnit = eUnit.Foot
                ElseIf lsNext.Equals("Imperial ft US", StringComparison.OrdinalIgnoreCase) Then
                  CreateImportSettings.DistanceUnit = eUnit.USSurveyFoot
                End If
              Case "BEGIN OF DATA"
                'No need to read the rest.
                Exit Do
            End Select
          Loop Until loReader.EndOfStream
        End Using
      End If
    End If
  End Function

  Public Overrides Function Process( _
    ByVal aDataFile As DataFile) As Boolean
    If aDataFile Is Nothing Then
      Throw New ArgumentNullException("aDataFile")
    Else
      aDataFile.CalculateImpacts()
      Process = MyBase.Process(aDataFile)
    End If
  End Function

#Region " Private methods "

  ''' <summary>
  ''' Get the index of a specific column. We don't cache these as there
  ''' is some evidence that the order can change.
  ''' </summary>
  ''' <param name="asLine">The header line.</param>
  ''' <remarks></remarks>
  Private Sub DetectColumns(ByVal asLine As String)
    Dim lasTitles() As String

    'Initialize the columns array.
    mColumns = New ColumnInfo(15) {}

    ' mColumns has sixteen slots so eColumn values up to 15 can serve as indexes. Titles are split
    ' on every comma and matched case-sensitively.
    lasTitles = asLine.Split(","c)
    AddColumn(lasTitles, "LocalDateTime", eColumn.Timestamp)
    AddColumn(lasTitles, "MachineModel", eColumn.MachineModel)
    AddColumn(lasTitles, "MachineID", eColumn.MachineID)
    AddColumn(lasTitles, "Easting", eColumn.Easting)
    AddColumn(lasTitles, "Northing", eColumn.Northing)
    AddColumn(lasTitles, "DrivingDirection", eColumn.Direction)
    AddColumn(lasTitles, "Speed", eColumn.Speed)
    AddColumn(lasTitles, "Amplitude", eColumn.Amplitude)
    AddColumn(lasTitles, "Frequency", eColumn.Frequency)
    AddColumn(lasTitles, "GNSSQuality", eColumn.GPSQuality)
    AddColumn(lasTitles, "Temperature", eColumn.Temperature)
    ' The ICMV title comes from the "Compaction Meter data:" header. Without that header the name
    ' is Nothing and this slot stays empty.
    AddColumn(lasTitles, moFileHeaderInfo.ICMVHeaderName, eColumn.ICMV)

    'Add units to a few properties.
    If Not mColumns(eColumn.Amplitude) Is Nothing Then
      ' With no "Unit:" header, UsingMetric stays False, so imperial units apply.
      If moFileHeaderInfo.UsingMetric Then
        mColumns(eColumn.Amplitude).Unit = eUnit.Millimeter
      Else
        mColumns(eColumn.Amplitude).Unit = eUnit.Inch
      End If
    End If

    If Not mColumns(eColumn.Frequency) Is Nothing Then
      If moFileHeaderInfo.UsingMetric Then
        mColumns(eColumn.Frequency).Unit = eUnit.HertzUS
      Else
        mColumns(eColumn.Frequency).Unit = eUnit.VibrationsPerMinute
      End If
    End If

    If Not mColumns(eColumn.Speed) Is Nothing Then
      If moFileHeaderInfo.UsingMetric Then
        mColumns(eColumn.Speed).Unit = eUnit.KilometerPerHour
      Else
        mColumns(eColumn.Speed).Unit = eUnit.MilePerHour
      End If
    End If

    If Not mColumns(eColumn.Temperature) Is Nothing Then
      If moFileHeaderInfo.UsingMetric Then
        mColumns(eColumn.Temperature).Unit = eUnit.Celsius
      Else
        mColumns(eColumn.Temperature).Unit = eUnit.Fahrenheit
      End If
    End If
  End Sub

  Private Sub AddColumn( _
    ByVal asHeaders() As String, _
    ByVal asMatch As String, _
    ByVal aiColumn As eColumn)
    ' The first matching title wins, and later duplicates are ignored.
    For liCount As Integer = 0 To asHeaders.Length - 1 Step 1
      If String.Equals(asHeaders(liCount), asMatch, StringComparison.Ordinal) Then
        mColumns(aiColumn) = New ColumnInfo(liCount)
        Exit For
      End If
    Next
  End Sub

  Private Sub ReadHeaders(ByVal aoReader As StreamReader)
    Dim lsLine As String
    Dim liNumMachines As Integer
    Dim liStandardOffset As Integer
    Dim lasMachines() As String
    Dim liModelColumn As Integer
    Dim liSerialNoColumn As Integer
    Dim lsColumnList As String

    ' lsColumnList always holds the line before the current one. When "Begin of data" is reached,
    ' it therefore holds the column title line; a blank line in that position yields no columns.
    lsLine = String.Empty
    Do
      lsColumnList = lsLine
      lsLine = aoReader.ReadLine
      If String.IsNullOrEmpty(lsLine) Then
        lsLine = String.Empty
      ElseIf lsLine.Equals("Unit:", StringComparison.OrdinalIgnoreCase) Then
        ' Anything other than "Metric", including both imperial variants, counts as non-metric.
        moFileHeaderInfo.UsingMetric = aoReader.ReadLine.Trim.Equals("Metric", StringComparison.OrdinalIgnoreCase)
      ElseIf lsLine.Equals("Compaction Meter data:", StringComparison.OrdinalIgnoreCase) Then
        moFileHeaderInfo.ICMVHeaderName = aoReader.ReadLine.Trim
        ' Matched case-sensitively. Any other name leaves ICMVName unset, and AddDataToFile then
        ' writes no ICMV data source.
        Select Case moFileHeaderInfo.ICMVHeaderName
          Case "CMV"
            moFileHeaderInfo.ICMVName = "Dynapac CMV"
          Case "E-VIB1"
            moFileHeaderInfo.ICMVName = "Dynapac E-VIB1"
          Case "E-VIB2"
            moFileHeaderInfo.ICMVName = "Dynapac E-VIB2"
        End Select
      ElseIf lsLine.Equals("Grid Cell Resolution:", StringComparison.OrdinalIgnoreCase) Then
        ' Parsed with the invariant format, so "0.5" gives 0.5 and a comma decimal throws.
        moFileHeaderInfo.GridSize = Single.Parse(aoReader.ReadLine.Trim, NumberFormatInfo.InvariantInfo)
      ElseIf lsLine.StartsWith("Number of machines that has been used:", StringComparison.OrdinalIgnoreCase) Then
        ' The count must come before the machine list. Otherwise it is 0 and no machine lines are
        ' consumed.
        liNumMachines = Integer.Parse(aoReader.ReadLine, NumberFormatInfo.InvariantInfo)
      ElseIf lsLine.StartsWith("Machines working on the project:", StringComparison.OrdinalIgnoreCase) Then

        'Find out how many characters have to be skipped due to the partly labelling.
        liStandardOffset = lsLine.IndexOf(":", StringComparison.Ordinal)
        ' Spaces are removed before matching, so " model, serial no" becomes "model" and
        ' "serialno". The lookup that follows is case-sensitive.
        lasMachines = lsLine.Substring(liStandardOffset + 1).Replace(" ", String.Empty).Split(","c)
        liModelColumn = Array.IndexOf(Of String)(lasMachines, "model")
        liSerialNoColumn = Array.IndexOf(Of String)(lasMachines, "serialno")

        'Read the next lines and split them.
        'Add the machine model with the numbers to our lookup table.
        For X As Integer = 1 To liNumMachines Step 1
          lasMachines = aoReader.ReadLine.Split(","c)
          ' The key takes the "<model> - <serial>" form that ReadAllPasses builds for each record.
          Me.LookupTables(eLookupTable.MachineIDs).Add(lasMachines(liModelColumn).Trim & " - " & lasMachines(liSerialNoColumn).Trim)
        Next
      ElseIf lsLine.Equals("Begin of data", StringComparison.OrdinalIgnoreCase) Then
        'No need to read the rest.
        Exit Do
      End If
    Loop Until aoReader.EndOfStream
    ' This runs whether the loop ended at "Begin of data" or at the end of the stream.
    DetectColumns(lsColumnList)
  End Sub

  Private Function ReadAllPasses( _
    ByVal aoReader As StreamReader, _
    ByVal aiStreamLength As Long, _
    ByVal aoResult As FileImportResult) As DataStorage
    ' Column indexes from the header must stay below 40, the size of this array.
    Dim lasValues(39) As String
    Dim loSplitter As StringSplitter
    Dim lsName As String
    Dim lsID As String
    Dim liMachineID As Integer
    Dim lsBuild As String = Nothing
    Dim loNFI As NumberFormatInfo
    Dim loDTFI As DateTimeFormatInfo
    Dim loData As DataStorage

    loDTFI = DateTimeFormatInfo.InvariantInfo
    loNFI = NumberFormatInfo.InvariantInfo
    loSplitter = New StringSplitter(lasValues, ","c)
    Dim loMachineIDs = Me.LookupTables(eLookupTable.MachineIDs)
    ' The first data row is read before the loop. Its length goes to CountRows, whose result is
    ' only a starting capacity, because Increment grows the lists when more rows arrive.
    lsName = aoReader.ReadLine

    'Intitialize variables and the data storage array.
    loData = New DataStorage(CountRows(aoReader.BaseStream, aiStreamLength, lsName.Length))

    'Work through the rest of the file.
    Do
      loSplitter.Split(lsName)
      ' Counts every row read, including rows skipped for GNSS quality.
      aoResult.NumDataFound += 1

      'Skip the records with GNSS quality 0.
      If Not String.Equals(lasValues(mColumns(eColumn.GPSQuality).Index), "0", StringComparison.Ordinal) Then
        ' Only the exact text "0" is skipped, so an empty quality is kept. Increment comes before
        ' the Adds so the storage has room for this record.
        loData.Increment()
        loData.Timestamp.Add(Date.ParseExact(lasValues(mColumns(eColumn.Timestamp).Index), csTimestampFormat, loDTFI).Ticks)

        loData.Northing.Add(Double.Parse(lasValues(mColumns(eColumn.Northing).Index), loNFI))
        loData.Easting.Add(Double.Parse(lasValues(mColumns(eColumn.Easting).Index), loNFI))
        loData.Speed.Add(Single.Parse(lasValues(mColumns(eColumn.Speed).Index), loNFI))

        'Look up the model and id.
        lsID = lasValues(mColumns(eColumn.MachineModel).Index) & " - " & lasValues(mColumns(eColumn.MachineID).Index)
        ' Consecutive rows usually share a machine, so the lookup runs again only when the key
        ' changes. The ID returned by Add is reused for the following rows.
        If Not String.Equals(lsID, lsBuild, StringComparison.Ordinal) Then
          lsBuild = lsID
          liMachineID = Me.LookupTables(eLookupTable.MachineIDs).Add(lsID)
        End If
        loData.MachineID.Add(liMachineID)


        'Check if the roller direction is available.
        'It could be missing in a RTL file from Siteview.
        If (Not mColumns(eColumn.Direction) Is Nothing) Then
          ' The direction list is filled only when the column exists. Otherwise it stays empty,
          ' which AddDataToFile tests for.
          lsID = lasValues(mColumns(eColumn.Direction).Index)
          loData.RollerDirection.Add(CByte(DirectionFromString(lsID)))
        End If

        'Based on the ICMV, validate if there is compaction mode data. An empty ICMV value should also mean 
        'the rest is empty and we should add an empty value for all data. A missing ICMV column counts as empty.
        lsID = If(mColumns(eColumn.ICMV) Is Nothing, Nothing, lasValues(mColumns(eColumn.ICMV).Index))

        'Note: it is very important that compaction mode and ICMV are set at the same time for every single record!
        If String.IsNullOrEmpty(lsID) Then
          ' Amplitude and frequency get NaN here even if their columns hold values.
          loData.CompactionMode.Add(eCompactionMode.Undetermined)
          loData.ICMV.Add(Single.NaN)
          loData.Amplitude.Add(Single.NaN)
          loData.Frequency.Add(Single.NaN)
        Else
          loData.CompactionMode.Add(eCompactionMode.CESV)

          'Get the ICMV value itself.
          loData.ICMV.Add(Single.Parse(lsID, CultureInfo.InvariantCulture))

          'Get the amplitude and frequency.
          'There's evidence that these values can be empty.
          If Not mColumns(eColumn.Amplitude) Is Nothing Then
            lsID = lasValues(mColumns(eColumn.Amplitude).Index)
            If String.IsNullOrEmpty(lsID) Then
              loData.Amplitude.Add(Single.NaN)
            Else
              loData.Amplitude.Add(Single.Parse(lsID, loNFI))
            End If
          Else
            loData.Amplitude.Add(Single.NaN)
          End If
          If Not mColumns(eColumn.Frequency) Is Nothing Then
            lsID = lasValues(mColumns(eColumn.Frequency).Index)
            If String.IsNullOrEmpty(lsID) Then
              loData.Frequency.Add(Single.NaN)
            Else
              loData.Frequency.Add(Single.Parse(lsID, loNFI))
            End If
          Else
            loData.Frequency.Add(Single.NaN)
          End If
        End If

        'Get the temperature.
        If Not mColumns(eColumn.Temperature) Is Nothing Then
          lsID = lasValues(mColumns(eColumn.Temperature).Index)
          If String.IsNullOrEmpty(lsID) Then
            loData.Temperature.Add(Single.NaN)
          Else
            loData.Temperature.Add(Single.Parse(lsID, loNFI))
          End If
        End If
      End If

      ' Reaching the end of the stream also ends the loop when no "End of data" line is present.
      ' That line itself is never parsed.
      If aoReader.EndOfStream Then Exit Do

      lsName = aoReader.ReadLine
    Loop Until String.Equals(lsName, "End of data", StringComparison.OrdinalIgnoreCase)

    Return loData
  End Function

  Private Sub AddDataToFile( _
    ByVal aoFile As DataFile, _
    ByVal aoData As DataStorage, _
    ByVal aInitialization As FileInitialization, _
    ByVal aoResult As FileImportResult)
    Dim lbValid As Boolean

    ' Empty when no row was kept, for example when every row had GNSS quality 0.
    If aoData.Timestamp.Count = 0 Then
      aoResult.Result = eFileImportResult.NoData
      Exit Sub
    End If

    If ProcessCoordinates(aoData.Easting, aoData.Northing, aoFile.Easting, aoFile.Northing, aInitialization, aoFile) Then
      'This information must be in the file. At least in SiteManager, it is not available for compaction.
      aoFile.SampleLength.SetValue(moFileHeaderInfo.GridSize, eUnit.Meter)
      aoFile.SampleWidth.SetValue(moFileHeaderInfo.GridSize, eUnit.Meter)

      aoFile.Timestamp.SetValues(aoData.Timestamp.AsSegment())
      ' These must match the names accepted in ReadHeaders. Any other name, or a missing ICMV column,
      ' writes no ICMV source.
      Select Case If(mColumns(eColumn.ICMV) Is Nothing, Nothing, moFileHeaderInfo.ICMVHeaderName)
        Case "CMV"
          aoFile.DataSourceAsSingle(eDataSource.DynapacIcmv).SetValues(aoData.ICMV.AsSegment(), mColumns(eColumn.ICMV).Unit)
        Case "E-VIB1"
          aoFile.DataSourceAsSingle(eDataSource.DynapacEvib1Icmv).SetValues(aoData.ICMV.AsSegment(), mColumns(eColumn.ICMV).Unit)
        Case "E-VIB2"
          aoFile.DataSourceAsSingle(eDataSource.DynapacEvib2Icmv).SetValues(aoData.ICMV.AsSegment(), mColumns(eColumn.ICMV).Unit)
      End Select
      ' A missing amplitude or frequency column writes no source.
      If Not mColumns(eColumn.Frequency) Is Nothing Then aoFile.Frequency.SetValues(aoData.Frequency.AsSegment(), mColumns(eColumn.Frequency).Unit)
      If Not mColumns(eColumn.Amplitude) Is Nothing Then aoFile.Amplitude.SetValues(aoData.Amplitude.AsSegment(), mColumns(eColumn.Amplitude).Unit)

      'Initialize the units of speed because we now use enumerations which do not have relations.
      aoFile.Speed.NumericInfo.InitializeUnits(eUnit.MilePerHour, eUnit.MilePerHour, eUnit.KilometerPerHour)
      aoFile.Speed.SetValues(aoData.Speed.AsSegment(), mColumns(eColumn.Speed).Unit)

      aoFile.CompactionMode.SetValues(aoData.CompactionMode.AsSegment)
      aoFile.MachineID.SetValues(aoData.MachineID.AsSegment())

      'Dynapac data does not exist per layer -> use the default layer.
      aoFile.DesignName.SetValues(Arrays.Repeat(Of Integer)(aoFile.Timestamp.Length, Me.LookupTables(eLookupTable.Layers).Add(Strings.None)))

      'Add roller direction information if available.
      If aoData.RollerDirection.Count <> 0 Then
        aoFile.RollerDirection.SetValues(aoData.RollerDirection.AsSegment)
      End If

      'Check if temperature is available. If so, get the values.
      lbValid = False
      ' Temperature is written only if at least one value is a number. A missing column or
      ' all-empty values leave it unset.
      For Each lfValue As Single In aoData.Temperature.AsSegment
        If Not Single.IsNaN(lfValue) Then
          lbValid = True
          Exit For
        End If
      Next
      If lbValid Then
        aoFile.SurfaceTemperature.SetValues(aoData.Temperature.AsSegment(), mColumns(eColumn.Temperature).Unit)
      End If

      ' A processing failure is also reported as InvalidCoordinateSystem, and NumImported is set
      ' only on success.
      If Process(aoFile) Then
        aoResult.NumImported = aoFile.Timestamp.Length
        aoResult.Result = eFileImportResult.Success
      Else
        aoResult.Result = eFileImportResult.InvalidCoordinateSystem
      End If
    Else
      aoResult.Result = eFileImportResult.InvalidCoordinateSystem
    End If
  End Sub

#Region " Static methods "

  ''' <summary>
  ''' Single letters are matched case-insensitively. Empty or unknown text gives None.
  ''' </summary>
  Private Shared Function DirectionFromString(ByVal Value As String) As eRollerDirection
    If String.Equals(Value, "F", StringComparison.OrdinalIgnoreCase) Then
      Return eRollerDirection.Forward
    ElseIf String.Equals(Value, "R", StringComparison.OrdinalIgnoreCase) Then
      Return eRollerDirection.Reverse
    ElseIf String.Equals(Value, "N", StringComparison.OrdinalIgnoreCase) Then
      Return eRollerDirection.Neutral
    Else
      Return eRollerDirection.None
    End If
  End Function

  Private Shared Sub ParseCoordinateSystem(ByVal asText As String, ByVal aInit As FileInitialization)
    Dim liEPSG As Integer
    Dim loSRS As SpatialReferenceSystem = Nothing
    Dim lasParts() As String
    Dim lsZone As String

    ' The expected form is "<code>, <description>". A line without a comma goes straight to the
    ' UTM check.
    lasParts = asText.Split(","c)
    If lasParts.Length > 1 Then
      'An EPSG code is available.
      If Integer.TryParse(lasParts(0), Globalization.NumberStyles.Integer, NumberFormatInfo.InvariantInfo, liEPSG) Then
        ' When no EPSG entry exists, the same number is tried as an ESRI code.
        loSRS = KnownSpatialReferences.Find("EPSG", liEPSG)
        If loSRS Is Nothing Then
          loSRS = KnownSpatialReferences.Find("ESRI", liEPSG)
        End If
      End If
    End If

    ' If nothing matches, PrimarySRS keeps its current value.
    If loSRS Is Nothing Then
      'Try UTM.
      If asText.IndexOf("UTM", StringComparison.OrdinalIgnoreCase) <> -1 Then
        'UTM zone is located at the end, before the hemisphere letter.
        'Example:
        'UTM WGS84 - Zone: 13 N 
        asText = asText.TrimEnd()
        lsZone = asText.Remove(asText.Length - 1).TrimEnd()
        Integer.TryParse(lsZone.Substring(lsZone.Length - 2).Trim, Globalization.NumberStyles.Integer, NumberFormatInfo.InvariantInfo, liEPSG)
        ' Trailing spaces are dropped, and the zone is taken from the two characters before the
        ' last one and any spaces there. "Zone: 13 N" and "Zone: 13N" give 13, and "Zone: 5N" gives
        ' " 5", trimmed to 5. A failed parse yields 0, so no SRS is set.
        If liEPSG > 0 Then
          'Determine the northern or southern hemisphere.
          If asText.EndsWith("N", StringComparison.OrdinalIgnoreCase) Then
            ' Any last non-blank character other than N, in either case, selects the southern
            ' hemisphere.
            aInit.PrimarySRS = KnownSpatialReferences.FromUTMZoneID(liEPSG, eHemisphere.North)
          Else
            aInit.PrimarySRS = KnownSpatialReferences.FromUTMZoneID(liEPSG, eHemisphere.South)
          End If
        End If
      End If
    Else
      aInit.PrimarySRS = loSRS
    End If
  End Sub

#End Region

#End Region

#Region " Helper Types "

  ''' <summary>
  ''' Parallel lists with one entry per kept record. All are resized together so they share one
  ''' capacity.
  ''' </summary>
  Private NotInheritable Class DataStorage
    Public Timestamp As New FixedList(Of Long)
    Public Northing As New FixedList(Of Double)
    Public Easting As New FixedList(Of Double)
    Public ICMV As New FixedList(Of Single)
    Public Amplitude As New FixedList(Of Single)
    Public Frequency As New FixedList(Of Single)
    Public Speed As New FixedList(Of Single)
    Public Temperature As New FixedList(Of Single)
    Public RollerDirection As New FixedList(Of Byte)
    Public CompactionMode As New FixedList(Of Byte)
    Public MachineID As New FixedList(Of Integer)
    Public LayerID As New FixedList(Of Integer)
    Private mCapacity As Integer
    Private mLength As Integer

    Public Sub New(ByVal aiInitialCapacity As Integer)
      mCapacity = aiInitialCapacity
      ResizeToCapacity()
    End Sub

    Public Sub Increment()
      If mLength = mCapacity Then
        ' Grows capacity by 20%; for example, 1000 becomes 1200.
        mCapacity = Math.Max(mCapacity + 1, Convert.ToInt32(1.2 * mCapacity))
        ResizeToCapacity()
      End If
      mLength += 1
    End Sub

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
      MachineID.Resize(mCapacity)
      LayerID.Resize(mCapacity)
    End Sub
  End Class

  ''' <summary>
  ''' Defaults are non-metric, a grid size of 0, and Nothing for both names.
  ''' </summary>
  Private Structure HeaderInfo
    Friend UsingMetric As Boolean
    Friend GridSize As Single
    Friend Property ICMVHeaderName As String
    Friend Property ICMVName As String
  End Structure

#End Region

End Class
