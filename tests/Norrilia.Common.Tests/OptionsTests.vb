Imports Norrilia.Common
Imports Norrilia.Readers
Imports Xunit

<Collection("Workspace")>
Public Class OptionsTests

  Public Sub New(aoFixture As WorkspaceFixture)
  End Sub

  ''' <summary>Options.xml and "Filter Defaults.xml" give back what was saved, recent projects included.</summary>
  <Fact>
  Public Sub SavedOptionsFilterDefaultsAndRecentProjectsAreReadBack()
    Dim oOptions = Workspace.Options
    Dim oDefaults = oOptions.SelectedFilterDefaults
    oDefaults.Name.SetValue("Night shift")
    oOptions.UserName = "Inspector 4"
    oOptions.ProjectList.Add(New RecentProject With {.OriginalPath = "/data/bridge.vetaproj", .RecoveryFolder = "/tmp/bridge"})
    oOptions.Save()

    Dim oRead As Options = Nothing
    Options.LoadOptions(oRead)
    Assert.Equal("Inspector 4", oRead.UserName)
    Assert.Equal(oOptions.UseMetric, oRead.UseMetric)
    Assert.Equal("/tmp/bridge", oRead.ProjectList.ItemByFile("/data/bridge.vetaproj").RecoveryFolder)
    Dim oReadDefaults = Assert.Single(oRead.FilterDefaults.Values)
    Assert.Equal("Night shift", oReadDefaults.Name.GetValue())
    Assert.Equal(oDefaults.Filters.Keys.OrderBy(Function(k) k), oReadDefaults.Filters.Keys.OrderBy(Function(k) k))
    Assert.Equal(oDefaults.Filters(eMachineCategory.Compactor).Count, oReadDefaults.Filters(eMachineCategory.Compactor).Count)
  End Sub

End Class
