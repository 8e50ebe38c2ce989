Imports System.Threading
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
  ''' A calibration set to Exponential (as a filter library may hold it), A = 2 and B = 0.05, on
  ''' grid.csv's CCV 20, 30, 40 and 50 gives 2 * e^(0.05 * CCV): 5.44, 8.96, 14.78 and 24.36.
  ''' </summary>
  <Fact>
  Public Sub ExponentialCalibrationGivesTheExponentialOfItsChannel()
    Dim oProject = NewProjectWith("grid.csv")
    Dim oView = oProject.MachineProjects(eMachineCategory.Compactor).ObtainDataView(eCoverageType.AllPasses)
    Dim oCalibration As New FunctionFilter()
    oCalibration.Variable.SetValue(eFilterVariable.IcmvCCV)
    oCalibration.SelectedFunctionType.SetValue(FunctionType.Exponential)
    oCalibration.ExponentialA.SetValue(2.0F)
    oCalibration.ExponentialB.SetValue(0.05F)
    ' Calculate is Friend; MachineDataView calls it for the air voids of a dielectric profiler.
    Dim aResult = DirectCast(GetType(FunctionFilter).GetMethod("Calculate", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
      Invoke(oCalibration, {oView, New LORDATIX.Collections.FixedList(Of Integer)({0, 1, 2, 3}, True)}), Single())
    Assert.Equal({5.44F, 8.96F, 14.78F, 24.36F}, aResult.Select(Function(f) CSng(Math.Round(f, 2))))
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

  ''' <summary>
  ''' An AASHTO daily group renamed from 1 May to 2 May: the paver's copy of its operation filter
  ''' keeps one time filter, for 2 May.
  ''' </summary>
  <Fact>
  Public Sub RenamedAashtoDailyFilterSelectsOnlyTheNewDate()
    Dim oProject = NewProjectWith("thermal.log")
    Dim oPaver = oProject.MachineProjects(eMachineCategory.Paver)
    Dim oFilters As New FilterLibraryCollection(oProject.FilterLibrary)
    oFilters.Add(oPaver.Category, oPaver.FilterLibrary)
    Dim oTemplate = DirectCast(oProject.FilterLibrary.GroupGenerators.Item("2"), FilterNameTemplateAASHTO)
    Dim oInfo As New AashtoFilterGroupInfo With {.Number = "7", .Lift = "2", .CenterlineOffset = "R", .SelectedDate = #5/1/2024#}
    Dim sKey = oTemplate.CreateGroups(oProject, oFilters, oInfo)
    Dim sOldName = oInfo.CreateName()
    oInfo.SelectedDate = #5/2/2024#
    Assert.Equal(sKey, oTemplate.CreateGroups(oProject, oFilters, sOldName, oInfo))
    Dim sFilterKey = oProject.FilterLibrary.Groups(sKey).OperationFilterKeys(0)
    Dim oPaverFilter = oPaver.FilterLibrary.OperationFilters.Single(Function(f) f.Key = sFilterKey)
    Assert.Equal(#5/2/2024#, Assert.Single(oPaverFilter.TimeFilters).SpecificValue.GetValue())
  End Sub

  ''' <summary>
  ''' paver-stop.csv: rows 0, 5.56, 11.1, 16.7 and 22.2 m along at 150, 149, 148, 147 and 146 degrees,
  ''' the paver standing 4.5 minutes at 11.1 m. "Remove paver stops" leaves out 2 m before to 8 m
  ''' after the stop (148 and 147); a 5-20 m distance filter in the data filter keeps 149, 148 and 147.
  ''' </summary>
  <Theory>
  <InlineData(False, 3.0F, 146.0F, 150.0F)>
  <InlineData(True, 3.0F, 147.0F, 149.0F)>
  Public Sub PaverDistanceRangeIsLeftOutOrKept(abDataFilter As Boolean, afCount As Single, afMin As Single, afMax As Single)
    Dim oProject = NewProjectWith("paver-stop.csv")
    Dim oPaver = oProject.MachineProjects(eMachineCategory.Paver)
    oPaver.AnalysisSettings.MinPaverStop.SetValue(2)
    oPaver.AnalysisSettings.RemovePaverStops.SetValue(Not abDataFilter)
    If abDataFilter Then
      Dim oFilters As New FilterLibraryCollection(oProject.FilterLibrary)
      oFilters.Add(oPaver.Category, oPaver.FilterLibrary)
      Dim oFilter As New DataFilter()
      oFilters.AddFilter(oFilter, oProject.MachineProjects)
      ' A Distance item, as FilterCollection reads it from a filter library.
      Dim oDistance As New DistanceFilter()
      oDistance.MinValue.SetValue(5.0F)
      oDistance.MaxValue.SetValue(20.0F)
      oDistance.UseMinValue.SetValue(True)
      oDistance.UseMaxValue.SetValue(True)
      oPaver.FilterLibrary.DataFilters(oFilter.Key).Add(oDistance)
      oPaver.FilterLibrary.DataFilters(oFilter.Key).RefreshApplicability(oPaver)
      oProject.SelectedFilterGroup.DataFilterKey.SetValue(oFilter.Key)
    End If
    oProject.ProjectAnalysisSettings.UseCurrentSelections.SetValue(True)
    oProject.ProjectAnalysisSettings.SelectedMachines.SetValues({CInt(eMachineCategory.Paver)})

    Assert.Equal(eAnalysisStatus.Success, New ProjectAnalyzer().Analyze(oProject, CancellationToken.None).Status)

    With Assert.Single(Assert.Single(oPaver.Analyses.Values).OverallResults).Statistics
      Assert.Equal({afCount, afMin, afMax}, {.SampleSize.GetValue(), .Min.GetValue(), .Max.GetValue()})
    End With
  End Sub

End Class
