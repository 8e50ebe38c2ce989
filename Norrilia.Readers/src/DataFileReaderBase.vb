Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports LORDATIX.Collections
Imports LORDATIX.Geometry
Imports LORDATIX.GeoFramework
Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports System.Threading
Imports System.Threading.Tasks
Imports Norrilia.Resources
Imports NorriliaLanguages = Norrilia.Languages
Imports TaggedDataStorage
Imports System.Security.Principal
Imports LORDATIX

Public MustInherit Class DataFileReaderBase
  Inherits FileSourceReader

#Region "Inner Classes"

  ''' <summary>
  ''' Contains information about a single data source, including initialization info and info imported
  ''' directly from the file.
  ''' </summary>
  ''' <remarks>This class is provided to let other people extend the data source readers w/o changing
  ''' all existing data source readers to use a new class.</remarks>
  Protected Friend Class DataSourceInfo

    Public Property MeasurementName As String
    ''' <summary>
    ''' The ID of the measurement block describing the data set.
    ''' </summary>
    Public Property BlockID As Short
    Public Property UnitID As eUnit = eUnit.None
    ''' <summary>
    ''' This ID is used to describe one of possibly several different data sources contained in
    ''' a single file.  It identifies the data set detected as a measurement that is being
    ''' identified in the initialization info.
    ''' </summary>
    Public Property ID As String
    Public Property Index As Byte
    Public Property Height As New TGSingle
    Public Property FootprintParallel As New TGSingle
    Public Property FootprintPerpendicular As New TGSingle
    Public Property OffsetParallel As New TGSingle
    Public Property OffsetPerpendicular As New TGSingle
    ''' <summary>
    ''' Name of the offset-parallel and offset-perpendicular location, ie. antenna, center of gravity, etc.
    ''' Additional location data can be added as well.
    ''' </summary>
    Public Property OffsetName As String
    Public Property RecordingInterval As RecordingInterval
    ''' <summary>
    ''' This ID must match one of the known transformations supported by all of Norrilia
    ''' </summary>
    ''' <remarks>Do not rename this without also changing the saved data file version numbers so
    ''' that older files will still load correctly.
    ''' </remarks>
    Public Property Transformation As String
    Public Property ThresholdMin As New TGDouble
    Public Property ThresholdMinComp As eComparison
    Public Property ThresholdMax As New TGDouble
    Public Property ThresholdMaxComp As eComparison
    Public Property DataQuality As New TGSingleArray

  End Class

#End Region

#Region "Variables"

  'Allows tracking of importers for any version conflicts
  Private miRawImporterVersion As Integer
  Private _RawImporterVersionDps As Integer
  Private miAllPassesImporterVersion As Integer
  Private miFinalCoverageImporterVersion As Integer

  'Allows tracking of processor versions for any processing/grid conflicts
  Private miRawProcessorVersion As Integer
  Private _RawProcessorVersionIC As Integer
  Private miAllPassesProcessorVersion As Integer
  Private miFinalCoverageProcessorVersion As Integer
  Private _MappingPath As String
  Private _LookupTables As LookupTables

#End Region

#Region "Properties"

#Region "Versions"

  ''' <summary>
  ''' Identifies the version of the raw data importer.
  ''' </summary>
  ''' <remarks>Change this to a higher number when something changes in the reader that would
  ''' affect the data that should be imported into the database.</remarks>
  Public Property RawVersion As Integer
    Get
      Return miRawImporterVersion
    End Get
    Protected Set(value As Integer)
      miRawImporterVersion = value
    End Set
  End Property

  ''' <summary>
  ''' Identifies the version of the raw data importer for data imported via Data Processing Service.
  ''' </summary>
  ''' <remarks>Change this to a higher number when something changes in the reader that would
  ''' affect the data that should be imported into the database.</remarks>
  Public Property RawImporterVersionDps As Integer
    Get
      Return _RawImporterVersionDps
    End Get
    Protected Set(value As Integer)
      _RawImporterVersionDps = value
    End Set
  End Property

  ''' <summary>
  ''' Identifies the version of the all-passes importer.
  ''' </summary>
  ''' <remarks>Change this to a higher number when something changes in the reader that would
  ''' affect the data that should be imported into the database.</remarks>
  Public Property AllPassesVersion As Integer
    Get
      Return miAllPassesImporterVersion
    End Get
    Protected Set(value As Integer)
      miAllPassesImporterVersion = value
    End Set
  End Property

  ''' <summary>
  ''' Identifies the version of the final coverage data importer.
  ''' </summary>
  ''' <remarks>Change this to a higher number when something changes in the reader that would
  ''' affect the data that should be imported into the database.  The value is used along with
  ''' the entity IDs to uniquely identify a specific set of data imported into the database over
  ''' all time.</remarks>
  Public Property FinalCoverageVersion As Integer
    Get
      Return miFinalCoverageImporterVersion
    End Get
    Protected Set(value As Integer)
      miFinalCoverageImporterVersion = value
    End Set
  End Property

  ''' <summary>
  ''' Identifies the version of the raw data processor.
  ''' </summary>
  ''' <remarks>Change this to a higher number when the process should generate new raw data that
  ''' should overwrite the current raw data.  Change this after changing the processor code in
  ''' a way that affects the generated data and after increasing the file version of any data
  ''' elements written by the processor.</remarks>
  Public Property RawProcessorVersion As Integer
    Get
      Return miRawProcessorVersion
    End Get
    Protected Set(value As Integer)
      miRawProcessorVersion = value
    End Set
  End Property

  ''' <summary>
  ''' Identifies the version of the raw data processor.
  ''' </summary>
  ''' <remarks>Change this to a higher number when the process should generate new raw data that
  ''' should overwrite the current raw data.  Change this after changing the processor code in
  ''' a way that affects the generated data and after increasing the file version of any data
  ''' elements written by the processor.</remarks>
  Public Property RawProcessorVersionIC As Integer
    Get
      Return _RawProcessorVersionIC
    End Get
    Protected Set(value As Integer)
      _RawProcessorVersionIC = value
    End Set
  End Property

  ''' <summary>
  ''' Identifies the version of the all-passes processor.
  ''' </summary>
  ''' <remarks>Change this to a higher number when the processor code has been changed and when
  ''' compatibility with previously saved Norrilia files has been broken.  Some but not all of the
  ''' times that this has been changed the versions for the data in the Norrilia files has also been
  ''' changed.</remarks>
  Public Property AllPassesProcessorVersion As Integer
    Get
      Return miAllPassesProcessorVersion
    End Get
    Protected Set(value As Integer)
      miAllPassesProcessorVersion = value
    End Set
  End Property

  ''' <summary>
  ''' Identifies the version of the final coverage data processor.
  ''' </summary>
  ''' <remarks>Change this to a higher number when the processor code has been changed and when
  ''' compatibility with previously saved Norrilia files has been broken.  Some but not all of the
  ''' times that this has been changed the versions for the data in the Norrilia files has also been
  ''' changed.</remarks>
  Public Property FCProcessorVersion As Integer
    Get
      Return miFinalCoverageProcessorVersion
    End Get
    Protected Set(value As Integer)
      miFinalCoverageProcessorVersion = value
    End Set
  End Property

  Public ReadOnly Property MappingPath As String
    Get
      Return _MappingPath
    End Get
  End Property

  Public ReadOnly Property LookupTables() As LookupTables
    Get
      Return _LookupTables
    End Get
  End Property
