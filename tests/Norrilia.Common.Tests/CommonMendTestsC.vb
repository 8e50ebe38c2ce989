Imports System.Threading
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

End Class
