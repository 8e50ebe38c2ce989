''' <summary>
''' Imports semicolon-separated Telvorix intelligent compaction logs into DataFile objects.
''' DetermineFileType and CreateImportSettings scan the header lines up to the "Datetime" column
''' row, picking the log or grid coverage type, drum width and EPSG reference system. ImportData
''' calls ReadData, which parses the header block, maps the column row into ColumnInfos through
''' DetectColumns, and fills a DataStorage with one entry per row whose GNSS quality is not "0".
''' AddDataToFile copies those lists into a new DataFile, reprojects the coordinates and runs
''' Process. ColumnInfos is instance state written by ReadData and read again by AddDataToFile, so
''' both must run in that order within one import.
''' </summary>
Public NotInheritable Class TelvorixICReader

  Inherits DataFileReaderBase

  ''' <summary>
  ''' Parsed with the invariant date format, so the file's timestamps must match this pattern
  ''' exactly, milliseconds included, or Date.ParseExact throws and the whole import fails.
  ''' </summary>
  Const csTimestampFormat As String = "yyyyMMddHHmmss.fff"

  Public Sub New(ByVal aoLookupTables As LookupTables, ByVal aMappingPath As String)
    MyBase.New(aoLookupTables, aMappingPath)
    Me.AllPassesVersion = 2
    Me.AllPassesProcessorVersion = 9
  End Sub

  ''' <summary>
  ''' Values are used directly as indexes into ColumnInfos, so gaps in the numbering simply leave
  ''' unused slots; each value must stay below the array size set in DetectColumns.
  ''' </summary>
  Private Enum eColumn
    Timestamp = 1
    MachineID = 2
    Temperature = 3
    Easting = 4
    Northing = 5
    Speed = 8
    CompMode = 9
    Frequency = 10
    Amplitude = 11
    ICMV = 12
    MachineName = 14
    GPSQuality = 15
    BounceLevel = 16
  End Enum

  ''' <summary>
  ''' One slot per eColumn value, each holding the zero-based field position of a matched header, or
  ''' Nothing when the file lacks that column; rebuilt on every ReadData call.
  ''' </summary>
  Private ColumnInfos As ColumnInfo()

  Public Overrides Sub DetermineFileType(ByVal aFileSourceManager As LORDATIX.FileSourceManager, ByVal aFileSource As LORDATIX.FileSource)

    If aFileSourceManager Is Nothing Then Throw New ArgumentNullException("aFileSourceManager")
    If aFileSource Is Nothing Then Throw New ArgumentNullException("aFileSource")

    Dim sLine As String
    Dim asFields(29) As String
    Dim oSplitter As New LORDATIX.StringSplitter(asFields, ";"c)

    ' Blocks on the retrieval task; when it does not succeed, the source is left with its type IDs
    ' unchanged.
    Dim iResult As LORDATIX.eFileSourceResult = aFileSourceManager.RetrieveData(aFileSource, False, Nothing).Result
    If iResult = LORDATIX.eFileSourceResult.DataRetrievalSuccess Then

      ' The major type is set as soon as the data is readable, even if no ICDType line is found
      ' later, so the minor type may stay at whatever it was before.
      aFileSource.MajorTypeID = eFileType.MachineFile

      Using oReader As New IO.StreamReader(aFileSource.OpenStream, System.Text.Encoding.UTF8)

        Do
          sLine = oReader.ReadLine

          ' Lines that the splitter rejects are skipped without ending the scan.
          If oSplitter.Split(sLine) Then
            ' Look for next two columns

            If asFields(0).Equals("ICDType", StringComparison.OrdinalIgnoreCase) Then

              ' Only "1" (log) and "2" (grid) set a minor type; any other value leaves it
              ' untouched, and ImportData then reads no data for this source.
              Select Case asFields(1)
                Case "1"
                  aFileSource.MinorTypeID = eCoverageType.TelvorixICLog
                Case "2"
                  aFileSource.MinorTypeID = eCoverageType.TelvorixICGrid
                Case Else

              End Select

            ElseIf asFields(0).Equals("Datetime", StringComparison.OrdinalIgnoreCase) Then
              ' We have all that we need!
              Exit Do

            End If

          End If


        Loop Until oReader.EndOfStream

      End Using

    End If

  End Sub

  Public Overrides Sub ImportData(ByVal aFileSourceManager As LORDATIX.FileSourceManager, ByVal aFileSource As LORDATIX.FileSource, _
         ByVal aoParameters As FileInitialization, ByVal aoResult As FileImportResult, ByVal aoCancelToken As System.Threading.CancellationToken)

    ' Stays Nothing unless the coverage type is log or grid and ReadData succeeds, which is what
    ' the later Nothing check relies on.
    Dim _ReadData As DataStorage = Nothing

    If aFileSourceManager Is Nothing Then
      Throw New ArgumentNullException("aFileSourceManager")
    End If

    If aFileSource Is Nothing Then
      Throw New ArgumentNullException("aFileSource")
    End If

    If aoParameters Is Nothing Then Throw New ArgumentNullException("aoParameters")
    If aoResult Is Nothing Then Throw New ArgumentNullException("aoResult")

    ' Unlike the other entry points, retrieval here passes the cancellation token.
    Dim iResult As LORDATIX.eFileSourceResult = aFileSourceManager.RetrieveData(aFileSource, False, aoCancelToken).Result

    If iResult = LORDATIX.eFileSourceResult.DataRetrievalSuccess Then

      Try

        ' Sources whose minor type was not set by DetermineFileType fall through with no data read
        ' and no change to aoResult from this method.
        If aFileSource.MinorTypeID = eCoverageType.TelvorixICGrid OrElse aFileSource.MinorTypeID = eCoverageType.TelvorixICLog Then
          ' Open stream

          Using oReader As New IO.StreamReader(aFileSource.OpenStream, System.Text.Encoding.UTF8)

            ' Extract data from file

            _ReadData = ReadData(oReader, aFileSource.UncompressedLength, aoResult)

          End Using

        End If

        ' Create new file and add data
        If _ReadData IsNot Nothing Then
          ' AddDataToFile reports NoData, FileNotDetected or Success through aoResult; ReadData
          ' may already have set ErrorOccured and returned Nothing, in which case this call is
          ' skipped.
          AddDataToFile(aFileSource.MinorTypeID, _ReadData, aoParameters, aoResult)
        End If

      Catch ex As Exception

        ' Any parse error from the row loop (bad timestamp, coordinate or compaction mode) lands
        ' here, so one malformed row fails the whole file.
        aoResult.Result = eFileImportResult.ErrorOccured
        aoResult.Exception = ex


      End Try

    Else
      ' Failure to access data
      aoResult.Result = eFileImportResult.ErrorOccured

    End If

  End Sub

  Public Overrides Function CreateImportSettings(ByVal aFileSourceManager As LORDATIX.FileSourceManager, ByVal aFileSource As LORDATIX.FileSource) As FileInitialization

    If aFileSourceManager Is Nothing Then Throw New ArgumentNullException("aFileSourceManager")
    If aFileSource Is Nothing Then Throw New ArgumentNullException("aFileSource")

    Dim sLine As String
    Dim fDrumWidth As Single
    Dim iEPSG As Integer
    ' Saved settings from the base class take priority; the header is scanned only when none
    ' exist.
    Dim oResult As FileInitialization = ReadImportSettings(aFileSource)

    If oResult Is Nothing Then
      oResult = New FileInitialization

      Dim asFields(29) As String
      Dim oSplitter As New LORDATIX.StringSplitter(asFields, ";"c)

      Dim iResult As LORDATIX.eFileSourceResult = aFileSourceManager.RetrieveData(aFileSource, False, Nothing).Result
      If iResult = LORDATIX.eFileSourceResult.DataRetrievalSuccess Then

        ' Distance unit is meters whether or not the header supplies a drum width.
        oResult.DistanceUnit = LORDATIX.Units.eUnit.DistanceMeter

        Using oReader As New IO.StreamReader(aFileSource.OpenStream, System.Text.Encoding.UTF8)

          Do
            ' Read first two sections

            sLine = oReader.ReadLine

            ' The split result is not checked here, unlike DetermineFileType, so a rejected line
            ' is compared using whatever the fields held before.
            oSplitter.Split(sLine)

            If asFields(0).Equals("DrumWidth", StringComparison.OrdinalIgnoreCase) Then

              ' Parsed with the invariant culture, so "2.13" is read as 2.13 meters regardless of
              ' the machine's locale.
              If Single.TryParse(asFields(1), System.Globalization.NumberStyles.Float, System.Globalization.NumberFormatInfo.InvariantInfo, fDrumWidth) Then
                oResult.DrumWidth.SetValue(fDrumWidth, LORDATIX.Units.eUnit.DistanceMeter)
              End If

            ElseIf asFields(0).Equals("EPSGCode", StringComparison.OrdinalIgnoreCase) Then

              If Integer.TryParse(asFields(1), System.Globalization.NumberStyles.Integer, System.Globalization.NumberFormatInfo.InvariantInfo, iEPSG) Then

                ' An EPSG code with no known spatial reference leaves PrimarySRS unset rather than
                ' failing.
                Dim RefSystem As LORDATIX.GeoFramework.SpatialReferenceSystem = LORDATIX.GeoFramework.KnownSpatialReferences.Find("EPSG", _
                                         iEPSG)

                If RefSystem IsNot Nothing Then
                  oResult.PrimarySRS = RefSystem
                End If

              End If

            ElseIf asFields(0).Equals("Datetime", StringComparison.OrdinalIgnoreCase) Then
              ' We have all that we need!
              Exit Do

            End If


          Loop Until oReader.EndOfStream
        End Using

      End If

    End If

    ' Returns a fresh, mostly empty FileInitialization when retrieval fails, never Nothing.
    Return oResult

  End Function

  Public Overrides Function Process(ByVal aDataFile As DataFile) As Boolean

    If aDataFile Is Nothing Then Throw New ArgumentNullException("aDataFile")

    ' Coverage types other than grid and log leave Process at its default False, so the base
    ' processing below is skipped.
    Select Case aDataFile.CoverageType.GetValue

      ' Grid files may lack machine line data, so machine-specific data and drum edges are not
      ' built for them.
      Case eCoverageType.TelvorixICGrid
        ' Data may not have line data

        aDataFile.CalculateImpacts()

        Process = True

      Case eCoverageType.TelvorixICLog

        ' Each step runs only if the previous one succeeded; a False from any of them stops the
        ' chain and the base Process.
        Process = CreateMachineSpecificData(aDataFile)

        If Process Then
          Process = CreateDrumEdges(aDataFile)
        End If

        If Process Then
          aDataFile.CalculateImpacts()
        End If

    End Select

    If Process Then
      ' Base processing runs last, after impacts exist.
      Process = MyBase.Process(aDataFile)
    End If

  End Function

  Private Sub DetectColumns(ByVal asLine As String)

    ' Thirty-one Nothing slots, enough for the largest eColumn value (16), discarding columns from
    ' any earlier import.
    ReDim ColumnInfos(30)

    Dim asFields As String() = asLine.Split(";"c)

    AddColumn(asFields, "Datetime", eColumn.Timestamp)
    ' Latitude is stored as Northing and longitude as Easting; ProcessCoordinates later reprojects
    ' them.
    AddColumn(asFields, "Lat", eColumn.Northing)
    AddColumn(asFields, "Lng", eColumn.Easting)
    AddColumn(asFields, "VibratoryStatus", eColumn.CompMode)
    AddColumn(asFields, "GnssQuality", eColumn.GPSQuality)
    AddColumn(asFields, "Speed", eColumn.Speed)
    AddColumn(asFields, "AmplitudeFront", eColumn.Amplitude)
    AddColumn(asFields, "FrequencyFront", eColumn.Frequency)
    AddColumn(asFields, "SurfaceTemperature", eColumn.Temperature)
    AddColumn(asFields, "ICVFront", eColumn.ICMV)
    ' Columns such as MachineID and MachineName in eColumn are not mapped from the header and stay
    ' Nothing.
    AddColumn(asFields, "BouncingStateFront", TelvorixICReader.eColumn.BounceLevel)

    ' Units are attached only to columns actually present; AddDataToFile reads these units when it
    ' stores the values.
    If ColumnInfos(eColumn.Amplitude) IsNot Nothing Then
      ColumnInfos(eColumn.Amplitude).Unit = LORDATIX.Units.eUnit.DistanceMeter
    End If

    If ColumnInfos(eColumn.Frequency) IsNot Nothing Then
      ColumnInfos(eColumn.Frequency).Unit = LORDATIX.Units.eUnit.Frequency
    End If

    If ColumnInfos(eColumn.Speed) IsNot Nothing Then
      ColumnInfos(eColumn.Speed).Unit = LORDATIX.Units.eUnit.DistanceKilometerPerHour
    End If

    If ColumnInfos(eColumn.Temperature) IsNot Nothing Then
      ColumnInfos(eColumn.Temperature).Unit = LORDATIX.Units.eUnit.Temperature
    End If

  End Sub

  Private Sub AddColumn(ByVal asHeaders As String(), ByVal asMatch As String, ByVal aiColumn As eColumn)

    For iColIndex As Integer = 0 To asHeaders.Length - 1
      ' Case-insensitive and first match wins, so for headers "Datetime;Lat;Lng" the Lat column
      ' gets index 1 even if a later field is also named "lat".
      If String.Equals(asHeaders(iColIndex), asMatch, StringComparison.OrdinalIgnoreCase) Then
        ColumnInfos(aiColumn) = New ColumnInfo(iColIndex)

        Return
      End If
    Next

  End Sub

  Private Function ReadData(ByVal aoReader As IO.StreamReader, ByVal aiStreamLength As Long, ByVal aoResult As FileImportResult) As DataStorage

    Dim sLine As String = ""
    Dim sValue As String
    Dim iSection As Integer
    Dim iItemCount As Integer
    Dim fValue As Single
    Dim iCompMode As Integer
    Dim iICMVType As Integer
    Dim oData As DataStorage
    Dim sMachineID As String = ""
    Dim sMachineName As String = ""
    Dim iMachineID As Integer = 0
    Dim iSectionID As Integer = 0
    Dim sICMVName As String = ""
    Dim eDirection As eRollerDirection = eRollerDirection.Off
    Dim dDrumWidth As Double = 0
    Dim oNumFormat As System.Globalization.NumberFormatInfo = System.Globalization.NumberFormatInfo.InvariantInfo
    Dim oDateFormat As System.Globalization.DateTimeFormatInfo = System.Globalization.DateTimeFormatInfo.InvariantInfo
    Dim asFields(29) As String
    Dim oSplitter As New LORDATIX.StringSplitter(asFields, ";"c)
    Dim osbHeader As New System.Text.StringBuilder(20)
    Dim oPos As New LORDATIX.PointD

    ' The first line's second field gives the number of header lines that follow; the last of
    ' these must be the column header row, because DetectColumns later uses whatever line the loop
    ' read last.
    sLine = aoReader.ReadLine

    oSplitter.Split(sLine)

    osbHeader.AppendLine(sLine)

    ' Integer.Parse throws on a missing or non-numeric count, which ImportData turns into
    ' ErrorOccured.
    iSection = Integer.Parse(asFields(1), System.Globalization.CultureInfo.InvariantCulture)

    For iLineIndex As Integer = 1 To iSection

      sLine = aoReader.ReadLine

      oSplitter.Split(sLine)
      osbHeader.AppendLine(sLine)

      Dim dValue As Double

      ' These key comparisons are case-sensitive, unlike the header scans in DetermineFileType and
      ' CreateImportSettings.
      If asFields(0) = "DRIN" Then

        If Double.TryParse(asFields(1), System.Globalization.NumberStyles.Float, oNumFormat, dValue) Then
          ' DRIN goes to X and DRIE to Y; both are used as sample width and length only when no
          ' positive DrumWidth is given.
          oPos.X = dValue
        End If

      ElseIf asFields(0) = "DRIE" Then

        If Double.TryParse(asFields(1), System.Globalization.NumberStyles.Float, oNumFormat, dValue) Then
          oPos.Y = dValue
        End If

      ElseIf asFields(0) = "MachineID" Then

        sMachineID = asFields(1)

      ElseIf asFields(0) = "MachineName" Then

        sMachineName = asFields(1)

      ElseIf asFields(0) = "SectionTitle" Then

        If String.IsNullOrEmpty(asFields(1)) Then
          ' An empty title is registered as the None item, so every file gets a real design name
          ' ID.
          iSectionID = Me.LookupTables(eLookupTable.DesignName).Add(Norrilia.Languages.Strings.NoneItem)
        Else
          iSectionID = Me.LookupTables(eLookupTable.DesignName).Add(asFields(1))
        End If

      ElseIf asFields(0) = "ItemCount" Then

        ' A missing or unparsable count leaves zero, which triggers the row count fallback below.
        Integer.TryParse(asFields(1), iItemCount)

      ElseIf asFields(0) = "ICMVName" Then
        iICMVType = Convert.ToInt32(asFields(1), System.Globalization.CultureInfo.InvariantCulture)

        ' Unknown ICMV types abort the read with an error result; type 6 (MDP) is accepted here,
        ' but AddDataToFile has no case for it, so its ICMV values are not stored.
        Select Case iICMVType
          Case 2
            sICMVName = "EVIB"
          Case 4
            sICMVName = "HMV"
          Case 5
            sICMVName = "CCV"
          Case 6
            sICMVName = "MDP"
          Case 9
            sICMVName = "MCI"
          Case Else
            aoResult.Result = eFileImportResult.ErrorOccured
            aoResult.ErrorDetails = "ICMVName is not valid."

            Return Nothing
        End Select


      ElseIf asFields(0) = "DrumWidth" Then

        If Double.TryParse(asFields(1), System.Globalization.NumberStyles.Float, oNumFormat, dValue) Then
          dDrumWidth = dValue
        End If

      End If

    Next

    ' The equipment name combines both header values when present, for example name "R1" and ID
    ' "42" become "R1 - 42"; with neither, the None item below is used.
    If sMachineID.Length = 0 Then
      If sMachineName.Length > 0 Then
        iMachineID = Me.LookupTables(eLookupTable.Equipment).Add(sMachineName)
      End If
    Else
      If sMachineName.Length > 0 Then
        iMachineID = Me.LookupTables(eLookupTable.Equipment).Add(sMachineName & " - " & sMachineID)

      Else
        iMachineID = Me.LookupTables(eLookupTable.Equipment).Add(sMachineID)

      End If
    End If

    ' Assumes the lookup table never returns zero for an added entry, so zero here means nothing
    ' was added.
    If iMachineID = 0 Then
      ' No ID
      iMachineID = Me.LookupTables(eLookupTable.Equipment).Add(Norrilia.Languages.Strings.NoneItem)
    End If

    If iSectionID = 0 Then
      iSectionID = Me.LookupTables(eLookupTable.DesignName).Add(Norrilia.Languages.Strings.NoneItem)
    End If

    ' Process column headers
    DetectColumns(sLine)

    ' First data row; its length is passed to CountRows as a size hint.
    sLine = aoReader.ReadLine

    ' Initialize store
    If iItemCount <= 0 OrElse iItemCount > aiStreamLength Then
      ' The count is also replaced when it exceeds the stream's byte length, since a file cannot
      ' hold more rows than bytes.
      iItemCount = CountRows(aoReader.BaseStream, aiStreamLength, sLine.Length)
    End If

    ' The capacity is only a starting size; Increment grows the lists if more rows arrive.
    oData = New DataStorage(iItemCount)

    ' Priority: a positive DrumWidth sets width and zeroes height; otherwise positive DRIN and
    ' DRIE both set them; otherwise the 0.25 defaults in DataStorage remain.
    If dDrumWidth > 0 Then
      oData.GridWidth = CSng(dDrumWidth)
      oData.GridHeight = 0
    Else
      If oPos.X > 0 AndAlso oPos.Y > 0 Then
        oData.GridWidth = CSng(oPos.X)
        oData.GridHeight = CSng(oPos.Y)
      End If
    End If

    oData.MachineID = iMachineID
    oData.DataLotID = iSectionID
    oData.ICMVType = iICMVType
    oData.ICMVName = sICMVName

    ' EVIB readings get a foot unit on the ICMV column, which AddDataToFile passes on only for
    ' type 2.
    If iICMVType = 2 Then ColumnInfos(eColumn.ICMV).Unit = LORDATIX.Units.eUnit.DistanceFoot

    Do

      oSplitter.Split(sLine)

      ' Counts every data row, including those dropped for GNSS quality "0".
      aoResult.NumDataFound += 1

      ' Rows with GNSS quality "0" are counted but not stored; any other value, even a non-numeric
      ' one, keeps the row.
      If Not String.Equals(asFields(ColumnInfos(eColumn.GPSQuality).Index), "0", StringComparison.Ordinal) Then

        ' Good data
        oData.Increment()

        oData.Timestamp.Add(Date.ParseExact(asFields(ColumnInfos(eColumn.Timestamp).Index), _
                            csTimestampFormat, oDateFormat).Ticks)
        oData.Northing.Add(Double.Parse(asFields(ColumnInfos(eColumn.Northing).Index), oNumFormat))
        oData.Easting.Add(Double.Parse(asFields(ColumnInfos(eColumn.Easting).Index), oNumFormat))

        sValue = asFields(ColumnInfos(eColumn.Speed).Index)
        ' A "NaN" speed keeps the direction from the previous row, or Off before any numeric
        ' speed; for "-3.5" the stored speed is 3.5 with direction Backward.
        If String.Equals(sValue, "NaN", StringComparison.Ordinal) Then
          fValue = Single.NaN

        Else
          fValue = Single.Parse(sValue, oNumFormat)

          If fValue < 0 Then
            fValue = -fValue
            eDirection = eRollerDirection.Backward
          Else
            eDirection = eRollerDirection.Forward
          End If

        End If

        oData.RollerDirection.Add(CType(eDirection, Byte))
        oData.Speed.Add(fValue)

        ' Read comp. mode
        iCompMode = Byte.Parse(asFields(ColumnInfos(eColumn.CompMode).Index), oNumFormat)
        ' Modes 0 and 3 both mean not working; the vibration fields are stored as NaN whatever the
        ' file contains.
        If iCompMode = 0 OrElse iCompMode = 3 Then
          ' Expect field values to be "NaN"
          oData.CompactionMode.Add(CByte(Globals.eCompactionMode.NotWorking))
          oData.ICMV.Add(Single.NaN)
          oData.Amplitude.Add(Single.NaN)
          oData.Frequency.Add(Single.NaN)

        ElseIf iCompMode = 2 Then
          ' Reading transport mode, but we do not keep this information
          ' Expect field values to be "NaN"
          oData.CompactionMode.Add(CByte(Globals.eCompactionMode.TransportMode))
          oData.ICMV.Add(Single.NaN)
          oData.Amplitude.Add(Single.NaN)
          oData.Frequency.Add(Single.NaN)

        ElseIf iCompMode = 1 Then

          ' Vibration on
          ' Also check bounce
          Dim bouncestate As Integer

          sValue = asFields(ColumnInfos(eColumn.BounceLevel).Index)
          ' Only a bounce state of exactly "2" discards the vibration readings; any other text
          ' counts as no bounce.
          If String.Equals(sValue, "2", StringComparison.Ordinal) Then
            bouncestate = 2
          Else
            bouncestate = 0
          End If

          oData.CompactionMode.Add(CByte(Globals.eCompactionMode.Active))

          If bouncestate = 2 Then
            oData.ICMV.Add(Single.NaN)
            oData.Amplitude.Add(Single.NaN)
            oData.Frequency.Add(Single.NaN)

          Else

            sValue = asFields(ColumnInfos(eColumn.ICMV).Index)
            ' Unparsable ICMV, frequency or amplitude text becomes NaN instead of failing the row.
            If Not Single.TryParse(sValue, System.Globalization.NumberStyles.Float, oNumFormat, fValue) Then fValue = Single.NaN
            oData.ICMV.Add(fValue)

            sValue = asFields(ColumnInfos(eColumn.Frequency).Index)
            If Not Single.TryParse(sValue, System.Globalization.NumberStyles.Float, oNumFormat, fValue) Then fValue = Single.NaN
            oData.Frequency.Add(fValue)

            sValue = asFields(ColumnInfos(eColumn.Amplitude).Index)
            If Not Single.TryParse(sValue, System.Globalization.NumberStyles.Float, oNumFormat, fValue) Then fValue = Single.NaN
            oData.Amplitude.Add(fValue)

          End If

          ' Set by the first active row, even a bouncing one, so AddDataToFile stores the
          ' vibration lists whenever any row had mode 1.
          If Not oData.HasVibrationData Then
            'MS-370: Telvorix can have nothing in vibration col, but may still have ICMVValue
            oData.HasVibrationData = True
          End If

        End If

        ' Slot 3 is the Temperature column, so temperatures are collected only when the file has a
        ' SurfaceTemperature header.
        If ColumnInfos(3) IsNot Nothing Then
          sValue = asFields(ColumnInfos(eColumn.Temperature).Index)
          If Not Single.TryParse(sValue, System.Globalization.NumberStyles.Float, oNumFormat, fValue) Then fValue = Single.NaN
          oData.Temperature.Add(fValue)
        End If

      End If

      ' The end check comes after the current row is processed, so the last line is stored before
      ' the loop stops.
      If aoReader.EndOfStream Then Exit Do

      sLine = aoReader.ReadLine

    Loop

    ' The raw header lines, from the count line through the column row, are kept with the data.
    oData.HeaderText = osbHeader.ToString()

    Return oData

  End Function

  Private Sub AddDataToFile(ByVal aiCoverage As Integer, ByVal aoData As DataStorage, ByVal aInitialization As FileInitialization, ByVal aoResult As FileImportResult)

    Dim bHasTemperature As Boolean
    Dim oDataFile As DataFile = Nothing

    ' Every stored row adds one timestamp, so a zero count means no row passed the GNSS filter.
    If aoData.Timestamp.Count = 0 Then
      aoResult.Result = eFileImportResult.NoData
      Return
    End If

    Try

      ' Ownership stays here until success hands the file to aoResult; the Finally block disposes
      ' it otherwise.
      oDataFile = New DataFile(MappingPath)

      With oDataFile
        ' Set basics
        .MachineCategory.SetValue(eMachineCategory.ConstructionOnly)

        .OriginalHeaders.SetValue(aoData.HeaderText)
        .SampleWidth.SetValue(aoData.GridWidth, LORDATIX.Units.eUnit.DistanceMeter)

        ' Only grid files get a sample length; log files keep just the width.
        If aiCoverage = eCoverageType.TelvorixICGrid Then
          .SampleLength.SetValue(aoData.GridHeight, LORDATIX.Units.eUnit.DistanceMeter)
        End If

        .CoverageType.SetValue(aiCoverage)
        .Name.SetValue(.CoverageType.ToString)
      End With

      ' Reproject

      If ProcessCoordinates(aoData.Easting, aoData.Northing, _
                            oDataFile.Easting, oDataFile.Northing, _
                            aInitialization, oDataFile) Then

        With oDataFile

          ' Each list is copied as a segment; since all lists grow together, the columns line up
          ' row by row.
          .Timestamp.SetValues(aoData.Timestamp.AsSegment)
          .RollerDirection.SetValues(aoData.RollerDirection.AsSegment)

          ' Speeds are read in the column's unit (kilometers per hour from DetectColumns) and
          ' converted to the meters per hour base unit.
          .Speed.NumericInfo.InitializeUnits(LORDATIX.Units.eUnit.DistanceMeterPerHour,
                                     LORDATIX.Units.eUnit.DistanceMeterPerHour,
                                     LORDATIX.Units.eUnit.DistanceKilometerPerHour)

          .Speed.SetValues(aoData.Speed.AsSegment, ColumnInfos(eColumn.Speed).Unit)
          .CompactionMode.SetValues(aoData.CompactionMode.AsSegment)

          ' Every row gets the same design name and machine IDs taken from the header.
          .DesignName.SetValues(LORDATIX.Arrays.Repeat(Of Integer)(.Timestamp.Length, aoData.DataLotID))
          .MachineID.SetValues(LORDATIX.Arrays.Repeat(Of Integer)(.Timestamp.Length, aoData.MachineID))

          If aoData.HasVibrationData Then
            'MS-370: Telvorix can have nothing in vibration col, but may still have ICMVValue

            .Frequency.SetValues(aoData.Frequency.AsSegment, ColumnInfos(eColumn.Frequency).Unit)
            .Amplitude.SetValues(aoData.Amplitude.AsSegment, ColumnInfos(eColumn.Amplitude).Unit)

            'AS_GD-782: Use the updated ICMV names.
            Select Case aoData.ICMVType

              ' Types 2, 4, 5 and 9 map to their data sources; only type 2 passes a unit.
              Case 2
                'Eviba
                ' Orig ICMV in mm2, do not convert
                .DataSourceAsSingle(eDataSource.EvibIcmv).SetValues(aoData.ICMV.AsSegment, ColumnInfos(eColumn.ICMV).Unit)

              Case 4
                'HMV
                .DataSourceAsSingle(eDataSource.HmvIcmv).SetValues(aoData.ICMV.AsSegment)

              Case 5
                'CCV
                .DataSourceAsSingle(eDataSource.CcvIcmv).SetValues(aoData.ICMV.AsSegment)

              Case 9
                'MCI
                .DataSourceAsSingle(eDataSource.MciIcmv).SetValues(aoData.ICMV.AsSegment)

              Case Else 'AS_GD-677: no icmv for unsupported type.

            End Select


          End If

          ' Temperature
          For Each Tempvalue As Single In aoData.Temperature.AsSegment
            ' Temperature is stored only if at least one value is a number; a column of all NaN is
            ' dropped.
            If Not Single.IsNaN(Tempvalue) Then
              bHasTemperature = True
              Exit For
            End If
          Next

          If bHasTemperature Then
            .SurfaceTemperature.SetValues(aoData.Temperature.AsSegment, ColumnInfos(eColumn.Temperature).Unit)
          End If

        End With

        ' Process data
        If Me.Process(oDataFile) Then

          ' Clearing the local after handing the file over keeps the Finally block from disposing
          ' it.
          aoResult.NumImported = oDataFile.Timestamp.Length
          aoResult.Result = eFileImportResult.Success
          aoResult.File = oDataFile

          ' Ok
          oDataFile = Nothing

        Else
          ' A failed Process or reprojection reports FileNotDetected rather than an error.
          aoResult.Result = eFileImportResult.FileNotDetected

        End If

      Else
        aoResult.Result = eFileImportResult.FileNotDetected

      End If

    Finally
      ' Disposes a half-built file on every failure path, including exceptions that propagate to
      ' ImportData's catch.
      If aoResult.File Is Nothing Then
        If oDataFile IsNot Nothing Then
          oDataFile.Dispose()
        End If
      End If

    End Try

  End Sub

  ''' <summary>
  ''' Growable parallel columns for one import; mLength is the row count and mCapacity the size all
  ''' the lists are kept at.
  ''' </summary>
  Private NotInheritable Class DataStorage

    ''' <summary>
    ''' Defaults used as sample width and length when the header gives neither DrumWidth nor
    ''' positive DRIN and DRIE values.
    ''' </summary>
    Public GridWidth As Single = 0.25F
    Public GridHeight As Single = 0.25F

    Public Property HeaderText As String
    Public Property ICMVType As Integer
    Public Property ICMVName As String
    Public Property HasVibrationData As Boolean

    Public Timestamp As New LORDATIX.Collections.FixedList(Of Long)
    Public Northing As New LORDATIX.Collections.FixedList(Of Double)
    Public Easting As New LORDATIX.Collections.FixedList(Of Double)
    Public ICMV As New LORDATIX.Collections.FixedList(Of Single)
    Public Amplitude As New LORDATIX.Collections.FixedList(Of Single)
    Public Frequency As New LORDATIX.Collections.FixedList(Of Single)
    Public Speed As New LORDATIX.Collections.FixedList(Of Single)
    Public Temperature As New LORDATIX.Collections.FixedList(Of Single)
    Public RollerDirection As New LORDATIX.Collections.FixedList(Of Byte)
    Public CompactionMode As New LORDATIX.Collections.FixedList(Of Byte)
    Public Property MachineID As Integer
    Public Property DataLotID As Integer

    Private mCapacity As Integer
    Private mLength As Integer

    Public Sub New(ByVal aiInitialCapacity As Integer)
      mCapacity = aiInitialCapacity

      ResizeToCapacity()
    End Sub

    Public Sub Increment()
      If mLength = mCapacity Then
        ' Grows by about 20 percent and at least one, so capacity 0 becomes 1, 3 becomes 4 and 10
        ' becomes 12.
        mCapacity = Math.Max(mCapacity + 1, CInt(mCapacity * 1.2))

        ResizeToCapacity()
      End If

      mLength += 1
    End Sub

    ''' <summary>
    ''' Resizes every list to the same capacity; a list added to the class must be added here too,
    ''' or Increment will leave it short.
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

  End Class

End Class
