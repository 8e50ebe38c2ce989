Imports System.Globalization
Imports System.IO
Imports System.Security
Imports System.ServiceModel
Imports System.Threading
Imports LORDATIX
Imports LORDATIX.GeoFramework
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.TestServers
Imports TaggedDataStorage
Imports TELVORIX.PaveIR.eRoutesDownloader
Imports Xunit
Imports Pavelink = Norrilia.Readers.Pavelink
Imports Sitelink2 = Norrilia.Readers.Sitelink2Api

''' <summary>
''' Each download screen's client code against a local stand-in of its server (stubs/servers):
''' sign in, list, download two files and import them into a project through Project.AddFiles;
''' and one mistake per server that the client itself reports.
''' </summary>
Public Class DownloadTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance per test, so each test gets its own root holding the served and
    ''' temp folders, and Dispose deletes that root.
    ''' </summary>
    Private ReadOnly mRoot As String = Path.Combine(Path.GetTempPath(), "downloads-" & Guid.NewGuid().ToString("N"))
    ''' <summary>What the stand-in serves.</summary>
    Private ReadOnly mServed As String = Path.Combine(mRoot, "served")
    ''' <summary>The program's temp folder (Workspace.TempPath).</summary>
    Private ReadOnly mTemp As String = Path.Combine(mRoot, "temp")
    ''' <summary>
    ''' Set only by NewProject. Tests that never create a project leave it Nothing, which is why
    ''' Dispose uses the ?. operator on it.
    ''' </summary>
    Private mWorkspace As Workspace

    ''' <summary>
    ''' This range is used for listing and report requests. Files written with dates inside it are
    ''' the ones expected to import. In Sitelink2RunsAReportJobAndImportsItsZip, c.tds lies after
    ''' sTo, so only two files reach AssertImported.
    ''' </summary>
    Private Shared ReadOnly sFrom As New Date(2024, 5, 1)
    Private Shared ReadOnly sTo As New Date(2024, 5, 31)

    ''' <summary>
    ''' Creating mServed also creates mRoot, its parent.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(mServed)
        Directory.CreateDirectory(mTemp)
    End Sub

    ''' <summary>
    ''' The project is closed and the workspace disposed before the folder is deleted. The ?.
    ''' operator skips both steps when no project was made.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        mWorkspace?.CloseProject()
        mWorkspace?.Dispose()
        Directory.Delete(mRoot, True)
    End Sub

    Private Shared Function Sample(asName As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", asName)
    End Function

    ''' <summary>
    ''' Copies the text into a SecureString one character at a time, for the client and manager
    ''' members that take passwords in that form.
    ''' </summary>
    Private Shared Function Secure(asText As String) As SecureString
        Dim oResult As New SecureString()
        For Each c As Char In asText
            oResult.AppendChar(c)
        Next
        Return oResult
    End Function

    ''' <summary>A small roller track in tagged-data format, dated adDate.</summary>
    Private Function WriteTds(asPath As String, adDate As Date) As String
        Dim sFile As String = Path.Combine(mServed, asPath)
        ' Creates the folders of asPath so that nested server paths, such as site/machine/file,
        ' can be served.
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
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
            For I As Integer = 0 To 2
                oWriter.WriteValueBlock(10S, adDate.AddSeconds(I))
                oWriter.WriteValueBlock(11S, 45.0 + I * 0.00001)
                oWriter.WriteValueBlock(12S, -93.0)
                oWriter.WriteValueBlock(13S, 3.6F)
                oWriter.WriteValueBlock(21S, 20.0F + I)
            Next
        End Using
        ' The file's last-write time is set to adDate, so its file-system date agrees with its
        ' first timestamp.
        File.SetLastWriteTime(sFile, adDate)
        Return sFile
    End Function

    ''' <summary>A new empty project, as the program makes it.</summary>
    Private Function NewProject() As Project
        ' Each call creates a new Workspace rather than sharing one. It is kept in mWorkspace so
        ' Dispose can close and dispose it.
        mWorkspace = New Workspace()
        Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject())
        Return mWorkspace.Project
    End Function

    Private Shared Function Init() As FileInitialization
        ' Every import in this class passes this initialization, with GRS80 as the primary spatial
        ' reference.
        Return New FileInitialization With {.PrimarySRS = KnownSpatialReferences.GRS80}
    End Function

    ''' <summary>Both downloaded files were imported into the project.</summary>
    Private Shared Sub AssertImported(aoProject As Project, aoResults As FileImportResultCollection)
        ' Exactly two results are expected. Each failure message joins the result code, the error
        ' details and any exception text.
        Assert.Equal(2, aoResults.Count)
        For Each oResult As FileImportResult In aoResults
            Assert.True(oResult.Result = eFileImportResult.Success, oResult.Result.ToString() & " " & oResult.ErrorDetails & " " & oResult.Exception?.ToString())
        Next
        ' Imported files are summed over all machine projects, so two files that land on different
        ' machines still count as two.
        Assert.Equal(2, aoProject.MachineProjects.Sum(Function(m) m.ImportedFiles.Count))
    End Sub

    <Fact>
    Public Sub TccListsSignsInAndDownloads()
        WriteTds("Projects/Road 7/FieldData/Points/a.tds", New Date(2024, 5, 6, 10, 0, 0))
        WriteTds("Road 7/Machine Control Data/.Production-Data-Compaction/Roller 7/b.tds", New Date(2024, 5, 7, 10, 0, 0))
        Using oServer As New TccServerStub(mServed, "acme", "anna", "secret")
            ' The base URL is Shared on the manager class, so it must be set from the stub before
            ' the manager connects.
            FileSourceManagerTccServer.BaseUrlSetting = oServer.BaseUrlFormat
            Dim oProject As Project = NewProject()
            Dim oModel As New TccServer()
            oModel.Organization.SetValue("acme")
            oModel.Username.SetValue("anna")
            oModel.StartDate.SetValue(sFrom)
            oModel.StopDate.SetValue(sTo)
            Using oManager As New FileSourceManagerTccServer(mTemp, oProject.LookupTables, oModel)
                oManager.Password = Secure("secret")
                ' RetrieveFolders signs in and lists the files within the model's date range.
                ' ErrorMessage is passed as the failure text so a failed sign-in shows why.
                Assert.True(oManager.RetrieveFolders(CancellationToken.None).Result, oManager.ErrorMessage)
                ' Listed paths are rooted with a leading slash and keep the served folder layout.
                Assert.Equal({"/Projects/Road 7/FieldData/Points/a.tds", "/Road 7/Machine Control Data/.Production-Data-Compaction/Roller 7/b.tds"}, oManager.Files.Select(Function(f) f.Path))
                ' SelectSources replaces the selection on each call. After Take(1) only one source
                ' is left, and the second full call brings both back.
                oManager.SelectSources(oManager.Files)
                ' Unticking b.tds drops its source; ticking it again brings it back.
                oManager.SelectSources(oManager.Files.Take(1))
                Assert.Equal({"/Projects/Road 7/FieldData/Points/a.tds"}, oManager.FileSources.Select(Function(s) s.OriginalPath))
                oManager.SelectSources(oManager.Files)
                ' Sources must be selected before AddFiles, because the manager downloads and
                ' imports only what FileSources holds.
                AssertImported(oProject, oProject.AddFiles(oManager, Init(), CancellationToken.None))
                Assert.True(oManager.Logoff(CancellationToken.None).Result)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TccReportsTheServersAnswerToAWrongPassword()
        Using oServer As New TccServerStub(mServed, "acme", "anna", "secret")
            FileSourceManagerTccServer.BaseUrlSetting = oServer.BaseUrlFormat
            Dim oModel As New TccServer()
            oModel.Organization.SetValue("acme")
            oModel.Username.SetValue("anna")
            Using oManager As New FileSourceManagerTccServer(mTemp, New LookupTables(), oModel)
                oManager.Password = Secure("guess")
                ' With a wrong password, RetrieveFolders returns False and ErrorMessage holds the
                ' server's text word for word.
                Assert.False(oManager.RetrieveFolders(CancellationToken.None).Result)
                Assert.Equal("Invalid username or password.", oManager.ErrorMessage)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TccKeepsNoFileOfADownloadTheServerRefuses()
        Dim sFile As String = WriteTds("Projects/Road 7/FieldData/Points/a.tds", New Date(2024, 5, 6, 10, 0, 0))
        Using oServer As New TccServerStub(mServed, "acme", "anna", "secret")
            FileSourceManagerTccServer.BaseUrlSetting = oServer.BaseUrlFormat
            Dim oModel As New TccServer()
            oModel.Organization.SetValue("acme")
            oModel.Username.SetValue("anna")
            oModel.StartDate.SetValue(sFrom)
            oModel.StopDate.SetValue(sTo)
            Using oManager As New FileSourceManagerTccServer(mTemp, New LookupTables(), oModel)
                oManager.Password = Secure("secret")
                Assert.True(oManager.RetrieveFolders(CancellationToken.None).Result, oManager.ErrorMessage)
                oManager.SelectSources(oManager.Files)
                AssertFailedDownloadsLeaveNoFile(oServer, oManager, sFile)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The connection drops halfway through the download, then the file goes from the server between
    ''' listing and download: each download fails and leaves no file.
    ''' </summary>
    Private Shared Sub AssertFailedDownloadsLeaveNoFile(aoServer As ServerStub, aoManager As NorriliaFileSourceManager, asServedFile As String)
        ' The manager must hold exactly one source, or Single throws.
        Dim oSource As FileSource = aoManager.FileSources.Single()
        aoServer.BreakDownloads = True
        Assert.Equal(eFileSourceResult.Failed, aoManager.RetrieveData(oSource, True, CancellationToken.None).Result)
        Assert.False(File.Exists(oSource.WorkingFile))
        ' BreakDownloads is cleared before the second attempt. The second failure therefore comes
        ' only from the served file having been deleted.
        aoServer.BreakDownloads = False
        File.Delete(asServedFile)
        Assert.Equal(eFileSourceResult.Failed, aoManager.RetrieveData(oSource, True, CancellationToken.None).Result)
        Assert.False(File.Exists(oSource.WorkingFile))
    End Sub

    ''' <summary>
    ''' Unlike the manager above, this model carries the password itself. The server URL comes from
    ''' the stub, so nothing Shared needs setting.
    ''' </summary>
    Private Function McaModel(aoServer As McaServerStub, asPassword As String) As TelvorixMcaServer
        Dim oModel As New TelvorixMcaServer()
        oModel.Server.SetValue(aoServer.ServerUrl)
        oModel.Username.SetValue("anna")
        oModel.Password = Secure(asPassword)
        oModel.StartDate.SetValue(sFrom)
        oModel.StopDate.SetValue(sTo)
        Return oModel
    End Function

    <Fact>
    Public Sub McaListsProjectsAndSessionsAndDownloads()
        WriteTds("Road 7/Roller 7/s1.tds", New Date(2024, 5, 6, 10, 0, 0))
        WriteTds("Road 7/Roller 7/s2.tds", New Date(2024, 5, 7, 10, 0, 0))
        Using oServer As New McaServerStub(mServed, "anna", "secret")
            Dim oProject As Project = NewProject()
            Dim oModel As TelvorixMcaServer = McaModel(oServer, "secret")
            Using oManager As New FileSourceManagerMcaServer(mTemp, oProject.LookupTables, oModel)
                ' The call order is RetrieveProjects, then setting Project, then RetrieveSessions,
                ' then AddFiles. Sessions are looked up under the project chosen on the model.
                Assert.True(oManager.RetrieveProjects(CancellationToken.None).Result, oManager.ErrorMessage)
                Assert.Equal({"Road 7"}, oManager.Projects)
                oModel.Project.SetValue("Road 7")
                Assert.True(oManager.RetrieveSessions(CancellationToken.None).Result, oManager.ErrorMessage)
                ' Session IDs match the served file names without their extension.
                Assert.Equal({"s1", "s2"}, oManager.Sessions.Select(Function(s) s.SessionID))
                ' AddFiles takes each session's ID, not its SessionID.
                oManager.AddFiles(oManager.Sessions.Select(Function(s) s.ID))
                AssertImported(oProject, oProject.AddFiles(oManager, Init(), CancellationToken.None))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub McaKeepsNoFileOfADownloadTheServerRefuses()
        Dim sFile As String = WriteTds("Road 7/Roller 7/s1.tds", New Date(2024, 5, 6, 10, 0, 0))
        Using oServer As New McaServerStub(mServed, "anna", "secret")
            Dim oModel As TelvorixMcaServer = McaModel(oServer, "secret")
            ' The project is set before listing, because this test never checks the project list.
            oModel.Project.SetValue("Road 7")
            Using oManager As New FileSourceManagerMcaServer(mTemp, New LookupTables(), oModel)
                Assert.True(oManager.RetrieveProjects(CancellationToken.None).Result, oManager.ErrorMessage)
                Assert.True(oManager.RetrieveSessions(CancellationToken.None).Result, oManager.ErrorMessage)
                oManager.AddFiles(oManager.Sessions.Select(Function(s) s.ID))
                AssertFailedDownloadsLeaveNoFile(oServer, oManager, sFile)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub McaFindsNoSessionsForAnUnknownProject()
        Using oServer As New McaServerStub(mServed, "anna", "secret")
            Dim oModel As TelvorixMcaServer = McaModel(oServer, "secret")
            oModel.Project.SetValue("Nowhere")
            Using oManager As New FileSourceManagerMcaServer(mTemp, New LookupTables(), oModel)
                Assert.True(oManager.RetrieveProjects(CancellationToken.None).Result, oManager.ErrorMessage)
                ' For an unknown project, RetrieveSessions returns False, and ErrorMessage names
                ' the project and the date range.
                Assert.False(oManager.RetrieveSessions(CancellationToken.None).Result)
                Assert.Equal("No sessions found for 'Nowhere' in the specified date range.", oManager.ErrorMessage)
            End Using
        End Using
    End Sub

    Private Function ERoutesManager(aoServer As ERoutesServerStub, aoTables As LookupTables) As FileSourceManagerTelvorixServer
        ' DefaultWebServiceUrl is Shared on the downloader, so it is set before the manager is
        ' built. Dates and credentials go on the manager's properties.
        ERoutesDownloader.DefaultWebServiceUrl = aoServer.ServiceUrl
        Return New FileSourceManagerTelvorixServer(mTemp, aoTables) With {
            .Domain = "Demo", .Username = "anna", .Password = Secure("secret"), .StartDate = sFrom, .StopDate = sTo}
    End Function

    <Fact>
    Public Async Function ERoutesListsProjectsAndDownloads() As Task
        ' This stub serves the eroutes sample folder from the test data, not mServed.
        Using oServer As New ERoutesServerStub(Sample("eroutes"), "Demo", "anna", "secret")
            Dim oProject As Project = NewProject()
            Using oManager As FileSourceManagerTelvorixServer = ERoutesManager(oServer, oProject.LookupTables)
                Assert.True(Await oManager.ListProjects())
                Assert.Equal({"B12", "B13"}, oManager.ProjectSettings.Select(Function(p) p.roadwayID))
                ' Each pair is a project ID and a name built from the roadway, so B12 gives
                ' Pave_B12.
                oManager.AddFiles(oManager.ProjectSettings.Select(Function(p) (p.projectID, "Pave_" & p.roadwayID)).ToList())
                AssertImported(oProject, oProject.AddFiles(oManager, Init(), CancellationToken.None))
            End Using
        End Using
    End Function

    <Fact>
    Public Async Function ERoutesFaultsOnAReversedDateRange() As Task
        Using oServer As New ERoutesServerStub(Sample("eroutes"), "Demo", "anna", "secret")
            Using oManager As FileSourceManagerTelvorixServer = ERoutesManager(oServer, New LookupTables())
                ' Swapping the range makes the start later than the stop.
                oManager.StartDate = sTo
                oManager.StopDate = sFrom
                ' The screen turns a fault into "Could not retrieve projects. Check date range."
                Await Assert.ThrowsAnyAsync(Of FaultException)(Function() oManager.ListProjects())
            End Using
        End Using
    End Function

    <Fact>
    Public Sub VoegeleDownloadsSharedLinks()
        ' Each copy is served under a share ID, and LinkFor builds that ID's link. AddFiles below
        ' takes several links separated by CrLf.
        File.Copy(Sample("voegele.csv"), Path.Combine(mServed, "a1b2.csv"))
        File.Copy(Sample("voegele.csv"), Path.Combine(mServed, "c3d4.csv"))
        Using oServer As New VoegeleServerStub(mServed)
            FileSourceManagerVoegele.ShareHostSetting = oServer.ShareHost
            Dim oProject As Project = NewProject()
            Using oManager As New FileSourceManagerVoegele(mTemp, oProject.LookupTables, New VoegeleServer())
                oManager.AddFiles(oServer.LinkFor("a1b2") & vbCrLf & oServer.LinkFor("c3d4"))
                AssertImported(oProject, oProject.AddFiles(oManager, Init(), CancellationToken.None))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub VoegeleReportsALinkThatIsNotShared()
        Using oServer As New VoegeleServerStub(mServed)
            FileSourceManagerVoegele.ShareHostSetting = oServer.ShareHost
            Dim oProject As Project = NewProject()
            Using oManager As New FileSourceManagerVoegele(mTemp, oProject.LookupTables, New VoegeleServer())
                ' Nothing is served under "ffff". The failure surfaces only when the project
                ' imports, as a NotFound result.
                oManager.AddFiles(oServer.LinkFor("ffff"))
                Dim oResults As FileImportResultCollection = oProject.AddFiles(oManager, Init(), CancellationToken.None)
                Assert.Equal(eFileImportResult.NotFound, oResults.Single().Result)
            End Using
        End Using
    End Sub

    Private Shared Function Sitelink2Client(aoServer As Sitelink2ServerStub) As Sitelink2.Client
        ' Both URIs are Shared on the factory, so they are set from the stub before the client is
        ' created.
        Sitelink2.ClientFactory.ApiUriSetting = aoServer.ApiUri
        Sitelink2.ClientFactory.AuthUriSetting = aoServer.AuthUri
        ' The server settings keep the token of the user's last sign-in; it has run out, so the
        ' client renews it with its refresh token.
        Dim oModel As New Sitelink2Server With {
            .Token = New Sitelink2.AccessToken With {.Token = "old", .RefreshToken = aoServer.RefreshTokenOfEarlierSignIn(), .ExpiresIn = 0}}
        Dim oFactory As New Sitelink2.ClientFactory()
        Return oFactory.CreateClient(oFactory.CreateConfiguration(False), oModel.Token)
    End Function

    <Fact>
    Public Async Function Sitelink2RunsAReportJobAndImportsItsZip() As Task
        WriteTds("Site A/a.tds", New Date(2024, 5, 6, 10, 0, 0))
        WriteTds("Site A/b.tds", New Date(2024, 5, 7, 10, 0, 0))
        WriteTds("Site A/c.tds", New Date(2024, 6, 7, 10, 0, 0))
        Directory.CreateDirectory(Path.Combine(mServed, "Site B"))
        Using oServer As New Sitelink2ServerStub(mServed, "<client-id>", "<client-secret>"),
              oClient As Sitelink2.Client = Sitelink2Client(oServer)
            ' ExpiresIn 0 means the stored token has run out. After the first call, IsAuthorized
            ' shows the client renewed it, and StatusMessage explains a failure.
            Dim oSites = Await oClient.GetSiteList(CancellationToken.None)
            Assert.True(oClient.IsAuthorized, oClient.StatusMessage)
            ' Site B is listed although its folder is empty, because the folder was created
            ' explicitly.
            Assert.Equal({"Site A", "Site B"}, oSites.Select(Function(s) s.identifier))
            Dim oProject As Project = NewProject()
            Dim oSite As Sitelink2.Site = oSites(0)
            Dim oTraits = New Sitelink2.TdsReportTraitsFactory("Norrilia").CreateTraits("Road 7", oSite.identifier, sFrom, sTo, oSite.Timezone)
            Dim oJob = Await oClient.SubmitReport(oSite.identifier, "longterms", oTraits, CancellationToken.None)
            ' A job may already be finished in the submit response. Otherwise the client waits for
            ' it to complete before its results are read.
            If Not oJob.IsFinished Then oJob = Await oClient.WaitForReportJobToComplete(oSite.identifier, "longterms", oJob.Id, CancellationToken.None)
            Assert.True(oJob.IsSuccess)
            ' The zip result is first turned into a file key, and the key is then used to download
            ' the report.
            Dim sKey As String = Await oClient.GetFileKey(oSite.identifier, oJob.results.zip, CancellationToken.None)
            Using oZip As Stream = Await oClient.DownloadReportFile(sKey, CancellationToken.None),
                  oManager As New FileSourceManagerSitelink2Server(mTemp, New DataFileReaderFactory()) With {.LookupTables = oProject.LookupTables}
                ' The zip stream stays open until after AddFiles, since one Using block covers
                ' both the stream and the manager.
                Assert.True(oManager.AddFileSource(oZip))
                AssertImported(oProject, oProject.AddFiles(oManager, Init(), CancellationToken.None))
            End Using
        End Using
    End Function

    ''' <summary>The zip of a report job over the first site's files written between adFrom and adTo.</summary>
    Private Shared Async Function Sitelink2Report(aoClient As Sitelink2.Client, adFrom As Date, adTo As Date) As Task(Of Stream)
        ' The caller owns the returned stream and must dispose it.
        Dim oSite As Sitelink2.Site = (Await aoClient.GetSiteList(CancellationToken.None))(0)
        Dim oTraits = New Sitelink2.TdsReportTraitsFactory("Norrilia").CreateTraits("Road 7", oSite.identifier, adFrom, adTo, oSite.Timezone)
        Dim oJob = Await aoClient.SubmitReport(oSite.identifier, "longterms", oTraits, CancellationToken.None)
        If Not oJob.IsFinished Then oJob = Await aoClient.WaitForReportJobToComplete(oSite.identifier, "longterms", oJob.Id, CancellationToken.None)
        Dim sKey As String = Await aoClient.GetFileKey(oSite.identifier, oJob.results.zip, CancellationToken.None)
        Return Await aoClient.DownloadReportFile(sKey, CancellationToken.None)
    End Function

    ''' <summary>Adds the zip of a report job for each range, the earlier ones still open, and imports the sources.</summary>
    Private Async Function Sitelink2Imports(ParamArray aoRanges() As Tuple(Of Date, Date)) As Task
        ' Every zip stays open until the import, because AddFiles reads each source only after all
        ' have been added. The Finally block disposes every zip, even when an assertion fails.
        Dim oZips As New List(Of Stream)
        Using oServer As New Sitelink2ServerStub(mServed, "<client-id>", "<client-secret>"),
              oClient As Sitelink2.Client = Sitelink2Client(oServer)
            Dim oProject As Project = NewProject()
            Using oManager As New FileSourceManagerSitelink2Server(mTemp, New DataFileReaderFactory()) With {.LookupTables = oProject.LookupTables}
                Try
                    For Each oRange In aoRanges
                        oZips.Add(Await Sitelink2Report(oClient, oRange.Item1, oRange.Item2))
                        Assert.True(oManager.AddFileSource(oZips.Last()))
                    Next
                    AssertImported(oProject, oProject.AddFiles(oManager, Init(), CancellationToken.None))
                Finally
                    oZips.ForEach(Sub(s) s.Dispose())
                End Try
            End Using
        End Using
    End Function

    <Fact>
    Public Async Function Sitelink2ImportsAZipWithFolders() As Task
        WriteTds("Site A/Roller 7/a.tds", New Date(2024, 5, 6, 10, 0, 0))
        WriteTds("Site A/Roller 8/b.tds", New Date(2024, 5, 7, 10, 0, 0))
        Await Sitelink2Imports(Tuple.Create(sFrom, sTo))
    End Function

    <Fact>
    Public Async Function Sitelink2ImportsAZipAddedBeforeTheLastOne() As Task
        WriteTds("Site A/a.tds", New Date(2024, 5, 3, 10, 0, 0))
        WriteTds("Site A/b.tds", New Date(2024, 5, 20, 10, 0, 0))
        ' a.tds falls in the first range and b.tds in the second. Each zip holds one file, and the
        ' import still counts two.
        Await Sitelink2Imports(Tuple.Create(sFrom, New Date(2024, 5, 10)), Tuple.Create(New Date(2024, 5, 11), sTo))
    End Function

    <Fact>
    Public Async Function Sitelink2ReportEndsWithTheDayOfTheClockChange() As Task
        ' 31 March 2024 has 23 hours in Berlin: 1 April starts at 22:00 UTC.
        WriteTds("Site A/a.tds", New Date(2024, 3, 31, 21, 30, 0, DateTimeKind.Utc))
        WriteTds("Site A/b.tds", New Date(2024, 3, 31, 22, 30, 0, DateTimeKind.Utc))
        ' The report covers one local day, with from and to equal. a.tds at 21:30 UTC is 23:30
        ' local on that day, while b.tds at 22:30 UTC is 00:30 on the next day, so only a.tds is
        ' in the zip. No LookupTables are set here because nothing is imported.
        Using oServer As New Sitelink2ServerStub(mServed, "<client-id>", "<client-secret>", "Europe/Berlin"),
              oClient As Sitelink2.Client = Sitelink2Client(oServer),
              oZip As Stream = Await Sitelink2Report(oClient, New Date(2024, 3, 31), New Date(2024, 3, 31)),
              oManager As New FileSourceManagerSitelink2Server(mTemp, New DataFileReaderFactory())
            Assert.True(oManager.AddFileSource(oZip))
            Assert.Equal({"a.tds"}, oManager.FileSources.Select(Function(f) f.FileName))
        End Using
    End Function

    <Fact>
    Public Async Function Sitelink2RefusesAReportForAnUnknownSite() As Task
        Using oServer As New Sitelink2ServerStub(mServed, "<client-id>", "<client-secret>"),
              oClient As Sitelink2.Client = Sitelink2Client(oServer)
            ' The site list is fetched first so the client holds a renewed token before it
            ' submits. For an unknown site, SubmitReport returns Nothing rather than throwing.
            Await oClient.GetSiteList(CancellationToken.None)
            Dim oTraits = New Sitelink2.TdsReportTraitsFactory("Norrilia").CreateTraits("Road 7", "Nowhere", sFrom, sTo, "UTC")
            Assert.Null(Await oClient.SubmitReport("Nowhere", "longterms", oTraits, CancellationToken.None))
            ' The screen shows the client's status message.
            Assert.Equal("Not Found", oClient.StatusMessage)
        End Using
    End Function

    <Fact>
    Public Async Function PavelinkListsTracksAndDownloads() As Task
        WriteTds("t-1.tds", New Date(2024, 5, 6, 10, 0, 0))
        WriteTds("t-2.tds", New Date(2024, 5, 7, 10, 0, 0))
        Using oServer As New PavelinkServerStub(mServed, "production", "fleet", "secret")
            Pavelink.ClientFactory.BaseUriSetting = oServer.BaseUrl
            Using oClient As Pavelink.Client = New Pavelink.ClientFactory().CreateClient("fleet", Secure("secret"))
                ' The stop time is the last tick before the day after sTo, so tracks written at
                ' any time on sTo's own day are listed.
                Dim oList = Await New Pavelink.TrackListService(oClient).GetList(sFrom, sTo.AddDays(1).AddTicks(-1), CancellationToken.None)
                Assert.Equal(Pavelink.TrackListResultCode.Ok, oList.ResultCode)
                Dim oProject As Project = NewProject()
                ' The factory binds the manager to the already signed-in client. Sources are then
                ' selected by track UUID.
                Using oManager As FileSourceManagerPavelink = New FileSourceManagerPavelinkFactory(New DataFileReaderFactory(), oProject.LookupTables, mTemp).Create(oClient)
                    oManager.SelectSources(oList.Tracks.Select(Function(t) t.TrackUuid).ToList())
                    AssertImported(oProject, oProject.AddFiles(oManager, Init(), CancellationToken.None))
                End Using
            End Using
        End Using
    End Function

    <Fact>
    Public Async Function PavelinkListsTracksInAFinnishCulture() As Task
        WriteTds("t-1.tds", New Date(2024, 5, 6, 10, 0, 0))
        Dim oCulture As CultureInfo = CultureInfo.CurrentCulture
        Using oServer As New PavelinkServerStub(mServed, "production", "fleet", "secret")
            Pavelink.ClientFactory.BaseUriSetting = oServer.BaseUrl
            Using oClient As Pavelink.Client = New Pavelink.ClientFactory().CreateClient("fleet", Secure("secret"))
                ' Finnish writes times as 10.00.00.
                CultureInfo.CurrentCulture = New CultureInfo("fi-FI")
                Try
                    ' The current culture is restored in Finally even if GetList throws. Otherwise
                    ' the Finnish culture would leak into later tests on this thread.
                    Dim oList = Await New Pavelink.TrackListService(oClient).GetList(sFrom, sTo, CancellationToken.None)
                    Assert.Equal(Pavelink.TrackListResultCode.Ok, oList.ResultCode)
                    Assert.Equal({"t-1"}, oList.Tracks.Select(Function(t) t.TrackUuid))
                Finally
                    CultureInfo.CurrentCulture = oCulture
                End Try
            End Using
        End Using
    End Function

    <Fact>
    Public Sub PavelinkKeepsNoFileOfADownloadTheServerRefuses()
        Using oServer As New PavelinkServerStub(mServed, "production", "fleet", "secret")
            Pavelink.ClientFactory.BaseUriSetting = oServer.BaseUrl
            Using oClient As Pavelink.Client = New Pavelink.ClientFactory().CreateClient("fleet", Secure("secret")),
                  oManager As FileSourceManagerPavelink = New FileSourceManagerPavelinkFactory(New DataFileReaderFactory(), New LookupTables(), mTemp).Create(oClient)
                ' A track ID can be selected without any listing. "t-9" is not served, so the
                ' download reports DownloadError and leaves no working file.
                oManager.SelectSources({"t-9"})
                Dim oSource As FileSource = oManager.FileSources.Single()
                Assert.Equal(eFileSourceResult.DownloadError, oManager.RetrieveData(oSource, True, CancellationToken.None).Result)
                Assert.False(File.Exists(oSource.WorkingFile))
            End Using
        End Using
    End Sub

    <Fact>
    Public Async Function PavelinkReportsAWrongClientSecret() As Task
        Using oServer As New PavelinkServerStub(mServed, "production", "fleet", "secret")
            Pavelink.ClientFactory.BaseUriSetting = oServer.BaseUrl
            Using oClient As Pavelink.Client = New Pavelink.ClientFactory().CreateClient("fleet", Secure("guess"))
                ' A wrong client secret is not thrown as an error. It comes back as Unauthorized,
                ' with the server's error code in Errors.Errors.
                Dim oList = Await New Pavelink.TrackListService(oClient).GetList(sFrom, sTo, CancellationToken.None)
                Assert.Equal(Pavelink.TrackListResultCode.Unauthorized, oList.ResultCode)
                Assert.Equal("invalid_client", oList.Errors.Errors)
            End Using
        End Using
    End Function

End Class
