' Imports tab-separated compaction logs, made of "## NAME ##" sections, into a DataFile.
' CreateImportSettings scans only the GLOBAL section for a coordinate system. ImportData streams
' the whole file into ReadData. ReadData first collects the GLOBAL and SIGNALSPEC headers
' (machine, design, time zone, unit per signal), then maps the DATA column header to eSignal
' values and parses every data line into one reused DataRow. Each row is copied into the parallel
' lists of DataStorage, which are then handed to a new DataFile and run through Process, with the
' header text kept verbatim as the file's original headers.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Threading
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports Norrilia.Languages

Public NotInheritable Class LeicaReader
  Inherits DataFileReaderBase

#Region " Enum eSignal "

  ''' <summary>
  ''' Internal codes for the columns this reader understands. ParseSignalColumnName maps column
  ''' names onto them, and Undefined marks columns that are skipped.
  ''' </summary>
  Private Enum eSignal As Integer

    Undefined = 0
    [Timestamp] = 1

    Speed = 2
    Frequency = 3
    Amplitude = 4
    Temperature = 5
    ICMV1 = 6

    LeftX = 7
    LeftY = 8
    CenterX = 9
    CenterY = 10
    RightX = 11
    RightY = 12

    CompactionMode = 13
    Direction = 14

  End Enum

#End Region

#Region " Class SignalSpec "

  ''' <summary>
  ''' Describes one signal from a SIGNALSPEC section. Only Unit is read back later, to tag the
  ''' Frequency, Amplitude and Temperature values written to the file.
  ''' </summary>
  Private NotInheritable Class SignalSpec

    ' Class Variables

    Public Name As String
    Public Unit As eUnit
    Public SignalType As eSignal
    Public LocalStartTime As DateTime

  End Class

#End Region

