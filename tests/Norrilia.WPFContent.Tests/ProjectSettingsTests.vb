Imports System.IO
Imports System.Linq
Imports System.Threading
Imports LORDATIX.GeoFramework
Imports LORDATIX.UI.Win
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.WPFContent
Imports Xunit

''' <summary>
''' Project Properties (ProjectSettingsVM, OK is UpdateModel) over a new project that imported
''' roller.csvr, a roller file in UTM 32N, as AddFilesVM imports it.
''' </summary>
Public Class ProjectSettingsTests
    Implements IDisposable

    Private Shared ReadOnly Utm32 As SpatialReferenceSystem = KnownSpatialReferences.FromUTMZoneID(32, eHemisphere.North)
    Private ReadOnly mWorkspace As New Workspace()

    Private Function Import() As Project
        Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject())
        Using loManager As New FileSourceManagerDataFile({Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "roller.csvr")}, Workspace.TempPath, mWorkspace.Project.Servers)
            Assert.Equal(eFileImportResult.Success, mWorkspace.Project.AddFiles(loManager, Nothing, CancellationToken.None).Single().Result)
        End Using
        ' Mono's invariant UI culture is none of the dialog's cultures.
        mWorkspace.Project.CultureName.SetValue("en-US")
        Return mWorkspace.Project
    End Function

    ''' <summary>Saves the project, closes it and opens the file again, as Home does.</summary>
    Private Function Reopen() As Project
        Dim lsFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".vetaproj")
        Assert.Equal(SaveResult.Success, mWorkspace.Project.Save(lsFile))
        mWorkspace.CloseProject()
        Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject(lsFile))
        File.Delete(lsFile)
        Return mWorkspace.Project
    End Function

    ''' <summary>After the import, Project Properties: the unit system, a system ticked, then chosen with a location unit, as the user does.</summary>
    Private Function Choose(abMetric As Boolean, aoSRS As SpatialReferenceSystem, aiUnit As eUnit) As ProjectSettingsVM
        Dim loVM As New ProjectSettingsVM(Import()) With {.UseMetric = abMetric}
        loVM.AllCoordinateSystems.Single(Function(item) item.Value.Matches(aoSRS, False)).Checked = True
        loVM.SelectedSRS = loVM.SRSList.Single(Function(item) item.Matches(aoSRS, False))
        loVM.SelectedLocationUnit = loVM.LocationUnitList.Single(Function(item) item.Value = aiUnit)
        Return loVM
    End Function

    Private Shared Function Checked(aoVM As ProjectSettingsVM) As IEnumerable(Of String)
        Return aoVM.AllCoordinateSystems.Where(Function(item) item.Checked).Select(Function(item) item.Value.FriendlyShortName)
    End Function

    ''' <summary>The import's system is ticked and chosen; a system ticked later is kept with it through a reopen.</summary>
    <Fact>
    Public Sub ImportedAndTickedSystemsAreKept()
        Dim loVM As New ProjectSettingsVM(Import())
        Assert.Equal({Utm32.FriendlyShortName}, Checked(loVM))
        Assert.True(loVM.SelectedSRS.Matches(Utm32, False))
        Assert.False(loVM.HasErrors)
        loVM.AllCoordinateSystems.Single(Function(item) item.Value.Matches(KnownSpatialReferences.GRS80, False)).Checked = True
        loVM.UpdateModel()

        loVM = New ProjectSettingsVM(Reopen())
        Assert.Equal({KnownSpatialReferences.GRS80.FriendlyShortName, Utm32.FriendlyShortName}, Checked(loVM))
        Assert.True(loVM.SelectedSRS.Matches(Utm32, False))
        Assert.False(loVM.HasErrors)
    End Sub

    ''' <summary>A US project shown in lat/lon (with feet, as the dialog offers): a spot test typed at a lat/lon is stored there and reopens there.</summary>
    <Fact>
    Public Sub SpotTestTypedAtLatLonReopensThere()
        Choose(False, KnownSpatialReferences.GRS80, eUnit.Feet).UpdateModel()
        Dim loProject = mWorkspace.Project
        Dim loStatus As New ListItem(Of String)("Pass", "1")
        Dim loTest As New SpotTestVM(New SpotTest(), Nothing, loStatus, {}, {}, loProject) With {.Northing = 48.3025, .Easting = 14.0904}
        loTest.UpdateModel(loProject.DisplaySRS.PrimarySRS, loProject.SpotTests.SpatialReference)
        loProject.SpotTests.Add(loTest.Model)

        loProject = Reopen()
        Dim loStored = loProject.SpotTests.Single()
        Dim loLatLon = Utils.ConvertLocation(loStored.X.GetValue(), loStored.Y.GetValue(), loProject.SpotTests.SpatialReference, KnownSpatialReferences.GRS80)
        Assert.Equal({48.3025, 14.0904}, {Math.Round(loLatLon.Y, 4), Math.Round(loLatLon.X, 4)})
        loTest = New SpotTestVM(loStored, Nothing, loStatus, {}, {}, loProject)
        Assert.Equal({48.3025, 14.0904}, {Math.Round(loTest.Northing, 4), Math.Round(loTest.Easting, 4)})
    End Sub

    ''' <summary>A metric project shown in feet: an interval of 100 ft stays 100 ft through two OKs.</summary>
    <Fact>
    Public Sub StationIntervalKeepsItsValueThroughTwoOKs()
        Dim loVM = Choose(True, KnownSpatialReferences.WebMercator, eUnit.Feet)
        loVM.StationInterval = "100"
        loVM.UpdateModel()
        loVM = New ProjectSettingsVM(mWorkspace.Project)
        Assert.Equal("100", loVM.StationInterval)
        loVM.UpdateModel()
        Assert.Equal(100.0F, mWorkspace.Project.StationInterval.GetValue(eUnit.Feet), 2)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mWorkspace.CloseProject()
        mWorkspace.Dispose()
    End Sub

End Class
