Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Xunit

Partial Public Class ProjectTests

  ''' <summary>
  ''' temps.csv: six roller cells at 35, 39, 43, 47, 51 and 55 degrees (their CCV the same numbers;
  ''' the IC reader gives its temperatures as eUnit.Temperature, which is Fahrenheit). A data filter
  ''' of 42-52 F on the roller, selected with no operation filter (a new project's state), leaves
  ''' the cells at 43, 47 and 51 to the analysis.
  ''' </summary>
  <Fact>
  Public Sub TemperatureDataFilterPassesOnlyCellsInRange()
    Dim oProject = NewProjectWith("temps.csv")
    Dim oFilters As New FilterLibraryCollection(oProject.FilterLibrary)
    For Each oMachine In oProject.MachineProjects
      oFilters.Add(oMachine.Category, oMachine.FilterLibrary)
    Next
    Dim oFilter As New DataFilter()
    oFilters.AddFilter(oFilter, oProject.MachineProjects)
    Dim oRoller = oProject.MachineProjects(eMachineCategory.Compactor)
    oRoller.FilterLibrary.DataFilters(oFilter.Key).RefreshApplicability(oRoller)
    With oRoller.FilterLibrary.DataFilters(oFilter.Key).ItemAsSingle(eFilterVariable.SurfaceTemperature)
      .MinComparison.SetValue(eComparison.GreaterThanOrEqual)
      .MinValue.SetValue(42.0F, eUnit.Fahrenheit)
      .MaxComparison.SetValue(eComparison.LessThanOrEqual)
      .MaxValue.SetValue(52.0F, eUnit.Fahrenheit)
    End With
    oProject.SelectedFilterGroup.DataFilterKey.SetValue(oFilter.Key)

    With AnalyseCcv(oProject)
      Assert.Equal({3.0F, 43.0F, 51.0F}, {.SampleSize.GetValue(), .Min.GetValue(), .Max.GetValue()})
    End With
  End Sub

  ''' <summary>
  ''' The AASHTO page's first "Add daily filter" in a project with paver data (thermal.log): the
  ''' data-lot group is added, and the paver's copy of its data filter holds the 180 F limit.
  ''' </summary>
  <Fact>
  Public Sub FirstAashtoDailyFilterGivesThePaverItsTemperatureLimit()
    Dim oProject = NewProjectWith("thermal.log")
    Dim oPaver = oProject.MachineProjects(eMachineCategory.Paver)
    Dim oFilters As New FilterLibraryCollection(oProject.FilterLibrary)
    oFilters.Add(oPaver.Category, oPaver.FilterLibrary)
    Dim oTemplate = DirectCast(oProject.FilterLibrary.GroupGenerators.Item("2"), FilterNameTemplateAASHTO)
    Dim sKey = oTemplate.CreateGroups(oProject, oFilters, New AashtoFilterGroupInfo With {.Number = "7", .Lift = "2", .CenterlineOffset = "R"})
    Dim sFilterKey = oProject.FilterLibrary.Groups(sKey).DataFilterKey.GetValue()
    Dim oLimit = oPaver.FilterLibrary.DataFilters(sFilterKey).ItemAsSingle(eFilterVariable.SurfaceTemperature)
    Assert.Equal(180.0F, oLimit.MinValue.GetValue(eUnit.Fahrenheit))
  End Sub

End Class
