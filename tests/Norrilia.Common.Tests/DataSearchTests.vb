Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Xunit

''' <summary>
''' The map's data search (DataSearchVM.Search_Execute, whose view-model holds WPF types that Mono
''' lacks, so its steps are taken here) on grid.csv: four roller cells about 1.1 m apart, CCV 20 to 50.
''' </summary>
Partial Public Class ProjectTests

  ''' <summary>The roller's view under the group, narrowed by the search's widest circle (5 m) around the first cell.</summary>
  Private Shared Function SearchView(aoProject As Project, aiCoverage As eCoverageType, aoGroup As CombinedFilterGroup) As MachineDataView
    Dim oSRS = aoProject.DisplaySRS.PrimarySRS
    Dim oRoller = aoProject.MachineProjects(eMachineCategory.Compactor)
    Dim oAll = oRoller.ObtainDataView(eCoverageType.AllPasses)
    Dim oFirst = oAll.GetLocations(oAll.GetIndex(DataViewIndex.All), oSRS)
    Dim oCircle As New CircleFilter(oSRS)
    oCircle.IsApplicable.SetValue(True)
    oCircle.IsSelected.SetValue(True)
    oCircle.CenterEasting.SetValue(oFirst.X(0))
    oCircle.CenterNorthing.SetValue(oFirst.Y(0))
    oCircle.Radius.SetValue(5.0F, eUnit.U_METER)
    Dim oCopy = aoGroup.DeepCopy
    oCopy.DataFilter.Add(oCircle)
    Return New MachineDataView(oRoller.ObtainDataView(aiCoverage, aoGroup, False, True), oCopy, True)
  End Function

  ''' <summary>The roller is searched in its two views, each finding the four cells, and its passes give the heat-loss curve.</summary>
  <Fact>
  Public Sub MapSearchOfARollerReturnsItsCells()
    Dim oProject = NewProjectWith("grid.csv")
    Dim oRoller = Assert.Single(oProject.MachineProjects)
    Assert.Equal(eMachineCategory.C_MDP, oRoller.Category)
    Dim oHeatLoss As New Dictionary(Of eMachineCategory, HeatLossCurveData)
    For Each iCoverage In {eCoverageType.C_PASSANDCOUNT, eCoverageType.C_MDP}
      Using oView = SearchView(oProject, iCoverage, New CombinedFilterGroup)
        Assert.Equal(4, oView.DataLength)
        If iCoverage = eCoverageType.C_PASSANDCOUNT Then oHeatLoss.Add(oRoller.Category, New HeatLossCurveData(oView))
      End Using
    Next
    Assert.True(HeatLossCurve.Create(oHeatLoss, oProject.CurrentUnits.Units(eDataSource.C_GPS), True, False).ActualElapsedTime.Length > 0)
  End Sub

  ''' <summary>Lift 1, made on the filter group manager with a CCV of at least 30, is selected: the filtered search finds three cells.</summary>
  <Fact>
  Public Sub FilteredSearchFindsOnlyTheSelectedGroupsCells()
    Dim oProject = NewProjectWith("grid.csv")
    Dim oFilters As New FilterLibraryCollection(oProject.FilterLibrary)
    Dim oRoller = Assert.Single(oProject.MachineProjects)
    oFilters.Add(oRoller.Category, oRoller.FilterLibrary)
    Dim oFilter As New DataFilter()
    oFilters.AddFilter(oFilter, oProject.MachineProjects)
    oRoller.FilterLibrary.DataFilters(oFilter.Key).RefreshApplicability(oRoller)
    With oRoller.FilterLibrary.DataFilters(oFilter.Key).ItemAsSingle(eFilterVariable.IcmvCCV)
      .MinComparison.SetValue(eComparison.GreaterThanOrEqual)
      .MinValue.SetValue(30.0F)
    End With
    Dim sGroup = New CustomLibraryGenerator().CreateGroups(oProject.FilterLibrary.Groups, New FilterGroupCustomName("Lift 1", ""))
    oProject.FilterLibrary.Groups(sGroup).DataFilterKey.SetValue(oFilter.Key)
    oProject.SelectedFilterGroupKey.SetValue(sGroup)

    Dim oGroup = oProject.FilterLibrary.CreateCombinedGroup(oRoller, oProject.ProcessedFilterGroup)
    oGroup.ApplyOverride(oProject.ProcessedOverrideFilter)
    Using oView = SearchView(oProject, eCoverageType.C_PASSANDCOUNT, oGroup)
      Assert.Equal(3, oView.DataLength)
    End Using
  End Sub

End Class
