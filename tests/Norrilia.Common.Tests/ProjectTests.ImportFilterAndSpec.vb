Imports System.IO
Imports System.Threading
Imports LORDATIX.GeoFramework
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Xunit

''' <summary>
''' A new user's jobs on a project: save right after an import, recover unsaved work, reopen with a
''' data filter, a temperature spec on a new paver. grid.csv holds four roller cells with CCV 20, 30,
''' 40 and 50 at 3.5 speed; paver.csv three mat temperatures 150, 148 and 146 C.
''' </summary>
Partial Public Class ProjectTests

  ''' <summary>New Project, then Add Files, as ucHome and AddFilesVM do.</summary>
  Private Function NewProjectWith(asFile As String) As Project
    Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject())
    Dim oProject = mWorkspace.Project
    Using oManager As New FileSourceManagerDataFile({Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", asFile)}, Workspace.TempPath, oProject.Servers)
      Assert.Equal(eFileImportResult.Success, oProject.AddFiles(oManager, Nothing, CancellationToken.None).Single().Result)
    End Using
    Return oProject
  End Function

  ''' <summary>Analyses the roller's CCV as the analysis page does, with the selected filter group.</summary>
  Private Shared Function AnalyseCcv(aoProject As Project) As Statistics
    Dim oRoller = aoProject.MachineProjects(eMachineCategory.Compactor)
    oRoller.AnalysisSettings.Coverages.SetValues({eCoverageType.PlacementDate})
    oRoller.AnalysisSettings.Measurements.SetValues({eDataSource.CCV})
    aoProject.ProjectAnalysisSettings.UseCurrentSelections.SetValue(True)
    aoProject.ProjectAnalysisSettings.SelectedMachines.SetValues({CInt(eMachineCategory.Compactor)})
    Assert.Equal(eAnalysisStatus.Success, New ProjectAnalyzer().Analyze(aoProject, CancellationToken.None).Status)
    Return Assert.Single(Assert.Single(oRoller.Analyses.Values).OverallResults).Statistics
  End Function

  ''' <summary>A location pasted on the spot-test page is stored in the spot tests' coordinate system.</summary>
  Private Shared Sub AssertSpotLocationConverts(aoProject As Project)
    Assert.Equal(eConversionResult.Success, Utils.ConvertLocation(1000.0, 2000.0, aoProject.DisplaySRS.PrimarySRS, aoProject.SpotTests.SpatialReference).Result)
  End Sub

  <Fact>
  Public Sub ProjectSavedRightAfterImportReopensWithItsValues()
    Dim oProject = NewProjectWith("grid.csv")
    AssertSpotLocationConverts(oProject)
    Dim sFile = Path.Combine(mTemp, "lot1.vetaproj")
    Assert.Equal(SaveResult.Success, oProject.Save(sFile))
    mWorkspace.CloseProject()

    Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject(sFile))
    AssertSpotLocationConverts(mWorkspace.Project)
    With AnalyseCcv(mWorkspace.Project)
      Assert.Equal({4.0F, 35.0F, 20.0F, 50.0F}, {.SampleSize.GetValue(), .Mean.GetValue(), .Min.GetValue(), .Max.GetValue()})
    End With
  End Sub

  ''' <summary>The working folder a crash leaves behind is what ucHome's Recover opens.</summary>
  <Fact>
  Public Sub RecoverRestoresFilesImportedWithoutSave()
    NewProjectWith("grid.csv")
    Dim sCrashed = Path.Combine(mTemp, "crashed")
    Dim sRecovery = Workspace.Options.ProjectList.ItemByFile(String.Empty).RecoveryFolder
    For Each sFile In Directory.GetFiles(sRecovery, "*", SearchOption.AllDirectories)
      Dim sTarget = Path.Combine(sCrashed, sFile.Substring(sRecovery.Length + 1))
      Directory.CreateDirectory(Path.GetDirectoryName(sTarget))
      File.Copy(sFile, sTarget)
    Next
    mWorkspace.CloseProject()

    Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject(sCrashed))
    With AnalyseCcv(mWorkspace.Project)
      Assert.Equal({4.0F, 35.0F}, {.SampleSize.GetValue(), .Mean.GetValue()})
    End With
  End Sub

  ''' <summary>A data filter of CCV 30 to 70 and speed up to 10, edited on the filter page, kept through save and reopen.</summary>
  <Fact>
  Public Sub ReopenedProjectKeepsItsDataFilter()
    Dim oProject = NewProjectWith("grid.csv")
    Dim oFilters As New FilterLibraryCollection(oProject.FilterLibrary)
    For Each oMachine In oProject.MachineProjects
      oFilters.Add(oMachine.Category, oMachine.FilterLibrary)
    Next
    Dim oFilter As New DataFilter()
    oFilter.Name.SetValue("CCV 30-70")
    oFilters.AddFilter(oFilter, oProject.MachineProjects)
    Dim oRoller = oProject.MachineProjects(eMachineCategory.Compactor)
    Dim oRollerFilter = oRoller.FilterLibrary.DataFilters(oFilter.Key)
    oRollerFilter.RefreshApplicability(oRoller)
    With oRollerFilter.ItemAsSingle(eFilterVariable.IcmvCCV)
      .MinComparison.SetValue(eComparison.GreaterThanOrEqual)
      .MinValue.SetValue(30.0F)
      .MaxComparison.SetValue(eComparison.LessThanOrEqual)
      .MaxValue.SetValue(70.0F)
    End With
    With oRollerFilter.ItemAsSingle(eFilterVariable.Speed)
      .MaxComparison.SetValue(eComparison.LessThanOrEqual)
      .MaxValue.SetValue(10.0F)
    End With
    oProject.SelectedFilterGroup.DataFilterKey.SetValue(oFilter.Key)
    Dim sFile = Path.Combine(mTemp, "filtered.vetaproj")
    Assert.Equal(SaveResult.Success, oProject.Save(sFile))
    mWorkspace.CloseProject()

    Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject(sFile))
    With AnalyseCcv(mWorkspace.Project)
      Assert.Equal({3.0F, 30.0F}, {.SampleSize.GetValue(), .Min.GetValue()})
    End With
  End Sub

  ''' <summary>A temperature spec of at least 147 C on the paver of a new project: two of three records pass.</summary>
  <Fact>
  Public Sub NewPaverIsAnalysedAgainstItsTemperatureSpec()
    Dim oProject = NewProjectWith("paver.csv")
    Dim oSpec As DataSpecTemperature = Nothing
    Dim oPaver = oProject.MachineProjects(eMachineCategory.PavingThermalProfiler)
    Assert.True(oPaver.AnalysisSettings.Specification.TryGetValue(eDataSource.Temperature, oSpec))
    oSpec.Overall.MinComparison.SetValue(eComparison.GreaterThanOrEqual)
    oSpec.Overall.MinValue.SetValue(147.0F, LORDATIX.Units.eUnit.Celsius)
    oProject.ProjectAnalysisSettings.UseCurrentSelections.SetValue(True)
    oProject.ProjectAnalysisSettings.SelectedMachines.SetValues({CInt(eMachineCategory.PavingThermalProfiler)})

    Assert.Equal(eAnalysisStatus.Success, New ProjectAnalyzer().Analyze(oProject, CancellationToken.None).Status)

    Dim oStatistics = Assert.Single(Assert.Single(oPaver.Analyses.Values).OverallResults).Statistics
    Assert.Equal(200.0F / 3, oStatistics.AcceptancePercentage.GetValue(), 3)
  End Sub

End Class
