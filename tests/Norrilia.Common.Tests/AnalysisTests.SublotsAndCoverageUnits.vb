Imports System.Threading
Imports LORDATIX.GeoFramework
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Xunit

Partial Public Class AnalysisTests

  ''' <summary>An operation filter "Lane 1", added and ticked in the selected group as FiltersVM does.</summary>
  Private Shared Function AddLane(aoProject As Project) As OperationFilter
    Dim oFilter As New OperationFilter
    ProjectFactory.InitializeFilter(oFilter, aoProject)
    oFilter.Name.SetValue("Lane 1")
    oFilter.DataFilter.ItemAsInt32(eFilterVariable.DesignName).SelectAll.SetValue(True)
    Dim oFilters As New FilterLibraryCollection(aoProject.FilterLibrary)
    For Each oMachine In aoProject.MachineProjects
      oFilters.Add(oMachine.Category, oMachine.FilterLibrary)
    Next
    oFilters.AddFilter(oFilter, aoProject.MachineProjects)
    aoProject.SelectedFilterGroup.OperationFilterKeys.Append(oFilter.Key)
    Return oFilter
  End Function

  ''' <summary>
  ''' roller3.csvr analysed with sublots in one operation filter, as the analysis setup (sublots on)
  ''' leaves a new compactor: its default sublot length cuts the data into a sublot, whose EVIB
  ''' statistics are kept.
  ''' </summary>
  <Fact>
  Public Sub CompactorSublotsAreCutAtTheDefaultLength()
    Dim oProject = ImportRawRoller("roller3.csvr")
    Dim oRoller = oProject.MachineProjects(eMachineCategory.Compactor)
    AddLane(oProject)
    oRoller.AnalysisSettings.IncludeSublots.SetValue(True)
    oRoller.AnalysisSettings.Coverages.SetValues({eCoverageType.FullCoverage})
    oRoller.AnalysisSettings.Measurements.SetValues({eDataSource.BomagIcmv})
    oProject.ProjectAnalysisSettings.UseCurrentSelections.SetValue(True)
    oProject.ProjectAnalysisSettings.SelectedMachines.SetValues({CInt(eMachineCategory.Compactor)})

    Assert.Equal(eAnalysisStatus.Success, New ProjectAnalyzer().Analyze(oProject, CancellationToken.None).Status)

    Dim oSublots = Assert.Single(Assert.Single(oRoller.Analyses.Values).Sublots.Values)
    Assert.NotEmpty(oSublots.Definitions)
    Assert.NotEmpty(Assert.Single(oSublots.Analyses.Values))
  End Sub

  ''' <summary>
  ''' roller3.csvr with the 12-cell area of LocationFilterGivesPassCountCoverage: after the analysis
  ''' the user switches the project to metric units (ProjectSettingsVM). The areas change unit, the
  ''' bin percentages (8.33 % with 3 passes, 25 % with 2, 41.67 % with 1, 25 % uncovered) stay.
  ''' </summary>
  <Fact>
  Public Sub CoveragePercentagesStayWhenUnitsChange()
    Dim oProject = ImportRawRoller("roller3.csvr")
    Dim oRoller = oProject.MachineProjects(eMachineCategory.Compactor)
    Dim oFilter = AddLane(oProject)
    Dim oArea = oFilter.LocationFilters.Inclusion()
    oArea.Source.SetValue(eLocationFilterSource.Custom)
    Dim oUtm = KnownSpatialReferences.FromUTMZoneID(32, eHemisphere.North)
    For Each aCorner In {({0, 0}), ({4, 0}), ({4, 3}), ({0, 3})}
      oArea.AddLocation(512345.3304 + aCorner(0) * 0.3048, 5399999.868 + aCorner(1) * 0.3048, oUtm)
    Next
    oRoller.AnalysisSettings.Coverages.SetValues({eCoverageType.FullCoverage})
    oRoller.AnalysisSettings.Measurements.SetValues({eDataSource.AllPassesPassCount})
    oProject.ProjectAnalysisSettings.UseCurrentSelections.SetValue(True)
    oProject.ProjectAnalysisSettings.SelectedMachines.SetValues({CInt(eMachineCategory.Compactor)})
    Assert.Equal(eAnalysisStatus.Success, New ProjectAnalyzer().Analyze(oProject, CancellationToken.None).Status)

    oProject.SetUnitSystem(True, LORDATIX.Units.eUnit.Meter)

    Dim oCoverage = Assert.Single(Assert.Single(oRoller.Analyses.Values).OverallResults, Function(r) r.Coverage.Count > 0).Coverage
    For Each oResults In oCoverage.Values
      Assert.Equal(1.1148F, oResults.SelectionArea.GetValue(), 3)
      Assert.Equal({0, 0, 0, 0, 0, 8.33F, 25.0F, 41.67F, 25.0F}, oResults.BinPercentage.GetValues().Select(Function(f) CSng(Math.Round(f, 2))))
    Next
  End Sub

End Class
