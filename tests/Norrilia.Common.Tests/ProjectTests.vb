Imports System.IO
Imports System.Threading
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Xunit

''' <summary>
''' One Workspace for the whole run, as the program has one; its settings live in a temporary
''' XDG_DATA_HOME so the tests touch no user files.
''' </summary>
Public NotInheritable Class WorkspaceFixture
  Implements IDisposable

  ''' <summary>
  ''' Root is Shared, so the fixture and every ProjectTests instance build their paths under one
  ''' folder. The GUID suffix gives each run of the suite its own folder, and fixture disposal
  ''' deletes it all at once.
  ''' </summary>
  Public Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "common-" & Guid.NewGuid().ToString("N"))
  Public ReadOnly Workspace As Workspace

  ''' <summary>
  ''' The order of the three steps matters. The folder must exist and XDG_DATA_HOME must point at it
  ''' before the Workspace is constructed, so the workspace, built last, keeps its settings under
  ''' Root.
  ''' </summary>
  Public Sub New()
    Directory.CreateDirectory(Root)
    Environment.SetEnvironmentVariable("XDG_DATA_HOME", Root)
    Workspace = New Workspace()
  End Sub

  ''' <summary>
  ''' The open project is closed before the workspace is disposed. Root is then deleted recursively,
  ''' which also removes each test's mTemp folder, because every mTemp sits beneath Root.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    Workspace.CloseProject()
    Workspace.Dispose()
    Directory.Delete(Root, True)
  End Sub
End Class

''' <summary>
''' The name "Workspace" links this definition to the Collection attribute on ProjectTests. xUnit
''' then builds one WorkspaceFixture for the whole collection and runs its tests one after another,
''' so they never share the workspace at the same moment.
''' </summary>
<CollectionDefinition("Workspace")>
Public Class WorkspaceCollection
  Implements ICollectionFixture(Of WorkspaceFixture)
End Class