#End Region

#End Region


  Public Sub ImportData(aFileSourceManager As FileSourceManager,
                        aFileSourceIndex As Integer,
                        aoParameters As FileInitialization,
                        aoResult As FileImportResult,
                        aoCancelToken As CancellationToken)
    ' The manager is checked before it is indexed. aFileSourceIndex must be a valid index into
    ' FileSources.
    If aFileSourceManager Is Nothing Then Throw New ArgumentNullException(paramName:="aFileSourceManager")
    ImportData(aFileSourceManager,
               aFileSourceManager.FileSources(aFileSourceIndex),
               aoParameters,
               aoResult,
               aoCancelToken)
  End Sub

#Region "Public Methods"
  ''' <summary>
  ''' The lookup tables and mapping path are set only here and are read-only afterwards.
  ''' </summary>
  Protected Sub New(aLookupTables As LookupTables, aMappingPath As String)
    _LookupTables = aLookupTables
    _MappingPath = aMappingPath
  End Sub
#End Region

#Region "Friend Functions"

  ''' <summary>
  ''' Determines if import settings have been saved with the specified file and if so, reads them into
  ''' an object suitable initializing a reader.
  ''' </summary>
  ''' <param name="aFileSource">Contains the information About an existing file.</param>
  ''' <returns>If the file has already been saved with initialization settings, the settings are returned;
  ''' otherwise, <b>Nothing</b> is returned.</returns>
  ''' <remarks>Do not expose this function as public on the SDK.  It is for internal use.</remarks>
  Public Shared Function ReadImportSettings(aFileSource As FileSource) As FileInitialization
    If aFileSource Is Nothing Then Throw New ArgumentNullException(paramName:="aFileSource")

    Dim oSettings As FileInitialization = Nothing
    ' In VB a Nothing string compares equal to String.Empty, so a missing entry from
    ' SingleOrDefault skips the block. SingleOrDefault throws if two paths match the name
    ' ignoring case.
    If aFileSource.Paths.SingleOrDefault(Function(item) item.Equals("ImportParameters.xml",
                                                                    StringComparison.OrdinalIgnoreCase)) <> String.Empty Then
      Using oStream As Stream = aFileSource.OpenStream("ImportParameters.xml")
        If oStream IsNot Nothing Then
          Dim oDoc As XPathDocument
          Using oReader As XmlReader = XmlReader.Create(oStream)
            oDoc = New XPathDocument(oReader)
          End Using
          Dim oData As XPathNavigator = oDoc.CreateNavigator
          ' This moves onto the document's root element, where FileInitialization.Read starts
          ' reading.
          oData.MoveToFirstChild()

          oSettings = New FileInitialization
          oSettings.Read(oData, Nothing)
        End If
      End Using
    End If
    ' Nothing when the settings file is absent or its stream cannot be opened.
    Return oSettings
  End Function

  ''' <summary>
  ''' Handles final processing of a data file that is independent of the type of information
  ''' stored in the file.
  ''' </summary>
  ''' <param name="aDataFile">The data file that has been imported.</param>
  ''' <returns>True if the file was successfully processed; false if it was not.</returns>
  Public Overridable Function Process(aDataFile As DataFile) As Boolean
    If aDataFile Is Nothing Then Throw New ArgumentNullException(paramName:="aDataFile")

    'Default the name if none has been provided.
    If aDataFile.Name.Length = 0 Then
      aDataFile.Name.SetValue(aDataFile.CoverageType.ToString())
    End If

    'Override this method to add any pre-processing needed by a particular data file.
    If aDataFile.Derived.GetValue = False Then
      aDataFile.CreateSortByTime()
    End If
    Return True
  End Function

  ''' <summary>
  ''' The base reader never reports a match and returns String.Empty; readers that can match
  ''' override this.
  ''' </summary>
  Public Overridable Function FindMatch(aSource As FileSource, aComparisons As FileSourceManager) As String
    Return String.Empty
  End Function

  ''' <summary>
  ''' Determines the number of rows of data available in the source file.
  ''' </summary>
  ''' <param name="aoStream">The stream that will be read.</param>
  ''' <param name="aiStreamLength">The number of bytes of data.</param>
  ''' <param name="aiLineLength">The length of a row in bytes.</param>
  ''' <returns>The number of rows the variables need to be sized to handle.</returns>
  Protected Shared Function CountRows(aoStream As Stream,
                                      aiStreamLength As Int64,
                                      aiLineLength As Integer) As Integer
    If aoStream Is Nothing Then Throw New ArgumentNullException(paramName:="aoStream")
    Dim iRawRows As Integer

    ' A zero length means the caller does not know it. The stream length is used when seekable,
    ' otherwise a fixed 500,000 rows. The result is 20% over the exact row count: 1,000,000
    ' bytes with 100-byte rows gives 12,000. aiLineLength must be positive, because zero makes
    ' the quotient infinite and Convert.ToInt32 throws.
    If aiStreamLength = 0 Then
      If aoStream.CanSeek Then
        iRawRows = Convert.ToInt32(1.2 * aoStream.Length / aiLineLength)
      Else
        iRawRows = 500000
      End If
    Else
      iRawRows = Convert.ToInt32(1.2 * aiStreamLength / aiLineLength)
    End If

    Return iRawRows
  End Function

  ''' <summary>
  ''' Converts the *Projected* or *Recorded* coordinates to the *Primary* and *Secondary* coordinate
  ''' system defined in the initialization parameters.  The data is assumed to be stored in linear
  ''' units in the <paramref name="aSourceX"/> and <paramref name="aSourceY"/> parameters and will
  ''' be stored in the units specified by the initialization parameters in the "..." array properties.
  ''' </summary>
  ''' <param name="aSourceX">The raw position data to process.</param>
  ''' <param name="aSourceY">The raw position data to process.</param>
  ''' <param name="aTargetX">The array where the data will be stored.</param>
  ''' <param name="aTargetY">The array where the data will be stored.</param>
  ''' <param name="aInitialization">The initialization parameters that define the coordinate systems.</param>
  ''' <param name="aoFile">The file being populated.</param>
  ''' <returns>True if the data was processed successfully; false if a conversion error occured.</returns>
  ''' <remarks>No reduction in accuracy has been noted using single precision and it allows less
  ''' storage.</remarks>
  Protected Shared Function ProcessCoordinates(aSourceX As FixedList(Of Double),
                                               aSourceY As FixedList(Of Double),
                                               aTargetX As TGDoubleArray,
                                               aTargetY As TGDoubleArray,
                                               aInitialization As FileInitialization,
                                               aoFile As DataFile) As Boolean
    If aSourceX Is Nothing Then Throw New ArgumentNullException(paramName:="aSourceX")
    If aSourceY Is Nothing Then Throw New ArgumentNullException(paramName:="aSourceY")
    If aTargetX Is Nothing Then Throw New ArgumentNullException(paramName:="aTargetX")
    If aTargetY Is Nothing Then Throw New ArgumentNullException(paramName:="aTargetY")
    If aInitialization Is Nothing Then Throw New ArgumentNullException(paramName:="aInitialization")
    If aoFile Is Nothing Then Throw New ArgumentNullException(paramName:="aoFile")

    Dim bSuccess As Boolean
    If aInitialization.PrimarySRS.IsGeographic Then
      ' When no secondary system was given, the UTM zone comes from all longitudes and the
      ' hemisphere from the first latitude only. The choice is written back into
      ' aInitialization, so later calls with the same settings reuse the same zone.
      If aInitialization.SecondarySRS Is Nothing _
         AndAlso aSourceX.Count > 0 AndAlso aSourceY.Count > 0 Then
        Dim iZone As Integer = GeoUtils.UTMZoneFromLongitudes(aSourceX.SourceArray)
        Dim eHemi As eHemisphere = GeoUtils.HemisphereFromLatitude(aSourceY.SourceArray(0))
        aInitialization.SecondarySRS = KnownSpatialReferences.FromUTMZoneID(iZone, eHemi)
      End If

      ' This is still Nothing when the source arrays were empty or no UTM system matched; the
      ' conversion is then not attempted.
      If aInitialization.SecondarySRS Is Nothing Then
        Return False
      End If

      'Convert from the projected or raw coordinates to the final coordinate system
      Dim oResult As ArrayResult = Projection.ArrayConversion(aSourceX.SourceArray,
                                                              aSourceY.SourceArray,
                                                              aSourceX.Count,
                                                              aInitialization.PrimarySRS,
                                                              aInitialization.SecondarySRS)
      ' A conversion reported as successful still fails if any output is NaN or infinite. One
      ' bad point rejects the whole set, leaving the targets and the file's spatial reference
      ' unchanged.
      If oResult.Result = eConversionResult.Suceeded Then
        For I As Integer = 0 To oResult.Length - 1
          If Double.IsNaN(oResult.X(I)) OrElse Double.IsNaN(oResult.Y(I)) OrElse
             Double.IsInfinity(oResult.X(I)) OrElse Double.IsInfinity(oResult.Y(I)) Then
            oResult.Result = eConversionResult.Failed
            Exit For
          End If
        Next
      End If

      If oResult.Result = eConversionResult.Suceeded Then
        aTargetX.SetValues(oResult.X)
        aTargetY.SetValues(oResult.Y)
        aoFile.SpatialReference = aInitialization.SecondarySRS
        bSuccess = True
      Else
        'If an error occured, exit processing.
        bSuccess = False
      End If
    Else
      'Original was in cartesian coordiantes, not surveyors' linear coordinates.
      'Add the data to the file and use the point coordinates as meters.
      aTargetX.SetValues(aSourceX.AsSegment, aInitialization.DistanceUnit)
      aTargetY.SetValues(aSourceY.AsSegment, aInitialization.DistanceUnit)
      ' Web Mercator keeps the known instance. Any other projected system is recorded with
      ' meters as its unit.
      If aInitialization.PrimarySRS.Matches(KnownSpatialReferences.WebMercator, False) Then
        aoFile.SpatialReference = KnownSpatialReferences.WebMercator
      Else
        aoFile.SpatialReference = New SpatialReferenceSystem(aInitialization.PrimarySRS, eUnit.Meter)
      End If
      bSuccess = True
    End If

    Return bSuccess
  End Function

  ''' <summary>
  ''' Converts the *Projected* or *Recorded* coordinates to the *Primary* and *Secondary* coordinate
  ''' system defined in the initialization parameters.  The data is assumed to be stored in linear
  ''' units in the <paramref name="aSourceX"/> and <paramref name="aSourceY"/> parameters and will
  ''' be stored in the units specified by the initialization parameters in the "..." array properties.
  ''' </summary>
  ''' <param name="aSourceX">The raw position data to process.</param>
  ''' <param name="aSourceY">The raw position data to process.</param>
  ''' <param name="aTargetX">The array where the data will be stored.</param>
  ''' <param name="aTargetY">The array where the data will be stored.</param>
  ''' <param name="aoFile">The file being populated.</param>
  ''' <returns>True if the data was processed successfully; false if a conversion error occured.</returns>
  ''' <remarks>No reduction in accuracy has been noted using single precision and it allows less
  ''' storage.</remarks>
  Protected Shared Function ProcessCoordinates(aSourceX As FixedList(Of Double),
                                               aSourceY As FixedList(Of Double),
                                               aTargetX As TGDoubleArray,
                                               aTargetY As TGDoubleArray,
                                               aoFile As DataFile) As Boolean
    If aSourceX Is Nothing Then Throw New ArgumentNullException(paramName:="aSourceX")
    If aSourceY Is Nothing Then Throw New ArgumentNullException(paramName:="aSourceY")
    If aTargetX Is Nothing Then Throw New ArgumentNullException(paramName:="aTargetX")
    If aTargetY Is Nothing Then Throw New ArgumentNullException(paramName:="aTargetY")
    If aoFile Is Nothing Then Throw New ArgumentNullException(paramName:="aoFile")

    Dim bSuccess As Boolean
    ' The source system is taken from aoFile.SpatialReference, which must be set first. On
    ' success it is replaced by the UTM system, so a second call sees a projected system. The
    ' geographic branch reads the first latitude, so the sources must not be empty.
    If aoFile.SpatialReference.IsGeographic Then
      Dim iZone As Integer = GeoUtils.UTMZoneFromLongitudes(aSourceX.SourceArray)
      Dim eHemi As eHemisphere = GeoUtils.HemisphereFromLatitude(aSourceY.SourceArray(0))
      Dim szPrimarySrs As SpatialReferenceSystem = KnownSpatialReferences.FromUTMZoneID(iZone, eHemi)

      If szPrimarySrs Is Nothing Then
        Return False
      End If

      'Convert from the projected or raw coordinates to the final coordinate system
      'Convert the target SRS
      Dim oResult As ArrayResult = Projection.ArrayConversion(aSourceX.SourceArray,
                                                              aSourceY.SourceArray,
                                                              aSourceX.Count,
                                                              aoFile.SpatialReference,
                                                              szPrimarySrs)
      If oResult.Result = eConversionResult.Suceeded Then
        For I As Integer = 0 To oResult.Length - 1
          If Double.IsNaN(oResult.X(I)) OrElse Double.IsNaN(oResult.Y(I)) OrElse
             Double.IsInfinity(oResult.X(I)) OrElse Double.IsInfinity(oResult.Y(I)) Then
            oResult.Result = eConversionResult.Failed
            Exit For
          End If
        Next
      End If

      If oResult.Result = eConversionResult.Suceeded Then
        aTargetX.SetValues(oResult.X)
        aTargetY.SetValues(oResult.Y)
        aoFile.SpatialReference = szPrimarySrs
        bSuccess = True
      Else
        'If an error occured, exit processing.
        bSuccess = False
      End If
    Else
      'Original was in cartesian coordiantes, not surveyors' linear coordinates.
      'Add the data to the file and use the point coordinates as meters.
      aTargetX.SetValues(aSourceX.AsSegment, aoFile.SpatialReference.Unit)
      aTargetY.SetValues(aSourceY.AsSegment, aoFile.SpatialReference.Unit)
      bSuccess = True
    End If

    Return bSuccess
  End Function

  ''' <summary>
  ''' Converts the <paramref name="aSourceX"/> and <paramref name="aSourceY"/> parameters to the unit
  ''' of the current <paramref name="aoFile"/>.  The data is assumed to be stored in linear
  ''' units in the <paramref name="aSourceX"/> and <paramref name="aSourceY"/> parameters and will
  ''' be stored in the units specified by the initialization parameters in the "..." array properties.
  ''' </summary>
  ''' <param name="aSourceX">The raw position data to process.</param>
  ''' <param name="aSourceY">The raw position data to process.</param>
  ''' <param name="aTargetX">The array where the data will be stored.</param>
  ''' <param name="aTargetY">The array where the data will be stored.</param>
  ''' <param name="aoFile">The file being populated.</param>
  ''' <returns>True if the data was processed successfully; false if a conversion error occured.</returns>
  ''' <remarks>No reduction in accuracy has been noted using single precision and it allows less
  ''' storage.</remarks>
  Protected Shared Function ProcessCoordinates(aSourceX() As Double,
                                               aSourceY() As Double,
                                               aTargetX As TGDoubleArray,
                                               aTargetY As TGDoubleArray,
                                               aoFile As DataFile) As Boolean
    If aSourceX Is Nothing Then Throw New ArgumentNullException(paramName:="aSourceX")
    If aSourceY Is Nothing Then Throw New ArgumentNullException(paramName:="aSourceY")
    If aTargetX Is Nothing Then Throw New ArgumentNullException(paramName:="aTargetX")
    If aTargetY Is Nothing Then Throw New ArgumentNullException(paramName:="aTargetY")
    If aoFile Is Nothing Then Throw New ArgumentNullException(paramName:="aoFile")

    Dim bSuccess As Boolean
    If aoFile.SpatialReference.IsGeographic Then
      Dim iZone As Integer = GeoUtils.UTMZoneFromLongitudes(aSourceX)
      Dim eHemi As eHemisphere = GeoUtils.HemisphereFromLatitude(aSourceY(0))
      Dim szPrimarySrs As SpatialReferenceSystem = KnownSpatialReferences.FromUTMZoneID(iZone, eHemi)

      If szPrimarySrs Is Nothing Then
        Return False
      End If

      'Convert from the projected or raw coordinates to the final coordinate system
      'Convert the target SRS
      Dim oResult As ArrayResult = Projection.ArrayConversion(aSourceX,
                                                              aSourceY,
                                                              aSourceX.Length,
                                                              aoFile.SpatialReference,
                                                              szPrimarySrs)
      If oResult.Result = eConversionResult.Suceeded Then
        For I As Integer = 0 To oResult.Length - 1
          If Double.IsNaN(oResult.X(I)) OrElse Double.IsNaN(oResult.Y(I)) OrElse
             Double.IsInfinity(oResult.X(I)) OrElse Double.IsInfinity(oResult.Y(I)) Then
            oResult.Result = eConversionResult.Failed
            Exit For
          End If
        Next
      End If

      If oResult.Result = eConversionResult.Suceeded Then
        aTargetX.SetValues(oResult.X)
        aTargetY.SetValues(oResult.Y)
        aoFile.SpatialReference = szPrimarySrs
        bSuccess = True
      Else
        'If an error occured, exit processing.
        bSuccess = False
      End If
    Else
      'Original was in cartesian coordiantes, not surveyors' linear coordinates.
      'Add the data to the file and use the point coordinates as meters.
      aTargetX.SetValues(aSourceX, aoFile.SpatialReference.Unit)
      aTargetY.SetValues(aSourceY, aoFile.SpatialReference.Unit)

      'Make sure we store web mercator data as meters
      If aoFile.SpatialReference.Unit <> eUnit.Meter Then
        aoFile.SpatialReference = New SpatialReferenceSystem(aoFile.SpatialReference, eUnit.Meter)
      End If

      bSuccess = True
    End If

    Return bSuccess
  End Function

  ''' <summary>
  ''' Calculates derived position/timing values that are not machine-specific.
  ''' </summary>
  ''' <param name="aFile">The file to be processed.</param>
  ''' <returns>True if the data was processed successfully; false if a conversion error occured.</returns>
  ''' <remarks>These include the speed and heading values.</remarks>
  Protected Shared Function CreateMachineSpecificData(aFile As DataFile) As Boolean
    ' The defaults are two points per window (-1) and a 10 second heading gap.
    Return CreateMachineSpecificData(aFile, -1, 10)
  End Function

  ''' <summary>
  ''' Calculates derived position/timing values that are machine-specific.
  ''' </summary>
  ''' <param name="aFile">The file to be processed.</param>
  ''' <param name="aiNumPointsToAverage"></param>
  ''' <param name="aMaxHeadingTimeGap"></param>
  ''' <returns>True if the data was processed successfully; false if a conversion error occured.</returns>
  ''' <remarks>These include the speed and heading values.</remarks>
  Protected Shared Function CreateMachineSpecificData(aFile As DataFile,
                                                      aiNumPointsToAverage As Integer,
                                                      aMaxHeadingTimeGap As Integer) As Boolean
    Dim oMachineIDs As HashSet(Of Integer) = Nothing
    Dim iLastID As Integer
    Dim iMachIDs() As Integer = Nothing

    Dim singHeading, singSpeed As Single
    Dim numsPerAve As Integer
    Dim smallEightX(), smallEightY() As Double
    Dim singHeadArr(), speedArr() As Single
    Dim xBig, yBig As Double
    Dim startIndex, endIndex As Integer
    Dim machinePos As FixedList(Of Integer)
    Dim linearIndexes() As Integer
    Dim times() As Long

    Dim useInterval As Double

    'Creating estimates for heading and speed only works for a single linear file.

    Dim eigthSecond As Double = 10000000
    ' The trailing & makes the literal a Long, so the product is computed as Long. Left as
    ' Integer, a gap of 215 seconds or more would overflow. With the default of 10 seconds the
    ' limit is 100,000,000 ticks.
    Dim maxGapBetweenHeadingPoints As Long = aMaxHeadingTimeGap * 10000000&

    'For now don't do derived data for drum coverage
    If aFile Is Nothing Then Throw New ArgumentNullException(paramName:="aFile")

    ' Heading and speed are only derived for linear coverage and only when the file has none, so
    ' values read from the file are never overwritten.
    Dim bTryHeading As Boolean = aFile.CoverageType.GetValue = eCoverageType.Linear _
                               AndAlso aFile.Heading.Length = 0
    If bTryHeading Then
      ' A single point cannot give a direction. The heading channels are sized to one default
      ' entry so later steps find a value per point.
      If aFile.RecordedEasting.Length = 1 Then
        aFile.Heading.Resize(1, False)
        aFile.RecordedHeading.Resize(1, False)
        Return True
      ElseIf aFile.Easting.Length = 1 Then
        aFile.Heading.Resize(1, False)
        Return True
      End If
    ElseIf aFile.Timestamp.Length = 1 Then
      Return True
    End If

    Try
      ' The sort must be created before TimeSortedIndexes is read. Every window below relies on
      ' that order.
      aFile.CreateSortByTime()
      Dim sortedIndexes() As Integer = aFile.TimeSortedIndexes.GetValues()
      Dim machIDs() As Integer = aFile.MachineID.GetValues()
      If aFile.MachineID.Length > 0 Then
        oMachineIDs = New HashSet(Of Integer)
        iMachIDs = aFile.MachineID.GetValues()
        For O As Integer = 0 To iMachIDs.Length - 1
          ' Only changes between consecutive rows are offered to the set, which skips the hash
          ' lookup for long runs from one machine. The HashSet still removes repeats that are
          ' not adjacent.
          If O = 0 OrElse iMachIDs(O) <> iLastID Then
            oMachineIDs.Add(iMachIDs(O))
            iLastID = iMachIDs(O)
          End If
        Next
      End If

      If aFile.RecordedEasting.Length = 0 Then
        smallEightX = aFile.Easting.GetValues()
        smallEightY = aFile.Northing.GetValues()
        times = aFile.Timestamp.GetValuesAsTicks()
        linearIndexes = sortedIndexes
        iMachIDs = machIDs
      Else
        ' Recorded positions hold one entry per raw record, while rows can repeat a record (see
        ' OriginalIndex). Walking the time-sorted rows and keeping only the first row of each
        ' run of equal OriginalIndex gives one index and one timestamp per raw record.
        Dim iIndex As Integer = -1
        smallEightX = aFile.RecordedEasting.GetValues()
        smallEightY = aFile.RecordedNorthing.GetValues()
        Dim iOriginalIndexes() As Integer = aFile.OriginalIndex.GetValues()
        Dim llTimes() As Long = aFile.Timestamp.GetValuesAsTicks()
        'This can be done more efficiently by using a fixedlist and also creating estimated speeds and headings
        'directly after the drum line data.
        Dim iCurrent1 As Integer = 0
        linearIndexes = New Integer(smallEightX.Length - 1) {}
        times = New Long(smallEightX.Length - 1) {}
        For Each iSort As Integer In sortedIndexes
          If iIndex <> iOriginalIndexes(iSort) Then
            iIndex = iOriginalIndexes(iSort)
            linearIndexes(iCurrent1) = iIndex
            times(iIndex) = llTimes(iSort)
            iCurrent1 += 1
          End If
        Next

        ' A Nothing oMachineIDs makes this comparison Nothing, which If treats as False. Without
        ' machine IDs the per-row machine array is therefore never rebuilt.
        If oMachineIDs?.Count > 1 Then
          iMachIDs = New Integer(smallEightX.Length - 1) {}
          iCurrent1 = 0
          For Each iSort As Integer In sortedIndexes
            If iIndex <> iOriginalIndexes(iSort) Then
              iIndex = iOriginalIndexes(iSort)
              iMachIDs(iIndex) = machIDs(iSort)
              iCurrent1 += 1
            End If
          Next
        End If
      End If

      'Figure out the number of points to average on either side.
      If aiNumPointsToAverage = -1 Then
        numsPerAve = 2
      ElseIf times.Length < aiNumPointsToAverage Then
        numsPerAve = times.Length
      Else
        numsPerAve = aiNumPointsToAverage
      End If

      Dim numsPerAveMin1 As Integer = numsPerAve - 1

      If bTryHeading Then
        singHeadArr = New Single(smallEightX.Length - 1) {}
      Else
        singHeadArr = Array.Empty(Of Single)
      End If

      Dim bTrySpeed As Boolean = aFile.CoverageType.GetValue = eCoverageType.Linear _
                               AndAlso aFile.Speed.Length = 0
      If bTrySpeed Then
        'Create speed estimates.
        speedArr = New Single(smallEightX.Length - 1) {}
      Else
        speedArr = Array.Empty(Of Single)
      End If

      ' OrElse is needed here: oMachineIDs is Nothing when the file has no machine IDs. With a
      ' single machine, every point belongs to one track.
      If aFile.MachineID.Length = 0 OrElse oMachineIDs.Count = 1 Then
        If bTrySpeed Then
          'The format for speed estimates.  Assumes sorted by time
          For O As Integer = 0 To (smallEightX.Length \ numsPerAve - 1) * numsPerAve
            startIndex = linearIndexes(O)
            endIndex = linearIndexes(O + numsPerAveMin1)

            'Rather complicated check to handle start/stop times.
            If Not ValidateTimeInterval(times, startIndex, endIndex, 100000000) Then
              ' When the window spans a time gap, a point other than index 0 reuses the last
              ' computed speed (0 before any was computed). Index 0 instead shrinks the window
              ' to the next sorted point, so the first record always gets a computed value.
              If startIndex <> 0 Then
                speedArr(startIndex) = singSpeed
                Continue For
              Else
                'Set the timing value to the next index's value.
                ' This works because sort by time thrashed the sort by index
                endIndex = linearIndexes(O + 1)
              End If
            End If

            ' Equal timestamps make useInterval zero, so the speed becomes infinite, or NaN when
            ' the two points also coincide.
            useInterval = Convert.ToDouble(times(endIndex) - times(startIndex)) / eigthSecond
            singSpeed = Convert.ToSingle(GeometryUtils.LineLengthDouble(smallEightX(endIndex),
                                                                        smallEightY(endIndex),
                                                                        smallEightX(startIndex),
                                                                        smallEightY(startIndex)) / useInterval)

            speedArr(startIndex) = singSpeed
          Next

          ' The tail starts at the last window start and runs to the end. Each point left
          ' without its own window takes the last speed computed. With 10 points and numsPerAve
          ' 2, O runs 8..9.
          For O As Integer = (smallEightX.Length \ numsPerAve - 1) * numsPerAve To speedArr.Length - 1
            'fixes issues with 0 offset for drum data.
            startIndex = linearIndexes(O)
            speedArr(startIndex) = singSpeed
          Next
        End If

        If bTryHeading Then
          For O As Integer = 0 To (smallEightX.Length \ numsPerAve - 1) * numsPerAve
            startIndex = linearIndexes(O)
            endIndex = linearIndexes(O + numsPerAveMin1)

            'Rather complicated check to handle start/stop times.
            If Not ValidateTimeInterval(times, startIndex, endIndex, maxGapBetweenHeadingPoints) AndAlso startIndex <> 0 Then
              singHeadArr(startIndex) = singHeading
              Continue For
            End If

            xBig = smallEightX(endIndex) - smallEightX(startIndex)
            yBig = smallEightY(endIndex) - smallEightY(startIndex)
            ' Atan2 gives radians counter-clockwise from the positive easting axis. A purely
            ' vertical move gives +pi/2 (north) or -pi/2 (south). When both differences are
            ' zero, the previous heading is kept, because the points carry no direction.
            If xBig = 0 Then
              'If no change, 0 or pi
              If yBig < 0 Then singHeading = CSng(-Math.PI / 2)
              If yBig > 0 Then singHeading = CSng(Math.PI / 2)
              'Else if no change, leave 0, pi/2, or pi since no significant direction information
            Else
              'Else have a line so calculate heading.
              singHeading = CSng(Math.Atan2(yBig, xBig))
            End If

            singHeadArr(startIndex) = singHeading
          Next

          For O As Integer = (smallEightX.Length \ numsPerAve - 1) * numsPerAve To singHeadArr.Length - 1
            'fixes issues with 0 offset for drum data.
            startIndex = linearIndexes(O)
            singHeadArr(startIndex) = singHeading
          Next
        End If
      Else
        ' Each machine is handled as its own track. machinePos collects that machine's indexes
        ' in time order, so speed and heading never span points from two machines. It is cleared
        ' after each machine and reused.
        machinePos = New FixedList(Of Integer)
        machinePos.Resize(iMachIDs.Length)
        For Each iMachID As Integer In oMachineIDs
          For O As Integer = 0 To iMachIDs.Length - 1
            startIndex = linearIndexes(O)
            If iMachIDs(startIndex) <> iMachID Then
              Continue For
            End If
            machinePos.Add(startIndex)
          Next
          If bTrySpeed Then
            For O As Integer = 0 To (machinePos.Count \ numsPerAve - 1) * numsPerAve
              startIndex = machinePos.SourceArray(O)
              endIndex = machinePos.SourceArray(O + numsPerAveMin1)

              'Rather complicated check to handle start/stop times.
              If Not ValidateTimeInterval(times, startIndex, endIndex, 100000000) Then
                If startIndex <> 0 Then
                  speedArr(startIndex) = singSpeed
                  Continue For
                Else
                  endIndex = machinePos.SourceArray(O + 1)
                End If
              End If

              useInterval = Convert.ToDouble(times(endIndex) - times(startIndex)) / eigthSecond
              singSpeed = Convert.ToSingle(GeometryUtils.LineLengthDouble(smallEightX(endIndex),
                                                                          smallEightY(endIndex),
                                                                          smallEightX(startIndex),
                                                                          smallEightY(startIndex)) / useInterval)

              speedArr(startIndex) = singSpeed
            Next

            For O As Integer = Math.Max(0, (machinePos.Count \ numsPerAve - 1) * numsPerAve) To machinePos.Count - 1
              'Fixes issues with 0 offset for drum data.
              startIndex = machinePos.SourceArray(O)
              If iMachIDs(startIndex) <> iMachID Then
                Continue For
              End If
              speedArr(startIndex) = singSpeed
            Next
          End If

          If bTryHeading Then
            ' Heading restarts at 0 for each machine. singSpeed is not reset, so a failed first
            ' window of this machine reuses the previous machine's last speed.
            singHeading = 0.0F
            For O As Integer = 0 To (machinePos.Count \ numsPerAve - 1) * numsPerAve
              'Jump to the calculation position for this sensor's register
              startIndex = machinePos.SourceArray(O)
              endIndex = machinePos.SourceArray(O + numsPerAveMin1)
              If Not ValidateTimeInterval(times,
                                          startIndex,
                                          endIndex,
                                          maxGapBetweenHeadingPoints) AndAlso startIndex <> 0 Then
                singHeadArr(startIndex) = singHeading
                Continue For
              End If

              xBig = smallEightX(endIndex) - smallEightX(startIndex)
              yBig = (smallEightY(endIndex) - smallEightY(startIndex))
              If xBig = 0 Then
                'If no change, 0 or pi
                If yBig < 0 Then singHeading = CSng(-Math.PI / 2)
                If yBig > 0 Then singHeading = CSng(Math.PI / 2)
                'Else if no change, leave 0, pi/2, or pi since no significant direction information
              Else
                'Else have a line so calculate heading.
                singHeading = CSng(Math.Atan2(yBig, xBig))
              End If
              singHeadArr(startIndex) = singHeading
            Next

            For O As Integer = Math.Max(0, (machinePos.Count \ numsPerAve - 1) * numsPerAve) To machinePos.Count - 1
              'Fixes issues with 0 offset for drum data.
              startIndex = machinePos.SourceArray(O)
              If iMachIDs(startIndex) <> iMachID Then Continue For
              singHeadArr(startIndex) = singHeading
            Next
          End If
          machinePos.Clear()
        Next
      End If

      ' Heading is stored before speed, so a failure while storing speed leaves the heading
      ' already written even though False is returned.
      If bTryHeading Then
        If aFile.OriginalIndex.Length = 0 Then
          aFile.Heading.SetValues(singHeadArr)
        Else
          'In this case the heading values need to be converted to pass heading values.
          aFile.RecordedHeading.SetValues(singHeadArr)
          Dim singPassHeadArr(aFile.OriginalIndex.Length - 1) As Single
          Dim iOrigIndexes() As Integer = aFile.OriginalIndex.GetValues()
          For iPass As Integer = 0 To iOrigIndexes.Length - 1
            singPassHeadArr(iPass) = singHeadArr(iOrigIndexes(iPass))
          Next

          aFile.Heading.SetValues(singPassHeadArr)
        End If
      End If
      If bTrySpeed Then
        If aFile.OriginalIndex.Length = 0 Then
          aFile.Speed.SetValues(speedArr, eUnit.MetersPerSecond)
        Else
          Dim singPassSpeedArr(aFile.OriginalIndex.Length - 1) As Single
          Dim iOrigIndexes() As Integer = aFile.OriginalIndex.GetValues()
          For iPass As Integer = 0 To iOrigIndexes.Length - 1
            singPassSpeedArr(iPass) = speedArr(iOrigIndexes(iPass))
          Next

          aFile.Speed.SetValues(singPassSpeedArr, eUnit.MetersPerSecond)
        End If
      End If

      Return True
    Catch ex As Exception
      ReaderUtils.LogException(Of DataFileReaderBase)(ex)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Returns False if any consecutive timestamp step from aiStartIndex to aiStopIndex is at least
  ''' aAllowedTimeTicks. Steps are taken by array position, not by time order. For a span of one
  ''' or zero positions, only the direct difference is checked.
  ''' </summary>
  Private Shared Function ValidateTimeInterval(aiTimestamps() As Long,
                                               aiStartIndex As Integer,
                                               aiStopIndex As Integer,
                                               aAllowedTimeTicks As Long) As Boolean
    Dim bTimesCorrect As Boolean = True
    'Scroll through the indexes and make sure the points are close in time
    If aiStopIndex - aiStartIndex > 1 Then
      For O1 As Integer = aiStartIndex To aiStopIndex - 1
        If aiTimestamps(O1 + 1) - aiTimestamps(O1) >= aAllowedTimeTicks Then
          bTimesCorrect = False
          Exit For
        End If
      Next
    Else
      ' At the very end
      bTimesCorrect = aiTimestamps(aiStopIndex) - aiTimestamps(aiStartIndex) < aAllowedTimeTicks
    End If

    Return bTimesCorrect
  End Function

  Protected Shared Function CreateDrumEdges(aDataFile As DataFile) As Boolean
    Dim aoEdges(1) As PointD
    If aDataFile Is Nothing Then Throw New ArgumentNullException(paramName:="aDataFile")
    Dim dblLeftX(aDataFile.Easting.UpperBound) As Double
    Dim dblLeftY(aDataFile.Northing.UpperBound) As Double
    Dim dblRightX(aDataFile.Easting.UpperBound) As Double
    Dim dblRightY(aDataFile.Northing.UpperBound) As Double

    Dim adblOrigX() As Double = aDataFile.Easting.GetValues
    Dim adblOrigY() As Double = aDataFile.Northing.GetValues
    Dim asingHeadings() As Single = aDataFile.Heading.GetValues
    ' Each edge is computed at half the sample width in meters, so a 2 m width gives 1 m.
    ' Heading must hold at least as many entries as Easting and Northing.
    Dim dblDist As Double = aDataFile.SampleWidth.GetValue(eUnit.Meter) / 2
    For I As Integer = 0 To asingHeadings.Length - 1
      GeometryUtils.CreateLineEndPoints(adblOrigX(I), adblOrigY(I), asingHeadings(I), dblDist, aoEdges(0), aoEdges(1))
      dblLeftX(I) = aoEdges(0).X
      dblLeftY(I) = aoEdges(0).Y
      dblRightX(I) = aoEdges(1).X
      dblRightY(I) = aoEdges(1).Y
    Next
    aDataFile.LeftX.SetValues(dblLeftX)
    aDataFile.LeftY.SetValues(dblLeftY)
    aDataFile.RightX.SetValues(dblRightX)
    aDataFile.RightY.SetValues(dblRightY)
    Return True
  End Function

  Private Protected Shared Function CreateSensorPositions(aoSourceInfo As IEnumerable(Of ImportedDataSource),
                                                          aiDataCount As Integer,
                                                          aoTargetFile As DataFile) As Boolean
    If aoSourceInfo Is Nothing Then Throw New ArgumentNullException(paramName:="aoSourceInfo")
    If aoTargetFile Is Nothing Then Throw New ArgumentNullException(paramName:="aoTargetFile")

    ' Nothing to place without recorded positions, so this counts as success. Mismatched or
    ' missing headings return False instead.
    If aoTargetFile.RecordedEasting.Length = 0 AndAlso aoTargetFile.RecordedNorthing.Length = 0 Then
      ' No raw data to get
      Return True
    End If
    If aoTargetFile.RecordedHeading.Length = 0 _
       OrElse aoTargetFile.RecordedHeading.Length <> aoTargetFile.RecordedEasting.Length _
       OrElse aoTargetFile.RecordedHeading.Length <> aoTargetFile.RecordedNorthing.Length Then
      'Should throw not supported error for implementation or developer error
      Return False
    End If

    Dim asingRawHeadings() As Single = aoTargetFile.RecordedHeading.GetValues
    Dim adblCos(asingRawHeadings.Length - 1) As Double
    Dim adblSin(asingRawHeadings.Length - 1) As Double
    Dim adblEasting(asingRawHeadings.Length - 1) As Double
    Dim adblNorthing(asingRawHeadings.Length - 1) As Double
    For I As Integer = 0 To asingRawHeadings.Length - 1
      adblCos(I) = Math.Cos(asingRawHeadings(I))
      adblSin(I) = Math.Sin(asingRawHeadings(I))
    Next

    Dim adblEastings() As Double = aoTargetFile.RecordedEasting.GetValues
    Dim adblNorthings() As Double = aoTargetFile.RecordedNorthing.GetValues

    ' Each source writes a block of raw-record length at iTargetIndex, in the order the sources
    ' are enumerated. aiDataCount must cover sources × raw records.
    aoTargetFile.Easting.Resize(aiDataCount, False)
    aoTargetFile.Northing.Resize(aiDataCount, False)
    Dim dblOffsetParallel As Double
    Dim dblOffsetPerpendicular As Double
    Dim iTargetIndex As Integer
    For Each oSource As ImportedDataSource In aoSourceInfo
      Dim oLocation As ImportedDataBlockScalar = oSource("offset-parallel")
      ' A missing offset, or one with no unit, counts as 0, placing that sensor on the recorded
      ' position.
      If oLocation IsNot Nothing _
         AndAlso oLocation.Info.UnitID <> TaggedDataStorage.UnitID.None Then
        dblOffsetParallel = oLocation.ValueSingle.GetValue(eUnit.Meter)
      Else
        dblOffsetParallel = 0
      End If

      oLocation = oSource("offset-perpendicular")
      If oLocation IsNot Nothing _
         AndAlso oLocation.Info.UnitID <> TaggedDataStorage.UnitID.None Then
        ' The perpendicular offset is negated so that a positive value lands to the right of the
        ' heading. At heading 0 (east), parallel 1 m and perpendicular 0.5 m give easting +1 and
        ' northing -0.5.
        dblOffsetPerpendicular = -1 * oLocation.ValueSingle.GetValue(eUnit.Meter)
      Else
        dblOffsetPerpendicular = 0
      End If

      For I As Integer = 0 To adblEastings.Length - 1
        adblEasting(I) = adblEastings(I) + dblOffsetParallel * adblCos(I) - dblOffsetPerpendicular * adblSin(I)
        adblNorthing(I) = adblNorthings(I) + dblOffsetParallel * adblSin(I) + dblOffsetPerpendicular * adblCos(I)
      Next

      aoTargetFile.Easting.SetValues(adblEasting, iTargetIndex)
      aoTargetFile.Northing.SetValues(adblNorthing, iTargetIndex)
      iTargetIndex += adblEastings.Length
    Next
    Return True
  End Function

  Protected Shared Function CreateSensorPositions(aDataFile As DataFile) As Boolean
    If aDataFile Is Nothing Then Throw New ArgumentNullException(paramName:="aDataFile")
    Dim dblCos As Double, dblSin As Double, dblWidthUnit As Double, dblCenterY As Double, dblCenterX As Double

    If aDataFile.RecordedEasting.Length > 0 AndAlso aDataFile.RecordedNorthing.Length > 0 Then
      Dim iRawHeadingIndex As Integer = -1
      Dim adblRawEasting() As Double = aDataFile.RecordedEasting.GetValues
      Dim adblRawNorthing() As Double = aDataFile.RecordedNorthing.GetValues
      Dim asingRawHeadings() As Single = aDataFile.RecordedHeading.GetValues
      Dim dblWidth As Single = aDataFile.SampleWidth.GetValue(eUnit.Meter)
      ' Sensors are spaced evenly and centred on the recorded position. With a 0.5 m width and 5
      ' sensors, dblMin is -1.0 and the offsets are -1.0, -0.5, 0, 0.5, 1.0. Negative offsets
      ' lie left of the heading, so sensor 0 is leftmost.
      Dim dblMin As Double = -dblWidth * (aDataFile.MaxSensorCount.GetValue - 1) / 2.0F
      Dim abytSesnor() As Byte = aDataFile.SensorIndex.GetValues
      Dim adblEasting() As Double = New Double(aDataFile.OriginalIndex.UpperBound) {}
      Dim adblNorthing() As Double = New Double(aDataFile.OriginalIndex.UpperBound) {}
      Dim aiIndexes() As Integer = aDataFile.OriginalIndex.GetValues()
      For O As Integer = 0 To aiIndexes.Length - 1
        ' Trigonometry is recomputed only when the raw record changes, since consecutive rows
        ' usually share one record. SensorIndex and OriginalIndex are parallel per row.
        If iRawHeadingIndex <> aiIndexes(O) Then
          iRawHeadingIndex = aiIndexes(O)
          dblCos = Math.Cos(asingRawHeadings(iRawHeadingIndex))
          dblSin = Math.Sin(asingRawHeadings(iRawHeadingIndex))
          dblCenterX = adblRawEasting(iRawHeadingIndex)
          dblCenterY = adblRawNorthing(iRawHeadingIndex)
        End If
        dblWidthUnit = dblMin + dblWidth * abytSesnor(O)
        adblEasting(O) = dblCenterX + dblWidthUnit * dblSin
        adblNorthing(O) = dblCenterY - dblWidthUnit * dblCos
      Next

      aDataFile.Easting.SetValues(adblEasting)
      aDataFile.Northing.SetValues(adblNorthing)
    End If
    Return True
  End Function

  Protected Shared Function CreateCenterPoints(aDataFile As DataFile) As Boolean
    If aDataFile Is Nothing Then Throw New ArgumentNullException(paramName:="aDataFile")
    ' The midpoint of the left and right edges is taken per row. LeftX, RightX, LeftY and RightY
    ' must each hold at least Timestamp.Length values.
    If aDataFile.Timestamp.Length > 0 Then
      Dim dblEastings(aDataFile.Timestamp.UpperBound) As Double
      Dim dblLeftVals() As Double = aDataFile.LeftX.GetValues
      Dim dblRightVals() As Double = aDataFile.RightX.GetValues
      For O As Integer = 0 To dblEastings.Length - 1
        dblEastings(O) = (dblLeftVals(O) + dblRightVals(O)) / 2
      Next
      aDataFile.Easting.SetValues(dblEastings)

      dblLeftVals = aDataFile.LeftY.GetValues
      dblRightVals = aDataFile.RightY.GetValues
      For O As Integer = 0 To dblEastings.Length - 1
        dblEastings(O) = (dblLeftVals(O) + dblRightVals(O)) / 2
      Next
      aDataFile.Northing.SetValues(dblEastings)
    End If
    Return True
  End Function

