Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Threading
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.Common
Imports LORDATIX.Common.ErrorHandling
Imports LORDATIX.GeoFramework
Imports LORDATIX.Units
Imports Norrilia.Languages
Imports TELVORIX.PaveIR.PPM.Logging
Imports TELVORIX.PaveIR.PPM.SDK

Partial Public NotInheritable Class TelvorixIRReader
    Inherits DataFileReaderBase
    Private moInit As FileInitialization
    Private moResult As FileImportResult

#Region "Constructors"

    ''' <summary>
    ''' Basic Constructor
    ''' </summary>
    Public Sub New(aoLookupTables As LookupTables, aMappingPath As String)
        MyBase.New(aoLookupTables, aMappingPath)
        RawVersion = 18
        RawProcessorVersion = 11
        ReadComplete = New AutoResetEvent(False)
    End Sub

#End Region

#Region "Members"
    ''' <summary>
    ''' One AutoResetEvent serves both ImportData and CreateImportSettings, so one instance must
    ''' not run both reads at once, or one call's Set could release the other call's wait.
    ''' </summary>
    Private Property ReadComplete As AutoResetEvent

#End Region


#Region "Overloads"
    ''' <summary>
    ''' Latitude and Longitude hold one entry per sample, while every other list holds one entry
    ''' per spot. For example, 1000 samples with 24 spots each give a capacity of 24000.
    ''' </summary>
    Private Structure DataStorage
        Public Timestamp As List(Of Long)
        Public Latitude As FixedList(Of Double)
        Public Longitude As FixedList(Of Double)
        Public Temperature As List(Of Single)
        Public Speed As List(Of Single)
        Public SensorIndex As List(Of Byte)
        Public OriginalIndex As List(Of Int32)

        Public Sub New(aiSampleCount As Integer, aiSpotCount As Integer)
            ' VB checks integer overflow by default, so a sample-times-spot product above
            ' Integer.MaxValue throws OverflowException instead of wrapping.
            Dim liSpotData As Integer = aiSampleCount * aiSpotCount
            Latitude = New FixedList(Of Double)(aiSampleCount)
            Longitude = New FixedList(Of Double)(aiSampleCount)
            Timestamp = New List(Of Long)(liSpotData)
            Temperature = New List(Of Single)(liSpotData)
            Speed = New List(Of Single)(liSpotData)
            SensorIndex = New List(Of Byte)(liSpotData)
            OriginalIndex = New List(Of Int32)(liSpotData)

        End Sub
    End Structure
    ''' <summary>
    ''' Retrieves the Format Type of this File.
    ''' </summary>
    ''' <param name="aFileSourceManager">The FileSourceManager to use for retrieving the data.</param>
    ''' <param name="aFileSource">The fileSource containing the data to be identified.</param>
    ''' <remarks>This must only update the FileType on the FileSource, handling of the file has to be done in ImportData()/</remarks>
    Public Overrides Sub DetermineFileType(aFileSourceManager As FileSourceManager, aFileSource As FileSource)
        If (aFileSource Is Nothing) Then Throw New ArgumentNullException("aFileSource")
        ' The type is set without reading the file, so every source given to this reader is
        ' tagged as PaveImportCsv, minor type 1.
        aFileSource.MajorTypeID = eDataType.PaveImportCsv
        aFileSource.MinorTypeID = 1
    End Sub

    ''' <summary>
    ''' Does the Actual Import of the Data into the given FileImportResult. This method is supposed to fill the File of that Import Result. It may create more than
    ''' one Test-Section and more than one Point (or Match) within these Sections.
    ''' </summary>
    ''' <param name="aFileSourceManager">The FileSourceManager to use to retrieve the Data.</param>
    ''' <param name="aFileSource">The FileSource that contains the Data.</param>
    ''' <param name="aoParameters">THe FileInitialization objects provides parameters defining the SpatialReferences to use when reading the data-file.</param>
    ''' <param name="aoResult">The FileImportResult defines the import results including the imported Contents. THe Import Result must not be null but describe a
    ''' valid Instance.</param>
    ''' <param name="aoCancelToken">A Cancellation Token to watch for Cancel requests. The implementation should regularily check for Cancellations as the Import
    ''' process may consume much time for large Sources.</param>
    ''' <remarks>
    ''' If you want to import a File that is supported by this DataFileReaderBase only partially you should test the given aoParameters.ElementsToImport array against
    ''' the data of that File. If you find that the array does not contain one (or more) required items simply return. Do not modify the 
    ''' FileImportResult. If you find that you can import the Data set the FileImportResult properly and assign aoParameters.ElementsToImport. Do not set other Items
    ''' of the FileImportResult to null but just leave them untouched.
    ''' This is a very special case. Normally a Reader should import all Items supported by its Format and not return a partial result.
    ''' </remarks>
    Public Overrides Sub ImportData(aFileSourceManager As FileSourceManager, aFileSource As FileSource, aoParameters As FileInitialization, aoResult As FileImportResult, aoCancelToken As Threading.CancellationToken)
        If (aFileSourceManager Is Nothing) Then Throw New ArgumentNullException("aFileSourceManager")
        If (aFileSource Is Nothing) Then Throw New ArgumentNullException("aFileSource")
        If (aoResult Is Nothing) Then Throw New ArgumentNullException("aoResult")

        ' ImportData and CreateImportSettings both write this field, so it holds whichever
        ' call ran last.
        moInit = aoParameters

        Try
            aoResult.File = New DataFile(MappingPath)

            ' Create a new Data File
            aoResult.File.Easting.SetUnit(eUnit.Meter, False)
            aoResult.File.Northing.SetUnit(eUnit.Meter, False)
            aoResult.File.CoverageType.SetValue(eCoverageType.Trace)
            aoResult.File.MachineCategory.SetValue(eMachineCategory.PaveIRMachine)
            ' Result blocks this thread until the retrieval finishes, so the whole import runs
            ' synchronously.
            Dim lResult As eFileSourceResult = aFileSourceManager.RetrieveData(aFileSource, True, aoCancelToken).Result
            If (lResult = eFileSourceResult.Success) Then
                ' USe the LogfileFactory to load the Logfile from the FileSource
                Dim loLogFile As ILogfile = LogfileFactory.CreateLogfile(aFileSource.WorkingFile)
                ' Reset clears any signal left over from an earlier read, so WaitOne cannot
                ' return before this read's callback runs.
                ReadComplete.Reset()
                ' This is set before BeginRead so it is already in place whenever the callback
                ' runs. It is cleared once the wait returns.
                moResult = aoResult
                TryCast(loLogFile, ILogfileStreaming).BeginRead(AddressOf Handle_LogfileLoaded)
                ' This blocks until ReadComplete is signalled. Nothing here times out.
                ReadComplete.WaitOne()
                moResult = Nothing
            ElseIf (lResult = eFileSourceResult.NotExisting) Then
                aoResult.Result = eFileImportResult.DataSourceNotExisting
            End If
        Catch ex As Exception
            ' Well that did not work as expected
            aoResult.Result = eFileImportResult.Failed
            aoResult.Exception = ex
        End Try

        ' Any outcome that set no result ends as Failed. That covers retrieval results other
        ' than Success and NotExisting.
        If (aoResult.Result = eFileImportResult.NoResult) Then
            aoResult.Result = eFileImportResult.Failed
        End If

    End Sub



    ''' <summary>
    ''' Tries to Guess the InputSettings for the given FileSource based on the Filename.
    ''' </summary>
    ''' <param name="aFileSourceManager">The FileSourceManager to use for retrieving the data.</param>
    ''' <param name="aFileSource">The fileSource containing the data to be identified.</param>
    Public Overrides Function CreateImportSettings(aFileSourceManager As FileSourceManager, aFileSource As FileSource) As FileInitialization
        If (aFileSourceManager Is Nothing) Then Throw New ArgumentNullException("aFileSourceManager")
        If (aFileSource Is Nothing) Then Throw New ArgumentNullException("aFileSource")
        ' Stored settings take precedence. The logfile is opened only when none exist.
        moInit = ReadImportSettings(aFileSource)

        If (moInit Is Nothing) Then
            moInit = New FileInitialization
            ' GRS80 is always the primary system. Only the secondary UTM system is derived
            ' from the data.
            moInit.PrimarySRS = KnownSpatialReferences.GRS80
            ' Nothing converts to a default CancellationToken, so this retrieval cannot be
            ' cancelled.
            Dim loFY As eFileSourceResult = aFileSourceManager.RetrieveData(aFileSource, True, Nothing).Result
            If (loFY = eFileSourceResult.Success) Then
                Try
                    ' USe the LogfileFactory to load the Logfile from the FileSource
                    Dim loLogFile As ILogfile = LogfileFactory.CreateLogfile(aFileSource.WorkingFile)
                    ReadComplete.Reset()
                    TryCast(loLogFile, ILogfileStreaming).BeginRead(AddressOf ParseHeaders_LogfileLoaded)
                    ReadComplete.WaitOne()
                Catch Ex As Exception
                    ReaderUtils.LogException(Of TelvorixIRReader)(Ex)
                End Try
            End If
        End If
        Return moInit
    End Function

    Private Sub ParseHeaders_LogfileLoaded(result As LogfileStreamingResult)
        'Find the first record with a non-zero gps point both latitude and longitude
        'If it is positive then use latitude as NH, if negative latitude use SH
        'Use Longitude as the Zone Number
        If (result.IsError = True) Then
            ReaderUtils.LogException(Of TelvorixIRReader)(result.Error)
            If (TypeOf result.Error Is LogfileCurruptedException) Then
            ElseIf (TypeOf result.Error Is LogfileLoadingException) Then
            End If
        Else
            Try
                'Read the header information
                Dim loFile As ILogfileData = TryCast(result.Logfile, ILogfileData)

                'Set the Secondary SRS
                'Find values for GPSPoint
                For Each row As SampleRow In loFile.Data
                    ' A coordinate of exactly 0 on either axis is treated as "no fix", so
                    ' points on the equator or the prime meridian are skipped as well.
                    Dim lblnValid As Boolean = (row.GPSLatitude <> 0 AndAlso row.GPSLongitude <> 0)
                    If (lblnValid = True) Then
                        'Don't care about the actual value only use as a test
                        lblnValid = (row.GPSLatitude >= -90.0 AndAlso row.GPSLatitude <= 90.0 AndAlso
                            row.GPSLongitude >= -180.0 AndAlso row.GPSLongitude <= 180.0)
                    End If
                    If (lblnValid = True) Then
                        ' Latitude 0 cannot reach this test because of the check above, so the
                        ' Northern branch only ever sees strictly positive values.
                        If (row.GPSLatitude >= 0.0) Then
                            ' dealing with a positive value for Northern Hemisphere
                            moInit.SecondarySRS = KnownSpatialReferences.FromUTMZoneID(GeoUtils.UTMZoneFromLongitude(row.GPSLongitude), eHemisphere.Northern)
                            ' Only the first valid row decides the zone. If no row is valid,
                            ' SecondarySRS keeps its earlier value.
                            Exit For
                        Else
                            ' dealing with a negative value for Southern Hemisphere
                            moInit.SecondarySRS = KnownSpatialReferences.FromUTMZoneID(GeoUtils.UTMZoneFromLongitude(row.GPSLongitude), eHemisphere.Southern)
                            Exit For
                        End If
                    End If
                Next
            Catch ex As Exception
                ReaderUtils.LogException(Of TelvorixIRReader)(ex)
            End Try
        End If
        ' This sits outside the Try and runs on the error branch too, so CreateImportSettings
        ' is always released from WaitOne.
        ReadComplete.Set()
    End Sub

    Private Shared Function ReadHeaders(aLogFile As ILogfile) As String
        ' Only the V4 cast is dereferenced without a check, so every logfile passed here must
        ' implement ILogfileV4.
        Dim loILogV4 As ILogfileV4 = TryCast(aLogFile, ILogfileV4)
        Dim loILogV6 As LogfileV6 = TryCast(aLogFile, LogfileV6)
        Dim loILogV7 As ILogfileV7 = TryCast(aLogFile, ILogfileV7)
        Dim lasHeaderData As New List(Of String)

        AddHeaderItem(lasHeaderData, Strings.TelvorixComment, loILogV4.Comment)
        If loILogV7 Is Nothing Then
            ' This is shown without any time-zone adjustment because a pre-V7 file carries no
            ' bias.
            AddHeaderItem(lasHeaderData, Strings.TelvorixCreationDate, loILogV4.CreationDate.ToString(CultureInfo.CurrentCulture))
        Else
            ' TimeZoneBias is in minutes and is added to the stored time. For example, a bias
            ' of 60 shows 10:00 as 11:00. StartTime below uses the same rule.
            AddHeaderItem(lasHeaderData, Strings.TelvorixCreationDate, (loILogV4.CreationDate.AddMinutes(CType(loILogV7.TimeZoneBias, Double))).ToString(CultureInfo.CurrentCulture))
        End If
        AddHeaderItem(lasHeaderData, Strings.TelvorixDCF, loILogV4.DistanceCorrectionFactor.ToString(CultureInfo.CurrentCulture))
        AddHeaderItem(lasHeaderData, Strings.TelvorixFilename, Path.GetFileName(loILogV4.FileName))
        AddHeaderItem(lasHeaderData, String.Concat(Strings.TelvorixLayerThickness, " (m)"), loILogV4.LayerThickness.ToString(CultureInfo.CurrentCulture))
        AddHeaderItem(lasHeaderData, Norrilia.Languages.Strings.LiftNumber, loILogV4.Lift.ToString(CultureInfo.CurrentCulture))
        AddHeaderItem(lasHeaderData, String.Concat(Strings.TelvorixMaxTemperature, " (°C)"), loILogV4.MaxTemperature.ToString(CultureInfo.CurrentCulture))
        AddHeaderItem(lasHeaderData, String.Concat(Strings.TelvorixMeasureHeight, " (m)"), loILogV4.MeasureHeight.ToString(CultureInfo.CurrentCulture))
        AddHeaderItem(lasHeaderData, String.Concat(Strings.TelvorixMinTemperature, " (°C)"), loILogV4.MinTemperature.ToString(CultureInfo.CurrentCulture))
        AddHeaderItem(lasHeaderData, Strings.TelvorixOperatorName, loILogV4.OperatorName)
        AddHeaderItem(lasHeaderData, String.Concat(Strings.TelvorixPavingWidth, " (m)"), loILogV4.PavingWidth.ToString(CultureInfo.CurrentCulture))
        AddHeaderItem(lasHeaderData, Strings.TelvorixRoadway, loILogV4.RoadwayID)
        AddHeaderItem(lasHeaderData, String.Concat(Strings.TelvorixRollingRadius, " (m)"), loILogV4.RollingRadius.ToString(CultureInfo.CurrentCulture))
        AddHeaderItem(lasHeaderData, String.Concat(Strings.TelvorixSegmentLength, " (m)"), loILogV4.SegmentLength.ToString(CultureInfo.CurrentCulture))
        AddHeaderItem(lasHeaderData, Strings.TelvorixStartLocation, loILogV4.StartLocation)
        AddHeaderItem(lasHeaderData, Strings.TelvorixStartStation, loILogV4.StartStation.ToString(CultureInfo.CurrentCulture))
        AddHeaderItem(lasHeaderData, String.Concat(Strings.TelvorixStartStationOffset, " (m)"), loILogV4.StartStationOffset.ToString(CultureInfo.CurrentCulture))
        If loILogV7 Is Nothing Then
            AddHeaderItem(lasHeaderData, Strings.TelvorixStartTime, loILogV4.StartTime.ToString(CultureInfo.CurrentCulture))
        Else
            AddHeaderItem(lasHeaderData, Strings.TelvorixStartTime, (loILogV4.StartTime.AddMinutes(CType(loILogV7.TimeZoneBias, Double))).ToString(CultureInfo.CurrentCulture))
        End If
        AddHeaderItem(lasHeaderData, String.Concat(Strings.TelvorixStationDistance, " (m)"), loILogV4.StationDistance.ToString(CultureInfo.CurrentCulture))
        AddHeaderItem(lasHeaderData, Strings.TelvorixStationsAscending, loILogV4.StationsAscending.ToString(CultureInfo.CurrentCulture))
        AddHeaderItem(lasHeaderData, Strings.TelvorixVersion, loILogV4.Version.ToString())
        ' V6 files report spot spacing and count from the project settings in place of the V4
        ' sensor fields.
        If loILogV6 Is Nothing Then
            AddHeaderItem(lasHeaderData, String.Concat(Strings.TelvorixSensorDistance, " (m)"), loILogV4.SensorDistance.ToString(CultureInfo.CurrentCulture))
            AddHeaderItem(lasHeaderData, Strings.TelvorixSensorCount, loILogV4.NumberOfSensors.ToString(CultureInfo.CurrentCulture))
            AddHeaderItem(lasHeaderData, String.Concat(Strings.TelvorixSampleDistance, " (cm)"), loILogV4.SampleRate.ToString(CultureInfo.CurrentCulture))
        Else
            AddHeaderItem(lasHeaderData, String.Concat(Strings.TelvorixSpotDistance, " (m)"), loILogV6.ReadProjectSettings().SpotSpace.ToString(CultureInfo.CurrentCulture))
            AddHeaderItem(lasHeaderData, Strings.TelvorixSpotCount, loILogV6.ReadProjectSettings().NumberOfSensors.ToString(CultureInfo.CurrentCulture))
            AddHeaderItem(lasHeaderData, String.Concat(Strings.TelvorixSampleDistance, " (cm)"), CType(loILogV6, LogfileV4Bin).SampleRate.ToString(CultureInfo.CurrentCulture))
            AddHeaderItem(lasHeaderData, Strings.TelvorixDeviceID, loILogV6.DeviceID)
            AddHeaderItem(lasHeaderData, Strings.TelvorixPaverID, loILogV6.PaverID)
            AddHeaderItem(lasHeaderData, Strings.TelvorixThermalDataProvider, loILogV6.ThermalDataProviderUsed.ToString())
        End If
        If loILogV7 IsNot Nothing Then
            AddHeaderItem(lasHeaderData, Strings.TelvorixCrewID, loILogV7.CrewID)
            AddHeaderItem(lasHeaderData, Strings.TelvorixGeneratedBy, loILogV7.GeneratedBy)
            AddHeaderItem(lasHeaderData, String.Concat(Strings.TelvorixAntennaX, " (m)"), loILogV7.GPSAntennaOffsetFromOuterLeftSensorX.ToString(CultureInfo.CurrentCulture))
            AddHeaderItem(lasHeaderData, String.Concat(Strings.TelvorixAntennaY, " (m)"), loILogV7.GPSAntennaOffsetFromOuterLeftSensorY.ToString(CultureInfo.CurrentCulture))
            AddHeaderItem(lasHeaderData, Strings.TelvorixJobID, loILogV7.JobID)
            AddHeaderItem(lasHeaderData, String.Concat(Strings.TelvorixLayer2Thickness, " (m)"), loILogV7.LayerThickness2.ToString(CultureInfo.CurrentCulture))
            AddHeaderItem(lasHeaderData, String.Concat(Strings.TelvorixTimeZoneBias, " (min)"), loILogV7.TimeZoneBias.ToString(CultureInfo.CurrentCulture))
            AddHeaderItem(lasHeaderData, Strings.TelvorixTimeZoneID, loILogV7.TimeZoneID)
        End If
        ' The list is sorted by the localized "label: value" text, so the display order
        ' follows the label names and not the order of the calls above.
        lasHeaderData.Sort()

        Dim lsbValue As New StringBuilder

        For Each lsValue As String In lasHeaderData
            lsbValue.AppendLine(lsValue)
        Next

        Return lsbValue.ToString()
    End Function

    Private Shared Sub AddHeaderItem(aoHeaders As List(Of String), asName As String, asValue As String)
        ' Null or empty values are dropped, so a missing header field produces no line at all.
        If Not String.IsNullOrEmpty(asValue) Then aoHeaders.Add(asName & ": " & asValue)
    End Sub

    ''' <summary>
    ''' Handles the Processing of a Datafile and does any additional parsing/validating.  
    ''' </summary>
    ''' <param name="aDataFile">The Datafile to process</param>
    Public Overrides Function Process(aDataFile As DataFile) As Boolean
        If (aDataFile Is Nothing) Then Throw New ArgumentNullException("aDataFile")
        Dim lblnImport As Boolean
        Dim liProfileLength As Integer
        ' Default Size
        If (aDataFile.SampleLength.GetValue() = 0) Then
            liProfileLength = 50
        Else
            ' A profile covers about 15 m of travel. For example, 0.25 m samples give 60
            ' records and 0.1 m samples give 150. CInt rounds halves to even.
            liProfileLength = CInt(15.0F / aDataFile.SampleLength.GetValue(eUnit.Meter))
        End If
        ' The profile length is clamped to the number of recorded points, so a short file
        ' never asks for more records than it has.
        If (liProfileLength > aDataFile.RecordedEasting.Length) Then liProfileLength = aDataFile.RecordedEasting.Length

        ' Create the Data-Structures. If you use fixed length lists use the CreateCoordinates() version
        ' If you create your lists using capacities ensure that they at least store aiRecordCount number 
        ' a value given in this method. In case you cannot define their size so easily e.g. Because one 
        ' File stores 3 Sensor Values per Recorded Point (with varying number of recorded points) simply
        ' use the default version to create the data-structures.
        If (CreateMachineSpecificData(aDataFile, liProfileLength, 300)) Then
            ' Sensor positions are built only after the machine data exists, and the base
            ' import runs only if both steps succeed. Otherwise Process returns False.
            If (CreateSensorPositions(aDataFile)) Then
                ' Imports the data into the new file
                lblnImport = MyBase.Process(aDataFile)
            End If
        End If

        Return lblnImport
    End Function

#End Region

End Class