''' <summary>
''' xUnit makes a new instance of this class for each test. mTemp is therefore a fresh folder per
''' test, while mWorkspace is the one shared through the fixture.
''' </summary>
<Collection("Workspace")>
Public Class ProjectTests
  Implements IDisposable

  ''' <summary>
  ''' This workspace is shared by every test in the collection, so each test must leave it with no
  ''' project open. Dispose below does that.
  ''' </summary>
  Private ReadOnly mWorkspace As Workspace
  ''' <summary>
  ''' Placing mTemp under Root means no test has to delete it; the fixture's Dispose removes it with
  ''' Root.
  ''' </summary>
  Private ReadOnly mTemp As String = Path.Combine(WorkspaceFixture.Root, Guid.NewGuid().ToString("N"))

  Public Sub New(aoFixture As WorkspaceFixture)
    mWorkspace = aoFixture.Workspace
    Directory.CreateDirectory(mTemp)
  End Sub

  ''' <summary>
  ''' Runs after every test, including failed ones, so the next test starts on the shared workspace
  ''' with no project open.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    mWorkspace.CloseProject()
  End Sub

  ''' <summary>
  ''' Sample files are read from a data folder beside the test assembly's base directory.
  ''' </summary>
  Private Shared Function Sample(asName As String) As String
    Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", asName)
  End Function

  ''' <summary>Adds the files the way AddFilesVM does.</summary>
  Private Function AddFiles(ParamArray asNames() As String) As FileImportResultCollection
    ' This uses the workspace's current project, so a project must already be created or opened
    ' before calling.
    Dim oProject = mWorkspace.Project
    ' Callers pass bare file names, which are mapped through Sample. The manager is disposed as
    ' the Using ends, after AddFiles has built the result collection that is returned.
    Using oManager As New FileSourceManagerDataFile(asNames.Select(AddressOf Sample).ToArray(), Workspace.TempPath, oProject.Servers)
      Return oProject.AddFiles(oManager, Nothing, CancellationToken.None)
    End Using
  End Function

  <Fact>
  Public Sub SavedProjectOpensWithItsSettingsFilesAndSpotTests()
    Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject())
    Dim oProject = mWorkspace.Project
    oProject.ProjectName.SetValue("Bridge 7")
    Dim oResults = AddFiles("roller.csvr", "paver.csv")
    Assert.All(oResults, Sub(r) Assert.Equal(eFileImportResult.Success, r.Result))

    ' Two machines, each with its processed file and its imported original.
    Assert.Equal(2, oProject.MachineProjects.Count)
    For Each iCategory In {eMachineCategory.Compactor, eMachineCategory.PavingThermalProfiler}
      Dim oMachine = oProject.MachineProjects(iCategory)
      Assert.NotNull(oMachine)
      Assert.Equal(1, oMachine.ProcessedFiles.Count)
      Assert.Equal(1, oMachine.ImportedFiles.Count)
    Next
    ' Three timestamps correspond to the three mat-temperature records of paver.csv. The same
    ' count is checked again after reopening.
    Assert.Equal(3, oProject.MachineProjects(eMachineCategory.PavingThermalProfiler).ProcessedFiles(0).Timestamp.Length)

    ' The collection joins the project library with each machine's library, keyed by category, so
    ' AddFilter places the new filter in all of them. After reopening, the test looks for it both
    ' in the project library and in the compactor's.
    Dim oFilters As New FilterLibraryCollection(oProject.FilterLibrary)
    For Each oMachine In oProject.MachineProjects
      oFilters.Add(oMachine.Category, oMachine.FilterLibrary)
    Next
    Dim oFilter As New DataFilter()
    oFilter.Name.SetValue("Hot mat")
    oFilters.AddFilter(oFilter, oProject.MachineProjects)
    Dim oSpot As New SpotTest()
    oSpot.Name.SetValue("Core 1")
    oSpot.Value.SetValue(92.5F)
    oProject.SpotTests.Add(oSpot)

    Dim sFile = Path.Combine(mTemp, "bridge.vetaproj")
    Assert.Equal(SaveResult.Success, oProject.Save(sFile))
    ' The recovery folder is found by the saved file's path and copied before CloseProject,
    ' because closing deletes it, as the next assertion shows.
    Dim sRecovery = Workspace.Options.ProjectList.ItemByFile(sFile).RecoveryFolder
    Dim sCopy = Path.Combine(mTemp, "recovery")
    CopyFolder(sRecovery, sCopy)
    mWorkspace.CloseProject()
    Assert.False(Directory.Exists(sRecovery))

    ' The saved file and a recovery folder both give the project back.
    For Each sSource In {sFile, sCopy}
      ' Each source is opened, checked and closed in turn, so the copied recovery folder is opened
      ' on a workspace with no project left from the saved file.
      Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject(sSource))
      oProject = mWorkspace.Project
      Assert.Equal("Bridge 7", oProject.ProjectName.GetValue())
      Assert.Equal(2, oProject.MachineProjects.Count)
      Assert.Equal(1, oProject.MachineProjects(eMachineCategory.Compactor).ProcessedFiles.Count)
      Assert.Equal(3, oProject.MachineProjects(eMachineCategory.PavingThermalProfiler).ProcessedFiles(0).Timestamp.Length)
      Assert.Contains(oProject.FilterLibrary.DataFilters, Function(f) f.Name.GetValue() = "Hot mat")
      Assert.Contains(oProject.MachineProjects(eMachineCategory.Compactor).FilterLibrary.DataFilters, Function(f) f.Name.GetValue() = "Hot mat")
      Dim oRead = Assert.Single(oProject.SpotTests)
      Assert.Equal("Core 1", oRead.Name.GetValue())
      Assert.Equal(92.5F, oRead.Value.GetValue())
      mWorkspace.CloseProject()
    Next
  End Sub

  <Fact>
  Public Sub OpeningAFileThatIsNoProjectFails()
    Dim sFile = Path.Combine(mTemp, "notes.vetaproj")
    File.WriteAllText(sFile, "not a project")
    ' Plain text that is no project is reported as VeryOldVersion, and the workspace is left with
    ' no project at all.
    Assert.Equal(OpenProjectResult.VeryOldVersion, mWorkspace.CreateProject(sFile))
    Assert.Null(mWorkspace.Project)
  End Sub

  ''' <summary>
  ''' Copies every file under asSource and keeps the subfolder layout. The Substring drops asSource
  ''' plus one separator character, so asSource must not end in a separator. For example, source /r
  ''' with file /r/a/b.dat gives asTarget/a/b.dat.
  ''' </summary>
  Private Shared Sub CopyFolder(asSource As String, asTarget As String)
    For Each sFile In Directory.GetFiles(asSource, "*", SearchOption.AllDirectories)
      Dim sTarget = Path.Combine(asTarget, sFile.Substring(asSource.Length + 1))
      Directory.CreateDirectory(Path.GetDirectoryName(sTarget))
      File.Copy(sFile, sTarget)
    Next
  End Sub

End Class
