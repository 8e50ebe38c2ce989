Imports System.IO
Imports System.Threading
Imports System.Xml
Imports ICSharpCode.SharpZipLib.GZip
Imports ICSharpCode.SharpZipLib.Zip
Imports LORDATIX
Imports LORDATIX.GeoFramework
Imports LORDATIX.Units
Imports Norrilia.Readers
Imports TaggedDataStorage
Imports TELVORIX.PaveIR.PPM.Logging
Imports TELVORIX.PaveIR.PPM.SDK
Imports Xunit

''' <summary>
''' Imports small hand-made files the way the program does: FileSourceManagerDataFile picks the
''' reader, the reader guesses the settings and imports the file into a DataFile.
''' </summary>
Public Class ReaderImportTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own folder, because xUnit builds a new class instance per test. Import
    ''' uses it both as the manager's temp folder and as its mapping path, and Dispose removes it.
    ''' </summary>
    Private ReadOnly mTemp As String = Path.Combine(Path.GetTempPath(), "readers-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' These tables are handed to every manager. The site test reads DesignName back after import
    ''' to turn a stored index into a layer name.
    ''' </summary>
    Private ReadOnly mTables As New LookupTables()

    Public Sub New()
        Directory.CreateDirectory(mTemp)
        ' Only the Machine and DesignName tables are registered. Each DynamicTable takes the
        ' enum's integer value as its id.
        For Each iTable As eLookupTable In {eLookupTable.Machine, eLookupTable.DesignName}
            mTables.Add(iTable, New DynamicTable(CInt(iTable)), False)
        Next
    End Sub

    ''' <summary>
    ''' The delete is recursive, so copies, archives, extracted entries and written projects all go
    ''' with the folder. xUnit calls this after each test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mTemp, True)
    End Sub

    ''' <summary>
    ''' Samples are read from a "data" folder under the test assembly's base directory. Tests never
    ''' write there: they copy or rewrite a sample into mTemp first.
    ''' </summary>
    Private Shared Function Sample(asName As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", asName)
    End Function

    ''' <summary>Runs one file through the manager and its reader; aoSrs stands for the user's choice of system.</summary>
    Private Function Import(asFile As String, Optional aoServers As ServerCollection = Nothing, Optional aoSrs As SpatialReferenceSystem = Nothing) As FileImportResult
        ' The manager gets a single file, so index 0 below always refers to it. When no servers
        ' are given, an empty collection is passed instead of Nothing.
        Using oManager As New FileSourceManagerDataFile({asFile}, mTemp, If(aoServers, New ServerCollection())) With {.LookupTables = mTables, .MappingPath = mTemp}
            ' File types are determined before a reader is asked for. DirectCast of a Nothing
            ' reader gives Nothing, so the NotNull check catches a file that no reader takes,
            ' while a reader of another type throws.
            oManager.DetermineFileTypes()
            Dim oReader = DirectCast(oManager.CreateReader(0), DataFileReaderBase)
            Assert.NotNull(oReader)
            ' The reader guesses the settings from the file. Drum width is then forced to 2 m,
            ' which the gridded test expects back as SampleWidth.
            Dim oSettings As FileInitialization = oReader.CreateImportSettings(oManager, oManager.FileSources(0))
            oSettings.DrumWidth.SetValue(2.0F, eUnit.Meter)
            ' PrimarySRS is replaced only when a system is given, and it keeps the guessed
            ' distance unit. Otherwise the reader's own choice stays.
            If aoSrs IsNot Nothing Then oSettings.PrimarySRS = New SpatialReferenceSystem(aoSrs, oSettings.DistanceUnit)
            Dim oResult As New FileImportResult()
            ' ImportData reports through oResult instead of a return value, and it is never
            ' cancelled. The result comes back even on failure, so callers check Result and File,
            ' and they own and dispose File.
            oReader.ImportData(oManager, 0, oSettings, oResult, CancellationToken.None)
            Return oResult
        End Using
    End Function

    ''' <summary>
    ''' Returns the full path of the copy. Wrapping and editing always happen on this copy, never on
    ''' the sample itself.
    ''' </summary>
    Private Function Copy(asName As String, asTarget As String) As String
        Dim sPath As String = Path.Combine(mTemp, asTarget)
        File.Copy(Sample(asName), sPath)
        Return sPath
    End Function

    ''' <summary>
    ''' Entries are written in the order given. A Nothing password leaves the archive unencrypted.
    ''' Disposing the ZipOutputStream finishes the archive and closes the file stream.
    ''' </summary>
    Private Shared Sub Zip(asArchive As String, asPassword As String, ParamArray aoEntries() As KeyValuePair(Of String, Byte()))
        Using oZip As New ZipOutputStream(File.Create(asArchive))
            oZip.Password = asPassword
            For Each oEntry In aoEntries
                oZip.PutNextEntry(New ZipEntry(oEntry.Key))
                oZip.Write(oEntry.Value, 0, oEntry.Value.Length)
            Next
        End Using
    End Sub

    ''' <summary>Checks the imported file; afFirst is the first value of aiSource, read in aiUnit.</summary>
    Private Shared Sub AssertImported(aoResult As FileImportResult, aiCategory As eMachineCategory, aiCoverage As eCoverageType,
                                      aiRows As Integer, aiSource As eDataSource, aiUnit As eUnit, afFirst As Single,
                                      Optional aoMore As Action(Of DataFile) = Nothing)
        ' The failure message carries the result and, when there is one, the exception text, so a
        ' failed import shows its cause.
        Assert.True(aoResult.Result = eFileImportResult.Success, aoResult.Result.ToString() & " " & aoResult.Exception?.ToString())
        ' The DataFile is disposed even when one of the checks below throws.
        Using oFile As DataFile = aoResult.File
            Assert.Equal(aiCategory, oFile.MachineCategory.GetValue())
            Assert.Equal(aiCoverage, oFile.CoverageType.GetValue())
            ' The row count is taken from the Timestamp column length.
            Assert.Equal(aiRows, oFile.Timestamp.Length)
            ' Only the first value is compared, to 2 decimal places. For example, 80.004 read in
            ' aiUnit still matches an expected 80.
            Assert.Equal(afFirst, oFile.DataSourceAsSingle(aiSource).GetValues(aiUnit)(0), 2)
            ' Northings are stored in metres (a feet value would be above 1.3e7 here).
            Assert.InRange(oFile.Northing.GetValues()(0), 4000000.0, 6000000.0)
            ' Extra checks run inside the Using, while the DataFile is still open.
            aoMore?.Invoke(oFile)
        End Using
    End Sub

    ''' <summary>
    ''' Each row gives the sample, an optional wrapper, and the expected values. The wrapped rows
    ''' hold the same bytes as the plain row, so they expect the same values.
    ''' </summary>
    <Theory>
    <InlineData("roller.csvr", "", eMachineCategory.Compactor, eCoverageType.RawData, 3, eDataSource.BomagIcmv, eUnit.None, 80.0F)>
    <InlineData("roller.csvr", ".zip", eMachineCategory.Compactor, eCoverageType.RawData, 3, eDataSource.BomagIcmv, eUnit.None, 80.0F)>
    <InlineData("roller.csvr", ".gz", eMachineCategory.Compactor, eCoverageType.RawData, 3, eDataSource.BomagIcmv, eUnit.None, 80.0F)>
    <InlineData("roller.csvr", ".vetaimport", eMachineCategory.Compactor, eCoverageType.RawData, 3, eDataSource.BomagIcmv, eUnit.None, 80.0F)>
    <InlineData("roller.csva", "", eMachineCategory.Compactor, eCoverageType.AllPasses, 2, eDataSource.BomagIcmv, eUnit.None, 70.0F)>
    <InlineData("ic.csv", "", eMachineCategory.Compactor, eCoverageType.RawData, 2, eDataSource.CcvIcmv, eUnit.None, 25.0F)>
    <InlineData("roller_AMD.vexp", "", eMachineCategory.Compactor, eCoverageType.RawData, 3, eDataSource.HmvIcmv, eUnit.None, 45.0F)>
    <InlineData("passes.txt", "", eMachineCategory.Compactor, eCoverageType.AllPasses, 2, eDataSource.DynapacIcmv, eUnit.None, 42.0F)>
    <InlineData("roller.cgt", "", eMachineCategory.Compactor, eCoverageType.RawData, 3, eDataSource.LeicaIcmv, eUnit.None, 55.0F)>
    <InlineData("roller.pln", "", eMachineCategory.Compactor, eCoverageType.FinalCoverage, 3, eDataSource.CcvIcmv, eUnit.None, 35.0F)>
    Public Sub ImportsSampleFile(asName As String, asWrapper As String, aiCategory As eMachineCategory, aiCoverage As eCoverageType,
                                 aiRows As Integer, aiSource As eDataSource, aiUnit As eUnit, afFirst As Single)
        Dim sFile As String = Copy(asName, asName)
        Select Case asWrapper
            Case ".gz"
                ' The gzip is written beside the copy with ".gz" appended, for example
                ' roller.csvr.gz. Both streams are closed before the import opens it.
                Using oOut As New GZipOutputStream(File.Create(sFile & ".gz")), oIn = File.OpenRead(sFile)
                    oIn.CopyTo(oOut)
                End Using
                sFile &= ".gz"
            Case ".zip", ".vetaimport"
                ' The import archive carries the program's own password.
                Zip(Path.ChangeExtension(sFile, asWrapper), If(asWrapper = ".vetaimport", "<VETAIMPORT_ARCHIVE_PASSWORD>", Nothing),
                    New KeyValuePair(Of String, Byte())(asName, File.ReadAllBytes(sFile)))
                sFile = Path.ChangeExtension(sFile, asWrapper)
        End Select

        AssertImported(Import(sFile), aiCategory, aiCoverage, aiRows, aiSource, aiUnit, afFirst)
    End Sub

    ''' <summary>
    ''' A Topcon CSV needs its site (time zone, tasks, layers): from Server.xml beside it in an
    ''' archive, or else from the project's servers. Task 5 maps to layer 7, named "A".
    ''' </summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub ImportsTopconFileWithItsSite(abArchive As Boolean)
        Dim oServer As New TopconServer()
        oServer.SelectedSiteJSON.SetValue("{""id"":""1"",""name"":""Site"",""uuid"":""u"",""timeZone"":""Europe/Berlin"",""link"":[]}")
        oServer.TasksJSON.SetValue("{""tasks"":[{""id"":5,""asbuiltLayerId"":7}]}")
        oServer.LayersJSON.SetValue("{""layers"":[{""id"":7,""name"":""A""}]}")
        Dim oServers As New ServerCollection()
        Dim sFile As String = Copy("topcon.csv", "topcon.csv")
        ' In the archive case the server travels only as Server.xml inside the zip, and oServers
        ' stays empty. So the site can only come from the archive.
        If abArchive Then
            Using oXml As New MemoryStream()
                ' The XmlWriter is disposed before oXml.ToArray, which flushes its buffered output
                ' into the stream.
                Using oWriter As XmlWriter = XmlWriter.Create(oXml)
                    oServer.Write(oWriter)
                End Using
                Zip(Path.ChangeExtension(sFile, ".zip"), Nothing, New KeyValuePair(Of String, Byte())("topcon.csv", File.ReadAllBytes(sFile)),
                    New KeyValuePair(Of String, Byte())("Server.xml", oXml.ToArray()))
            End Using
            sFile = Path.ChangeExtension(sFile, ".zip")
        Else
            oServers.Add(oServer)
        End If

        ' UTM zone 32 North stands for the user's choice of system. The file's feet coordinates
        ' are projected in it.
        Dim oResult As FileImportResult = Import(sFile, oServers, KnownSpatialReferences.FromUTMZoneID(32, eHemisphere.North))

        ' Times are UTC in the file and local to the site in the DataFile.
        AssertImported(oResult, eMachineCategory.Compactor, eCoverageType.RawData, 3, eDataSource.TopconIcmv, eUnit.None, 60.0F,
                       Sub(f)
                           Assert.Equal(New Date(2024, 5, 1, 12, 0, 0), f.Timestamp.GetValue(0))
                           ' DesignName holds an index into the lookup table. Resolving it to "A"
                           ' shows that task 5 was mapped to layer 7.
                           Assert.Equal("A", mTables(eLookupTable.DesignName)(f.DesignName.GetValue(0)))
                       End Sub)
    End Sub

    <Fact>
    Public Sub BomagFileWithoutRequiredColumnIsRejected()
        Dim sFile As String = Path.Combine(mTemp, "broken.csvr")
        ' The "Jump" column is required.
        File.WriteAllLines(sFile, File.ReadAllLines(Sample("roller.csvr"), Text.Encoding.GetEncoding(1252)).Select(Function(l) l.Replace("""Jump"",", """Hop"",")), Text.Encoding.GetEncoding(1252))
        Dim oResult As FileImportResult = Import(sFile)
        ' A missing required column gives InvalidFile rather than an exception, and no DataFile.
        Assert.Equal(eFileImportResult.InvalidFile, oResult.Result)
        Assert.Null(oResult.File)
    End Sub

    ''' <summary>A failed extraction keeps the temp folder: the next entry is still extracted into it.</summary>
    <Fact>
    Public Sub ZipExtractsIntoTheTempFolderAfterAFailedExtraction()
        Dim sFile As String = Path.Combine(mTemp, "two.zip")
        ' Each entry holds one byte, 65 and 66, so the check below can tell which entry ended up
        ' in WorkingFile.
        Zip(sFile, Nothing, New KeyValuePair(Of String, Byte())("a.csv", {65}), New KeyValuePair(Of String, Byte())("b.csv", {66}))
        Using oZip As New FileSourceZip(sFile, mTemp)
            ' Asking for an absent entry returns False and does not throw.
            Assert.False(oZip.RetrieveFile("missing.csv"))
            Assert.True(oZip.RetrieveFile("b.csv"))
            Assert.Equal(mTemp, Path.GetDirectoryName(oZip.WorkingFile))
            Assert.Equal({66}, File.ReadAllBytes(oZip.WorkingFile))
        End Using
    End Sub

    ''' <summary>A later call naming no entry leaves the file an earlier call extracted.</summary>
    <Fact>
    Public Sub ExtractedFileStaysAfterARetrieveOfNoEntry()
        Dim sFile As String = Path.Combine(mTemp, "one.zip")
        Zip(sFile, Nothing, New KeyValuePair(Of String, Byte())("a.csv", {65}))
        ' The zip itself is gzipped, so one archive serves both sources. The gzip's content must
        ' equal the zip's bytes.
        Using oGz As New GZipOutputStream(File.Create(sFile & ".gz")), oIn = File.OpenRead(sFile)
            oIn.CopyTo(oGz)
        End Using
        Using oZip As New FileSourceZip(sFile, mTemp), oGZip As New FileSourceGZip(sFile & ".gz", mTemp)
            Assert.True(oZip.RetrieveFile("a.csv"))
            ' The failed lookup returns False but keeps a.csv as WorkingFile.
            Assert.False(oZip.RetrieveFile("missing.csv"))
            Assert.Equal({65}, File.ReadAllBytes(oZip.WorkingFile))
            Assert.True(oGZip.RetrieveFile())
            ' Index 1 finds nothing, yet WorkingFile still holds the content extracted by the call
            ' before.
            Assert.False(oGZip.RetrieveFile(1))
            Assert.Equal(File.ReadAllBytes(sFile), File.ReadAllBytes(oGZip.WorkingFile))
        End Using
    End Sub

    <Fact>
    Public Sub ImportsTaggedDataFileWrittenByTaggedDataStorage()
        Dim sFile As String = Path.Combine(mTemp, "track.tds")
        ' The layout is file headers, a machine-name block, then [data-headers] declaring log
        ' channels 10 to 13. [data-source] follows and names the measurement CCV on channel 21,
        ' and last comes [log-data], whose values are keyed by those channel ids.
        Using oWriter As New Writer(sFile)
            oWriter.WriteFileHeaders()
            oWriter.WriteDataBlock("machine-name", 1S, "Roller 7")
            oWriter.WriteHeaderString("[data-headers]")
            oWriter.WriteDataBlockForLog("timestamp", 10S, UnitID.None, TdsDataTypeID.TdsTimestamp)
            oWriter.WriteDataBlockForLog("latitude", 11S, UnitID.Degree, TdsDataTypeID.TdsDouble)
            oWriter.WriteDataBlockForLog("longitude", 12S, UnitID.Degree, TdsDataTypeID.TdsDouble)
            oWriter.WriteDataBlockForLog("speed", 13S, UnitID.KilometersPerHour, TdsDataTypeID.TdsSingle)
            oWriter.WriteHeaderString("[data-source]")
            oWriter.WriteDataBlock("measurement-name", 20S, "CCV")
            oWriter.WriteDataBlockForLog("CCV", 21S, UnitID.None, TdsDataTypeID.TdsSingle)
            oWriter.WriteHeaderString("[log-data]")
            ' Every row writes all five channels in the same order.
            For I As Integer = 0 To 2
                oWriter.WriteValueBlock(10S, New DateTime(2024, 5, 1, 12, 0, I))
                ' Latitude rises 0.00001 degree per row, about 1.11 m. Rows 0 and 2 are therefore
                ' about 2.2 m apart, which the northing range 2.0 to 2.5 checks.
                oWriter.WriteValueBlock(11S, 45.0 + I * 0.00001)
                oWriter.WriteValueBlock(12S, -93.0)
                oWriter.WriteValueBlock(13S, 3.6F)
                oWriter.WriteValueBlock(21S, 20.0F + I)
            Next
        End Using

        Dim oResult As FileImportResult = Import(sFile)

        Assert.True(oResult.Result = eFileImportResult.Success, oResult.Result.ToString() & " " & oResult.Exception?.ToString())
        Using oFile As DataFile = oResult.File
            Assert.Equal(eMachineCategory.Compactor, oFile.MachineCategory.GetValue())
            Assert.Equal(3, oFile.Timestamp.Length)
            ' The CCV values 20, 21 and 22 come back as written, in row order.
            Assert.Equal(New Single() {20, 21, 22}, oFile.DataSourceAsSingle(eDataSource.CcvIcmv).GetValues())
            Assert.InRange(oFile.Northing.GetValues()(2) - oFile.Northing.GetValues()(0), 2.0, 2.5)
        End Using
    End Sub

    ''' <summary>A Pave-IR project written by the log writer: one point per sensor spot and row.</summary>
    <Fact>
    Public Sub ImportsThermalProjectWrittenByLogfileWriter()
        ' Two sensors 0.25 apart give two spots per row. Three rows therefore give the 6 points
        ' expected below.
        Dim oLog As New LogfileV7 With {.FileName = Path.Combine(mTemp, "paving.paveproj"), .NumberOfSensors = 2, .SensorDistance = 0.25,
                                        .StartTime = New Date(2024, 5, 1, 12, 0, 0), .Data = New List(Of ISampleRow)}
        For I As Integer = 0 To 2
            ' Row numbers start at 1.
            Dim oRow As New SampleRow(I + 1)
            oRow.CreateSampleSpots({150.0F + I, 140.0F})
            oRow.SetDistance(I * 0.5)
            oRow.SetGPS(11.5, 48.1 + I * 0.000005)
            oRow.SetUtcDateTime(oLog.StartTime.AddSeconds(I))
            oLog.Data.Add(oRow)
        Next
        Using oDone As New ManualResetEventSlim()
            ' BeginWrite returns before the file is done. The callback sets the event, and the
            ' import waits up to 60 s for it; a timeout fails the test.
            oLog.BeginWrite(Sub(r) oDone.Set())
            Assert.True(oDone.Wait(TimeSpan.FromSeconds(60)))
        End Using

        ' 150 °C is the first spot of the first row.
        AssertImported(Import(oLog.FileName), eMachineCategory.PavingThermalProfiler, eCoverageType.RawData, 6,
                       eDataSource.IcmvSurfaceTemperature, eUnit.Celsius, 150.0F)
    End Sub

End Class
