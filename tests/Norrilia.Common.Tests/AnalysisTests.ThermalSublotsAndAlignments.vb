Imports System.IO
Imports System.Threading
Imports LORDATIX.GeoFramework
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Xunit

Partial Public Class AnalysisTests

  ''' <summary>
  ''' thermal.log: a profiler log of six rows 1.112 m apart heading north (1 m samples), each with
  ''' three sensors reading 150, 150.5 and 151 degrees C. Analysed with sublots in one operation
  ''' filter, as the analysis setup (sublots, semivariogram) and the temperature spec view
  ''' (differential alerts on) set it. Gives the paver's analysis; oSublot is its one sublot.
  ''' </summary>
  Private Function AnalyseThermal(abSemivariogram As Boolean, ByRef oSpec As DataSpecTemperature, ByRef oSublot As AnalysisResults) As MachineAnalysis
    Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject())
    Dim oProject = mWorkspace.Project
    Using oManager As New FileSourceManagerDataFile({Sample("thermal.log")}, Workspace.TempPath, oProject.Servers)
      Assert.Equal(eFileImportResult.Success, oProject.AddFiles(oManager, Nothing, CancellationToken.None).Single().Result)
    End Using
    Dim oPaver = oProject.MachineProjects(eMachineCategory.Paver)
    Dim oFilter As New OperationFilter
    ProjectFactory.InitializeFilter(oFilter, oProject)
    oFilter.Name.SetValue("Lane 1")
    oFilter.DataFilter.ItemAsInt32(eFilterVariable.DesignName).SelectAll.SetValue(True)
    Dim oFilters As New FilterLibraryCollection(oProject.FilterLibrary)
    For Each oMachine In oProject.MachineProjects
      oFilters.Add(oMachine.Category, oMachine.FilterLibrary)
    Next
    oFilters.AddFilter(oFilter, oProject.MachineProjects)
    oProject.SelectedFilterGroup.OperationFilterKeys.Append(oFilter.Key)
    oPaver.AnalysisSettings.IncludeSublots.SetValue(True)
    oPaver.AnalysisSettings.IncludeSVG.SetValue(abSemivariogram)
    Assert.True(oPaver.AnalysisSettings.Specification.TryGetValue(Of DataSpecTemperature)(eDataSource.ThermalProfileIndex, oSpec))
    oSpec.DifferentialThresholds.IsEnabled.SetValue(True)
    oProject.ProjectAnalysisSettings.UseCurrentSelections.SetValue(True)
    oProject.ProjectAnalysisSettings.SelectedMachines.SetValues({CInt(eMachineCategory.Paver)})

    Assert.Equal(eAnalysisStatus.Success, New ProjectAnalyzer().Analyze(oProject, CancellationToken.None).Status)

    Dim oAnalysis = Assert.Single(oPaver.Analyses.Values)
    Assert.NotNull(Assert.Single(oAnalysis.OverallResults).ThermalProfile)
    Dim oSublots As AnalysisResultsCollection = Nothing
    Assert.True(Assert.Single(oAnalysis.Sublots.Values).TryGetAnalysis(eCoverageType.PaverCoverage, eDataSource.ThermalProfileIndex, oSublots))
    oSublot = Assert.Single(oSublots)
    Return oAnalysis
  End Function

  ''' <summary>
  ''' The sublot's differential, its 98.5th less its 1st percentile, is at most 151 - 150 = 1 degree C
  ''' (the sublot outline follows a centerline drawn through sampled points, so which edge points
  ''' it takes varies): a Low alert. The overall coverage length counts the five 1.112 m steps
  ''' between the rows and one 1 m sample: 6.56 m.
  ''' </summary>
  <Fact>
  Public Sub ThermalSublotGivesDifferential()
    Dim oSpec As DataSpecTemperature = Nothing, oSublot As AnalysisResults = Nothing
    Dim oAnalysis = AnalyseThermal(False, oSpec, oSublot)
    Assert.InRange(oSublot.Differentials.DifferentialValue.GetValue(eUnit.CelsiusDelta), 0.5F, 1.0F)
    Assert.Equal(Norrilia.Languages.Strings.Low, oSpec.DifferentialThresholds.Single(Function(t) t.Key = oSublot.Differentials.CategoryKey.GetValue()).Name.GetValue())
    Assert.Equal(6.56F, oAnalysis.OverallResults.Single().Coverage(String.Empty).Length.GetValue(eUnit.Meter), 2)
  End Sub

  ''' <summary>
  ''' Thermal segregation of the sublot: in degrees F each row reads 302, 302.9 and 303.8, so the
  ''' semivariogram is 0.405 at one sensor step and 1.62 at two: TSV = 1.62 / 0.82 = 2.0. The
  ''' standard deviation (about 0.4 C) against the default 5 C (9 F), and TSV against 25, give
  ''' TSI = 0.77 * (50 * 0.4 / 5 + 50 * 2 / 25), about 6: a Low index.
  ''' </summary>
  <Fact>
  Public Sub ThermalSublotGivesTsi()
    Dim oSpec As DataSpecTemperature = Nothing, oSublot As AnalysisResults = Nothing
    AnalyseThermal(True, oSpec, oSublot)
    With oSublot.TransverseSemivariogram
      Assert.Equal(2.0F, .Tsvi.GetValue(), 1)
      Assert.InRange(.Tsi.GetValue(), 4.0F, 8.0F)
      Assert.Equal(Norrilia.Languages.Strings.Low, oSpec.Semivariogram.TsiSpecification.Single(Function(t) t.Key = .TsiCategoryKey.GetValue()).Name.GetValue())
    End With
  End Sub

  ''' <summary>
  ''' thermal.log cut to its first two rows and one sensor, and an operation filter whose area
  ''' holds only the first row's point: that one point's coverage is one 1 m sample long, although
  ''' a new project shows the distance column in feet.
  ''' </summary>
  <Fact>
  Public Sub OnePointCoverageIsOneSampleLong()
    Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject())
    Dim oProject = mWorkspace.Project
    Dim sFile = Path.Combine(Workspace.TempPath, "one.log")
    File.WriteAllLines(sFile, File.ReadAllLines(Sample("thermal.log")).Take(10).Select(Function(s) s.Replace("NumberOfSensors;3", "NumberOfSensors;1").Replace(";150.5;151;", ";").Replace(";Scanner[2];Scanner[3];", ";")))
    Using oManager As New FileSourceManagerDataFile({sFile}, Workspace.TempPath, oProject.Servers)
      Assert.Equal(eFileImportResult.Success, oProject.AddFiles(oManager, Nothing, CancellationToken.None).Single().Result)
    End Using
    Dim oFilter = AddLane(oProject)
    Dim oArea = oFilter.LocationFilters.Inclusion()
    oArea.Source.SetValue(eLocationFilterSource.Custom)
    For Each aCorner In {({-1, -1}), ({1, -1}), ({1, 1}), ({-1, 1})}
      oArea.AddLocation(11.5 + aCorner(0) * 0.00001, 48.1 + aCorner(1) * 0.000005, KnownSpatialReferences.GRS80)
    Next
    oProject.ProjectAnalysisSettings.UseCurrentSelections.SetValue(True)
    oProject.ProjectAnalysisSettings.SelectedMachines.SetValues({CInt(eMachineCategory.Paver)})

    Assert.Equal(eAnalysisStatus.Success, New ProjectAnalyzer().Analyze(oProject, CancellationToken.None).Status)

    Dim oResults = Assert.Single(oProject.MachineProjects(eMachineCategory.Paver).Analyses.Values).OverallResults
    Assert.Equal(1.0F, oResults.Single(Function(r) r.Coverage.Count > 0).Coverage(oFilter.Key).Length.GetValue(eUnit.Meter), 3)
  End Sub

  ''' <summary>road.xml: one line from (500000, 5400000) 100 m north, stations from 0. Station 40 lies at (500000, 5400040).</summary>
  <Fact>
  Public Sub AlignmentStationGivesCoordinates()
    Using oManager As New FileSourceManagerAlignment({Sample("road.xml")})
      oManager.DetermineFileTypes()
      Dim oResult As New AlignmentImportResult
      DirectCast(oManager.CreateReader(0), AlignmentReaderBase).ImportData(oManager, 0, New AlignmentImportParameters With {.SpatialReference = KnownSpatialReferences.UTMZones.First(), .DistanceUnit = eUnit.Meter}, oResult, CancellationToken.None)
      Dim oAlignment = Assert.Single(oResult.Alignment.Alignments)
      Dim oPoint = oAlignment.FindCoordinates(oAlignment.StationRegions.First(), 40.0)
      Assert.Equal({500000.0, 5400040.0}, {Math.Round(oPoint.X, 3), Math.Round(oPoint.Y, 3)})
    End Using
  End Sub

End Class