#End Region

#Region "Messaging"
  Public MustOverride Sub ImportData(aFileSourceManager As FileSourceManager,
                                     aFileSource As FileSource,
                                     aoParameters As FileInitialization,
                                     aoResult As FileImportResult,
                                     aoCancelToken As System.Threading.CancellationToken)

  ''' <summary>
  ''' Reads the import parameters, examines the raw data and then creates the standard set of
  ''' Option/Parameters that should be stored.
  ''' </summary>
  Public MustOverride Function CreateImportSettings(aFileSourceManager As FileSourceManager,
                                                    aFileSource As FileSource) As FileInitialization
  ''' <summary>
  ''' Reads enough of the file to determine the type of data it contains and then assigns all of the
  ''' correct settings to the DataFile so that it can be fully processed by later steps.
  ''' </summary>
  ''' <remarks>This method should be called apporopriately by all non-test file prior to processing
  ''' the file.  For test files run though the DPS, the test instruction needs to contain the same
  ''' info.</remarks>
  Public MustOverride Sub DetermineFileType(aFileSourceManager As FileSourceManager, aFileSource As FileSource)

#End Region

#Region "Helpers"

  ''' <summary>
  ''' Represents a partial set of the data needed to be able to properly handle a specific data source in the
  ''' import process as well as the expanded set of information that is directly read from the file.
  ''' </summary>
  ''' <remarks>When implementing this use of the <see cref="DataSourceInfo"/> class, just give the new class
  ''' any desired properties/methods and implement <see cref="IDataSource"/>.
  ''' </remarks>
  Protected Interface IDataSource
    Property Info As DataSourceInfo
  End Interface

#End Region

End Class