#Region " Class DataRow "

  ''' <summary>
  ''' Holds the current row's values across lines. One instance is reused and only non-empty fields
  ''' are written, so a column that is blank on a line keeps the value from the previous line.
  ''' </summary>
  Private NotInheritable Class DataRow

    ' Constants

    Private Const csTimeFormat As String = "yyyy-MM-dd HH:mm:ss.ff"

    ' Class Variables

    Public ICMV As Single
    Public Frequency As Single
    Public Amplitude As Single
    ''' <summary>
    ''' Starts as NaN so rows before any temperature reading stay NaN, which ReadData uses to decide
    ''' whether temperatures are written. The other floats start at zero.
    ''' </summary>
    Public Temperature As Single = Single.NaN

    Public LeftX As Double
    Public LeftY As Double
    Public CenterX As Double
    Public CenterY As Double
    Public RightX As Double
    Public RightY As Double


    Public Direction As Integer
    Public MachineID As Integer
    Public DesignID As Integer
    Public Timestamp As Long

    Public CompactionMode As Integer

    ''' <summary>
    ''' Offset in ticks taken from the GLOBAL TimeZone entry. It must be set before any Timestamp
    ''' field is parsed, which holds because the header sections are read before the data section.
    ''' </summary>
    Public UtcOffset As Long

    '
    ' Methods
    '

    Friend Sub UpdateSignal(aiSignal As eSignal, asValue As String)

      ' Local constants

      Static loFloatParser As NumberFormatInfo = NumberFormatInfo.InvariantInfo
      ' Both parsers are Static locals, created once and shared by every call. Invariant formats
      ' make "12.5" parse the same under any system culture.
      Static loTimeParser As DateTimeFormatInfo = DateTimeFormatInfo.InvariantInfo

      ' Local variables

      Dim lbIsUndefined As Boolean

      ' The literal "undefined" is matched case-sensitively. It maps to NaN for the float and
      ' double fields and to 0 for the integer fields, so a missing reading never reaches a Parse
      ' call.
      lbIsUndefined = String.Equals(asValue, "undefined", StringComparison.Ordinal)

      Select Case aiSignal

        Case eSignal.Amplitude
          If lbIsUndefined Then
            Me.Amplitude = Single.NaN
          Else
            Me.Amplitude = Single.Parse(asValue, loFloatParser)
          End If

        Case eSignal.CenterX
          If lbIsUndefined Then
            Me.CenterX = Double.NaN
          Else
            Me.CenterX = Double.Parse(asValue, loFloatParser)
          End If

        Case eSignal.CenterY
          If lbIsUndefined Then
            Me.CenterY = Double.NaN
          Else
            Me.CenterY = Double.Parse(asValue, loFloatParser)
          End If

        Case eSignal.CompactionMode
          If lbIsUndefined Then
            Me.CompactionMode = 0
          Else
            Me.CompactionMode = Integer.Parse(asValue, loFloatParser)
          End If

        Case eSignal.Direction
          If lbIsUndefined Then
            Me.Direction = 0
          Else
            Me.Direction = Integer.Parse(asValue, loFloatParser)
          End If

        Case eSignal.Frequency
          If lbIsUndefined Then
            Me.Frequency = Single.NaN
          Else
            Me.Frequency = Single.Parse(asValue, loFloatParser)
          End If

        Case eSignal.ICMV1
          If lbIsUndefined Then
            Me.ICMV = Single.NaN
          Else
            Me.ICMV = Single.Parse(asValue, loFloatParser)
          End If

        Case eSignal.LeftX
          If lbIsUndefined Then
            Me.LeftX = Double.NaN
          Else
            Me.LeftX = Double.Parse(asValue, loFloatParser)
          End If

        Case eSignal.LeftY
          If lbIsUndefined Then
            Me.LeftY = Double.NaN
          Else
            Me.LeftY = Double.Parse(asValue, loFloatParser)
          End If

        Case eSignal.RightX
          If lbIsUndefined Then
            Me.RightX = Double.NaN
          Else
            Me.RightX = Double.Parse(asValue, loFloatParser)
          End If

        Case eSignal.RightY
          If lbIsUndefined Then
            Me.RightY = Double.NaN
          Else
            Me.RightY = Double.Parse(asValue, loFloatParser)
          End If

        Case eSignal.Temperature
          If lbIsUndefined Then
            Me.Temperature = Single.NaN
          Else
            Me.Temperature = Single.Parse(asValue, loFloatParser)
          End If

        Case eSignal.Timestamp
          ' Parses the local time with a two-digit fraction of a second and adds UtcOffset; an
          ' offset of +02:00, for example, adds 72,000,000,000 ticks. A value not matching
          ' csTimeFormat throws FormatException, which ImportData records as the import's
          ' exception.
          Me.Timestamp = DateTime.ParseExact(asValue, csTimeFormat, loTimeParser).Ticks + Me.UtcOffset

      End Select

    End Sub

  End Class

#End Region

#Region " Class DataStorage "

  ''' <summary>
  ''' Column-oriented buffer with one FixedList per output channel, all kept at the same capacity so
  ''' that index i in every list belongs to the same data row.
  ''' </summary>
  Private NotInheritable Class DataStorage

    ' Class Variables

    Public Timestamp As New FixedList(Of Long)
    Public LeftX As New FixedList(Of Double)
    Public LeftY As New FixedList(Of Double)
    Public RightX As New FixedList(Of Double)
    Public RightY As New FixedList(Of Double)
    Public Frequency As New FixedList(Of Single)
    Public Amplitude As New FixedList(Of Single)
    Public Temperature As New FixedList(Of Single)
    Public ICMV As New FixedList(Of Single)
    Public MachineID As New FixedList(Of Int32)
    Public DesignID As New FixedList(Of Int32)
    Public RollerDirection As New FixedList(Of Byte)
    Public CompactionMode As New FixedList(Of Byte)

    ''' <summary>
    ''' mCapacity is the size every list was last resized to; mLength counts the rows reserved
    ''' through Increment.
    ''' </summary>
    Private mCapacity As Int32
    Private mLength As Int32

    '
    ' Constructor
    '

    Public Sub New(aiInitialCapacity As Int32)

      Me.mCapacity = aiInitialCapacity

      Me.ResizeToCapacity()

    End Sub

    '
    ' Methods
    '

    Public Sub Increment()

      ' Increment must run once per row, before that row's Add calls, so the lists have room. Once
      ' full, capacity grows by about 20 percent and by at least one: 100 becomes 120, while 2
      ' becomes 3, because Convert.ToInt32(2.4) gives 2 and Max keeps the +1.
      If Me.mLength = Me.mCapacity Then
        Me.mCapacity = Math.Max(Me.mCapacity + 1, Convert.ToInt32(1.2 * Me.mCapacity))
        Me.ResizeToCapacity()
      End If

      Me.mLength += 1

    End Sub

    ''' <summary>
    ''' Applies mCapacity to every list in one place. A list added to the class must also be resized
    ''' here, or it falls out of step with the others.
    ''' </summary>
    Public Sub ResizeToCapacity()

      Me.Frequency.Resize(Me.mCapacity)
      Me.Temperature.Resize(Me.mCapacity)
      Me.ICMV.Resize(Me.mCapacity)
      Me.Timestamp.Resize(Me.mCapacity)
      Me.RollerDirection.Resize(Me.mCapacity)
      Me.CompactionMode.Resize(Me.mCapacity)
      Me.Amplitude.Resize(Me.mCapacity)
      Me.MachineID.Resize(Me.mCapacity)
      Me.DesignID.Resize(Me.mCapacity)
      Me.LeftX.Resize(Me.mCapacity)
      Me.LeftY.Resize(Me.mCapacity)
      Me.RightX.Resize(Me.mCapacity)
      Me.RightY.Resize(Me.mCapacity)

    End Sub

  End Class

