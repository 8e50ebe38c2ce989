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

''' <summary>Project Properties and spot tests over the imported roller.csvr project.</summary>
Partial Public Class ProjectSettingsTests

    ''' <summary>A project shown in lat/lon, as a lat/lon file sets it on import: a station typed for a spot test is stored.</summary>
    <Fact>
    Public Sub SpotTestStationTypedInALatLonProjectIsStored()
        Dim loProject = Import()
        loProject.SetUnitSystem(True, eUnit.Meter)
        loProject.StationInterval.SetValue(100.0F, eUnit.Meter)
        loProject.DisplaySRS.PrimarySRS = KnownSpatialReferences.GRS80
        Dim loSpotTest As New SpotTest()
        loSpotTest.Station.SetValue(100.0F, eUnit.Meter)

        Dim loTest As New SpotTestVM(loSpotTest, Nothing, New ListItem(Of String)("Pass", "1"), {}, {}, loProject)
        loTest.StationValue = "2+50"
        loTest.UpdateModel(loProject.DisplaySRS.PrimarySRS, loProject.SpotTests.SpatialReference)
        Assert.Equal(250.0F, loSpotTest.Station.GetValue(eUnit.Meter), 1)
    End Sub

    ''' <summary>A project whose culture is none of the listed ones still opens Project Properties, and OK applies an edit.</summary>
    <Fact>
    Public Sub PropertiesOpenForAProjectWithAnUnlistedCulture()
        Dim loProject = Import()
        loProject.CultureName.SetValue(String.Empty)

        Dim loVM As New ProjectSettingsVM(loProject) With {.ProjectName = "Renamed"}
        Assert.True(loVM.Changed)
        loVM.UpdateModel()
        Assert.Equal("Renamed", loProject.ProjectName.GetValue())
    End Sub

    ''' <summary>A coordinate system ticked and saved, then unticked and saved, is no longer one of the project's.</summary>
    <Fact>
    Public Sub UntickedSystemLeavesTheProject()
        Dim loVM As New ProjectSettingsVM(Import())
        loVM.AllCoordinateSystems.Single(Function(item) item.Value.Matches(KnownSpatialReferences.GRS80, False)).Checked = True
        loVM.UpdateModel()

        loVM = New ProjectSettingsVM(mWorkspace.Project)
        loVM.AllCoordinateSystems.Single(Function(item) item.Value.Matches(KnownSpatialReferences.GRS80, False)).Checked = False
        Assert.True(loVM.Changed)
        loVM.UpdateModel()
        Assert.DoesNotContain(mWorkspace.Project.AvailableSRS, Function(item) item.Matches(KnownSpatialReferences.GRS80, False))
    End Sub

End Class