#End Region

  '
  ' Constructor
  '

  Public Sub New(aoLookupTables As LookupTables, aMappingPath As String)
    ' The reader's fixed format and processor version numbers are set after the base constructor
    ' runs.
    MyBase.New(aoLookupTables, aMappingPath)
    Me.RawVersion = 6
    Me.RawProcessorVersion = 3
    Me.RawProcessorVersionIC = 3
  End Sub

  '
  ' Methods
  '

  Public Overrides Sub DetermineFileType(aFileSourceManager As FileSourceManager, aFileSource As FileSource)
    ' The file type is decided without reading content: every source passed here is tagged as a
    ' compaction file of this reader's minor type.
    If aFileSource Is Nothing Then Throw New ArgumentNullException("aFileSource")
    aFileSource.MajorTypeID = eRawFileMajorType.Compaction
    aFileSource.MinorTypeID = eRawFileMinorType.Leica
  End Sub

  Public Overrides Sub ImportData(aFileSourceManager As FileSourceManager,
                                  aFileSource As FileSource,
                                  aoParameters As FileInitialization,
                                  aoResult As FileImportResult,
                                  aoCancelToken As CancellationToken)

    If aFileSourceManager Is Nothing Then Throw New ArgumentNullException("aFileSourceManager")
    If aFileSource Is Nothing Then Throw New ArgumentNullException("aFileSource")
    If aoResult Is Nothing Then Throw New ArgumentNullException("aoResult")

    Try

      ' Blocks on the retrieval task's Result. When retrieval does not succeed, ReadData is
      ' skipped and aoResult keeps whatever result it already held.
      If aFileSourceManager.RetrieveData(aFileSource, False, aoCancelToken).Result = eFileSourceResult.Success Then
        ' The Using block disposes the UTF-8 reader, and with it the stream it wraps, even when
        ' ReadData throws.
        Using loReader As New StreamReader(aFileSource.OpenStream(), Encoding.UTF8)
          Me.ReadData(loReader, aFileSource.UncompressedLength, aoParameters, aoResult)
        End Using
      End If

      ' Names the imported file after its coverage type, which ReadData sets to Compaction.
      If aoResult.Result = eFileImportResult.FileImported Then
        aoResult.File.Name.SetValue(aoResult.File.CoverageType.ToString)
      End If

    Catch loEx As Exception
      ' Any exception from retrieval, parsing or processing is caught here and reported through
      ' aoResult instead of being rethrown.
      aoResult.Result = eFileImportResult.Exception
      aoResult.Exception = loEx
    End Try

  End Sub

  Public Overrides Function CreateImportSettings(aFileSourceManager As FileSourceManager, aFileSource As FileSource) As FileInitialization

    ' Local variables

    Dim liEPSGCode As Integer
    Dim lsLine As String
    Dim lasColumns() As String
    Dim loSourceSRS As GeoFramework.SpatialReferenceSystem = Nothing
    Dim loSRSMatch As GeoFramework.SpatialReferenceSystem = Nothing
    Dim loSRS As GeoFramework.SpatialReferenceSystem = Nothing
    Dim loInitializationInfo As FileInitialization
    Dim loReader As StreamReader = Nothing

    If aFileSourceManager Is Nothing Then Throw New ArgumentNullException("aFileSourceManager")
    If aFileSource Is Nothing Then Throw New ArgumentNullException("aFileSource")

    ' Settings already stored with the source take precedence. The file is only scanned when none
    ' exist.
    loInitializationInfo = ReadImportSettings(aFileSource)

    If loInitializationInfo Is Nothing Then

      ' No initialization info was stored inside the FileSource.  
      '
      ' Try to find the initialization info (Primary SRS) inside the file.
      loInitializationInfo = New FileInitialization()

      ' The distance unit defaults to metres even when no coordinate system is found.
      loInitializationInfo.DistanceUnit = eUnit.Meters

      Try

        ' No cancellation token is passed, so this retrieval cannot be cancelled.
        If aFileSourceManager.RetrieveData(aFileSource, False, Nothing).Result = eFileSourceResult.Success Then

          loReader = New StreamReader(aFileSource.OpenStream(), Encoding.UTF8)

          ' Read the global section up to the next section header.
          Do
            ' Scans from the first line. The GLOBAL header itself is passed over, and the loop
            ' stops at the first other "## " header, so later sections are never examined.
            lsLine = loReader.ReadLine()
            If Not lsLine.Equals("## GLOBAL ##", StringComparison.Ordinal) Then

              If lsLine.StartsWith("## ", StringComparison.Ordinal) Then
                Exit Do
              End If

              lasColumns = lsLine.Split(ControlChars.Tab)

              ' EPSG lines are tab-separated key/value pairs. The code is looked up under the EPSG
              ' authority for 1000–32768 and under a second partition for 33000–199999; codes
              ' outside both ranges are ignored.
              If lasColumns(0) = "EPSG" Then

                If Int32.TryParse(lasColumns(1), NumberStyles.Integer, NumberFormatInfo.InvariantInfo, liEPSGCode) Then
                  If liEPSGCode >= 1000 AndAlso liEPSGCode <= 32768 Then

                    ' This is a known EPSG code and can be supported by using the KnownSpatialReferences collection.
                    loSourceSRS = GeoFramework.KnownSpatialReferences.Find("EPSG", liEPSGCode)

                  ElseIf liEPSGCode >= 33000 AndAlso liEPSGCode <= 199999 Then

                    ' This is an ESRI-created EPSG code. We find the definition in the ESRI partition.
                    loSourceSRS = GeoFramework.KnownSpatialReferences.Find("ESRI", liEPSGCode)

                  End If
                End If

              ElseIf lasColumns(0) = "CoordinateSystem" Then

                ' The CoordinateSystem value is split on spaces. "UTM Zone 32 North" gives the
                ' tokens UTM, Zone, 32, North, which select zone 32 in the northern hemisphere.
                ' Other values with more than two tokens use the second-to-last token as a state
                ' plane zone ID.
                lasColumns = lasColumns(1).Split(" "c)

                If lasColumns(0).Equals("UTM", StringComparison.OrdinalIgnoreCase) Then
                  If Int32.TryParse(lasColumns(2), NumberStyles.Integer, NumberFormatInfo.InvariantInfo, liEPSGCode) Then
                    If lasColumns(3).Equals("North", StringComparison.OrdinalIgnoreCase) Then
                      loSRSMatch = GeoFramework.KnownSpatialReferences.FromUTMZoneID(liEPSGCode, GeoFramework.eHemisphere.North)
                    ElseIf lasColumns(3).Equals("South", StringComparison.OrdinalIgnoreCase) Then
                      loSRSMatch = GeoFramework.KnownSpatialReferences.FromUTMZoneID(liEPSGCode, GeoFramework.eHemisphere.South)
                    End If
                  End If
                ElseIf lasColumns.Length > 2 Then
                  If Int32.TryParse(lasColumns(lasColumns.Length - 2), NumberStyles.Integer, NumberFormatInfo.InvariantInfo, liEPSGCode) Then
                    loSRSMatch = GeoFramework.KnownSpatialReferences.FromStatePlaneZoneID(liEPSGCode)
                  End If
                End If

              End If

            End If

          Loop Until loReader.EndOfStream

        End If

        ' A match from a CoordinateSystem line wins over one from an EPSG line, whatever their
        ' order in the section.
        If loSRSMatch IsNot Nothing Then
          loSRS = loSRSMatch
        ElseIf loSourceSRS IsNot Nothing Then
          loSRS = loSourceSRS
        End If

        If loSRS IsNot Nothing Then
          loInitializationInfo.PrimarySRS = loSRS
        End If

      Catch ex As Exception
        ' Scan errors are only logged. The settings are still returned, with metres and possibly
        ' no primary SRS.
        ReaderUtils.LogException(Of LeicaReader)(ex)
      Finally
        If loReader IsNot Nothing Then
          loReader.Dispose()
        End If
      End Try

    End If

    Return loInitializationInfo

  End Function

  Public Overrides Function Process(aDataFile As DataFile) As Boolean

    If aDataFile Is Nothing Then Throw New ArgumentNullException("aDataFile")

    ' AndAlso short-circuits, so machine-specific data is built only when centre points succeed.
    ' Impacts are calculated only when both succeed, and then base processing decides the result.
    If CreateCenterPoints(aDataFile) AndAlso CreateMachineSpecificData(aDataFile) Then
      aDataFile.CalculateImpacts()
      Return MyBase.Process(aDataFile)
    End If

    Return False

  End Function

  ''' <summary>
  ''' Turns one SIGNALSPEC section's key/value pairs into a SignalSpec keyed by signal type. Without
  ''' an SIUnit line the unit stays at the enum's default value. A section whose Name is not a
  ''' recognised column is dropped, and a second section for the same signal makes Dictionary.Add
  ''' throw ArgumentException.
  ''' </summary>
  Private Shared Sub ParseSignal(aoLines As Dictionary(Of String, String), aoSignals As Dictionary(Of eSignal, SignalSpec))

    Dim lsText As String = Nothing
    Dim leUnit As eUnit
    Dim loSignal As SignalSpec

    If aoLines.TryGetValue("SIUnit", lsText) Then leUnit = Unit.FromString(lsText)

    If aoLines.TryGetValue("Name", lsText) Then
      loSignal = New SignalSpec
      loSignal.SignalType = ParseSignalColumnName(lsText)
      If loSignal.SignalType <> eSignal.Undefined Then
        loSignal.Name = lsText
        loSignal.Unit = leUnit
        aoSignals.Add(loSignal.SignalType, loSignal)
      End If
    End If

  End Sub

  Private Shared Function ParseSignalColumnName(asText As String) As eSignal

    ' Matching ignores case because the text is upper-cased with invariant rules first. The same
    ' mapping serves SIGNALSPEC names and DATA column headers.
    Select Case asText.ToUpperInvariant
      Case "E_RIGHT" : Return eSignal.RightX
      Case "N_RIGHT" : Return eSignal.RightY
      Case "E_LEFT" : Return eSignal.LeftX
      Case "N_LEFT" : Return eSignal.LeftY
      Case "TIMESTAMP" : Return eSignal.Timestamp
      Case "ROAD_TEMP" : Return eSignal.Temperature
      Case "VIBR_FREQ" : Return eSignal.Frequency
      Case "VIBR_AMPL" : Return eSignal.Amplitude
      Case "CMV" : Return eSignal.ICMV1
      Case "DIRECTION" : Return eSignal.Direction
      Case "VIBRATOR_ONOFF" : Return eSignal.CompactionMode
      Case Else : Return eSignal.Undefined
    End Select

  End Function

  ''' <summary>Reads the remainder of the file. This is where the actual data resides.</summary>
  Private Sub ReadData(aoReader As StreamReader,
                       aiStreamLength As Long,
                       aoInitialization As FileInitialization,
                       aResult As FileImportResult)

    ' Local variables

    Dim leSignal As eSignal
    Dim lsLine As String
    ' Fixed array of 20 slots that StringSplitter fills in place and reuses for every line. Split
    ' returns the number of fields filled.
    Dim lasColumns(19) As String
    Dim loSplitter As New StringSplitter(lasColumns, ControlChars.Tab)
    Dim loParser As NumberFormatInfo = NumberFormatInfo.InvariantInfo
    Dim loRow As New DataRow
    ' Collects the header section lines verbatim for OriginalHeaders.
    Dim loBuffer As New StringBuilder(100)
    Dim loSignals As New Dictionary(Of eSignal, SignalSpec)(20)
    Dim loNameValues As New Dictionary(Of String, String)(10)
    Dim loSignalMap As New List(Of eSignal)(20)

    Dim loData As DataStorage
    Dim lbHasEstimatedICMV As Boolean
    Dim lbICMVDetected As Boolean
    Dim liMachineID As Integer
    Dim liDesignID As Integer

    ' The first pass reads header sections until a DATA or SUMMARY header; lines outside GLOBAL
    ' and SIGNALSPEC are ignored. After the exit, lsLine holds the line that ended the pass, and
    ' the data loop below tests that line first.
    Do

      lsLine = aoReader.ReadLine()

      If lsLine.Equals("## DATA ##", StringComparison.Ordinal) Then
        Exit Do

      ElseIf lsLine.Equals("## SUMMARY ##", StringComparison.Ordinal) Then
        Exit Do

      ElseIf lsLine.Equals("## GLOBAL ##", StringComparison.Ordinal) Then

        ' Global header block
        loBuffer.AppendLine(lsLine)

        Do

          ' A section ends where the next line starts with '#'. Peek checks for it without
          ' consuming the line, so the outer loop reads that header next.
          If aoReader.EndOfStream OrElse aoReader.Peek = AscW("#"c) Then
            Exit Do
          End If

          lsLine = aoReader.ReadLine
          loBuffer.AppendLine(lsLine)
          loSplitter.Split(lsLine)

          ' Machine and design names are registered in the shared lookup tables and only their ids
          ' are kept. An empty value registers the none item instead.
          If lasColumns(0) = "MachineName" Then

            If String.IsNullOrEmpty(lasColumns(1)) Then
              liMachineID = Me.LookupTables.Item(eLookupTable.Machines).Add(Strings.NoneItem)
            Else
              liMachineID = Me.LookupTables.Item(eLookupTable.Machines).Add(lasColumns(1))
            End If

          ElseIf lasColumns(0) = "RefModel" Then
            If String.IsNullOrEmpty(lasColumns(1)) Then
              liDesignID = Me.LookupTables.Item(eLookupTable.DesignNames).Add(Strings.NoneItem)
            Else
              liDesignID = Me.LookupTables.Item(eLookupTable.DesignNames).Add(lasColumns(1))
            End If

          ElseIf lasColumns(0) = "TimeZone" Then
            ' A negative offset such as "-05:00" is parsed with its sign, and a leading "+" is
            ' stripped before parsing. Any other first character leaves UtcOffset at zero.
            If lasColumns(1).Chars(0) = "-"c Then
              loRow.UtcOffset = TimeSpan.Parse(lasColumns(1), System.Globalization.CultureInfo.InvariantCulture).Ticks
            ElseIf lasColumns(1).Chars(0) = "+"c Then
              loRow.UtcOffset = TimeSpan.Parse(lasColumns(1).Substring(1), System.Globalization.CultureInfo.InvariantCulture).Ticks
            End If

          End If

        Loop

      ElseIf lsLine.Equals("## SIGNALSPEC ##", StringComparison.Ordinal) Then

        ' Signal specification header block
        loBuffer.AppendLine(lsLine)

        ' Each SIGNALSPEC section describes one signal, so its pairs are collected fresh and
        ' parsed once the section ends. A key repeated within one section makes Dictionary.Add
        ' throw.
        loNameValues.Clear()

        Do

          If aoReader.EndOfStream OrElse aoReader.Peek = AscW("#"c) Then
            ParseSignal(loNameValues, loSignals)
            Exit Do
          Else

            lsLine = aoReader.ReadLine
            loBuffer.AppendLine(lsLine)
            loSplitter.Split(lsLine)
            loNameValues.Add(lasColumns(0), lasColumns(1))

          End If

        Loop

      End If

    Loop While Not aoReader.EndOfStream

    ' A zero id is treated as no MachineName line having been seen, so every row still gets a
    ' machine id.
    If liMachineID = 0 Then
      'No machine name was found in the header.  So add a default
      liMachineID = Me.LookupTables.Item(eLookupTable.Machines).Add(Strings.NoneItem)
    End If

    If liDesignID = 0 Then
      'No design name was found in the header.  So add a default
      liDesignID = Me.LookupTables.Item(eLookupTable.DesignNames).Add(Strings.NoneItem)
    End If

    ' The initial capacity is the value CountRows returns for the underlying stream and its
    ' length. Increment grows the lists when more rows arrive.
    loData = New DataStorage(CountRows(aoReader.BaseStream, aiStreamLength, 80))
    loRow.MachineID = liMachineID

    ' Read in the raw data block
    Do While Not aoReader.EndOfStream

      ' The line after the DATA header names the columns. Each position is mapped to its signal,
      ' so the fields in data lines are read by the same positions.
      If lsLine.Equals("## DATA ##", StringComparison.Ordinal) Then
        lsLine = aoReader.ReadLine()
        Dim liSplitLength As Integer = loSplitter.Split(lsLine)

        loSignalMap.Clear()

        For liIndex As Integer = 0 To liSplitLength - 1
          leSignal = ParseSignalColumnName(lasColumns(liIndex))
          loSignalMap.Add(leSignal)
        Next

        Do

          ' Data lines run until the next '#' line or the end of the stream.
          If aoReader.EndOfStream OrElse aoReader.Peek = AscW("#"c) Then
            Exit Do
          End If

          lsLine = aoReader.ReadLine()

          For liField As Integer = 0 To loSplitter.Split(lsLine) - 1

            ' Unknown columns and empty fields are skipped, which leaves loRow's previous values
            ' in place.
            If loSignalMap(liField) = eSignal.Undefined OrElse lasColumns(liField).Length = 0 Then
              Continue For
            End If

            loRow.UpdateSignal(loSignalMap(liField), lasColumns(liField))

          Next

          ' At this point, loRow is populated with _valid_ data from the current row

          loData.Increment()

          ' Mode 0 stores idle with NaN amplitude, frequency and CMV, so these are not kept as
          ' measurements. Mode 1 stores compacting with the row's values and records that CMV data
          ' exists.
          If loRow.CompactionMode = 0 Then
            loData.CompactionMode.Add(CByte(eCompactorMode.CompactingIdle))
            loData.Amplitude.Add(Single.NaN)
            loData.Frequency.Add(Single.NaN)
            loData.ICMV.Add(Single.NaN)
          ElseIf loRow.CompactionMode = 1 Then
            loData.CompactionMode.Add(CByte(eCompactorMode.Compacting))
            loData.Amplitude.Add(loRow.Amplitude)
            loData.Frequency.Add(loRow.Frequency)
            loData.ICMV.Add(loRow.ICMV)
            lbICMVDetected = True
          End If

          ' Direction is stored only when the DATA header has a DIRECTION column: 1 is forward, 0
          ' is backward, and any other value is unknown.
          If loSignalMap.Contains(eSignal.Direction) Then
            If loRow.Direction = 1 Then
              loData.RollerDirection.Add(CByte(eRollerDirection.Forward))
            ElseIf loRow.Direction = 0 Then
              loData.RollerDirection.Add(CByte(eRollerDirection.Backward))
            Else
              loData.RollerDirection.Add(CByte(eRollerDirection.Unknown))
            End If
          End If

          loData.MachineID.Add(liMachineID)
          loData.DesignID.Add(liDesignID)

          loData.LeftX.Add(loRow.LeftX)
          loData.LeftY.Add(loRow.LeftY)
          loData.RightX.Add(loRow.RightX)
          loData.RightY.Add(loRow.RightY)
          loData.Temperature.Add(loRow.Temperature)

          ' The first non-NaN temperature sets this flag, which enables writing SurfaceTemperature
          ' below.
          If Not Single.IsNaN(loRow.Temperature) Then
            lbHasEstimatedICMV = True
          End If

          loData.Timestamp.Add(loRow.Timestamp)

          aResult.NumDataFound += 1

        Loop

      ElseIf lsLine.Equals("## SUMMARY ##", StringComparison.Ordinal) Then

        ' We've arrived at the summary block... abort reading
        Exit Do

      End If

      ' Advances to the next line so the loop can test it as a section header.
      lsLine = aoReader.ReadLine()

    Loop

    ' A file without data rows ends here, and no DataFile is created.
    If aResult.NumDataFound = 0 Then
      aResult.Result = eFileImportResult.NoDataFound
      Exit Sub
    End If

    aResult.File = New DataFile(Me.MappingPath)
    With aResult.File

      .MachineCategory.SetValue(eMachineCategory.PaveCAT)
      .CoverageType.SetValue(eCoverageType.Compaction)

      .Speed.NumericInfo.InitializeUnits(eUnit.MetersPerHour, eUnit.MetersPerHour, eUnit.Kilometer_per_hour)

      ' Both coordinate pairs must process successfully; if either fails, the data is reported as
      ' filtered out.
      If ProcessCoordinates(loData.LeftX, loData.LeftY, .LeftX, .LeftY, aoInitialization, aResult.File) AndAlso
         ProcessCoordinates(loData.RightX, loData.RightY, .RightX, .RightY, aoInitialization, aResult.File) Then

        If loData.Timestamp.Count = 0 Then
          .SampleWidth.SetValue(0.0F)
        Else
          ' The sample width is the distance between the first row's left and right points, in
          ' metres.
          .SampleWidth.SetValue(CSng(Geometry.GeometryUtils.LineLength(loData.LeftX.SourceArray(0), loData.LeftY.SourceArray(0), loData.RightX.SourceArray(0), loData.RightY.SourceArray(0))), eUnit.Meters)
        End If

        ' Set File's Time.  Use First Value to create Array.
        .Timestamp.SetValues(loData.Timestamp.AsSegment)

        If lbICMVDetected Then
          ' CMV, frequency and amplitude are written only when at least one row was in mode 1. The
          ' units for frequency and amplitude come from their SIGNALSPEC sections.
          .DataSourceAsSingle(eDataSource.LeicaIcmv).SetValues(loData.ICMV.AsSegment)

          .Frequency.SetValues(loData.Frequency.AsSegment, loSignals(eSignal.Frequency).Unit)
          .Amplitude.SetValues(loData.Amplitude.AsSegment, loSignals(eSignal.Amplitude).Unit)

        End If

        .CompactionMode.SetValues(loData.CompactionMode.AsSegment)

        If loSignalMap.Contains(eSignal.Direction) Then
          .RollerDirection.SetValues(loData.RollerDirection.AsSegment)
        End If

        If loData.MachineID.Count > 0 Then
          .MachineID.SetValues(loData.MachineID.AsSegment)
        End If

        If loData.DesignID.Count > 0 Then
          .DesignName.SetValues(loData.DesignID.AsSegment)
        End If

        If lbHasEstimatedICMV Then
          ' The temperature unit comes from its SIGNALSPEC section.
          .SurfaceTemperature.SetValues(loData.Temperature.AsSegment, loSignals(eSignal.Temperature).Unit)
        End If

        ' File created, yay!  Save header information
        .OriginalHeaders.SetValue(loBuffer.ToString)

        ' Process 
        If Me.Process(aResult.File) Then
          ' The imported count is read from the file's timestamps after Process has run.
          aResult.Result = eFileImportResult.FileImported
          aResult.NumImported = aResult.File.Timestamp.Length
        Else
          aResult.Result = eFileImportResult.DataFilteredOut
        End If

      Else
        aResult.Result = eFileImportResult.DataFilteredOut
      End If

    End With

  End Sub

End Class
