Imports System.IO
Imports System.Threading
Imports LORDATIX.GeoFramework
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Xunit

<Collection("Workspace")>
Public Class AnalysisTests
  Implements IDisposable

  Private ReadOnly mWorkspace As Workspace

  Public Sub New(aoFixture As WorkspaceFixture)
    mWorkspace = aoFixture.Workspace
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    mWorkspace.CloseProject()
  End Sub

  Private Shared Function Sample(asName As String) As String
    Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", asName)
  End Function

  ''' <summary>
  ''' grid.csv holds four all-pass cells of one roller with CCV 20, 30, 40 and 50: the analysis of
  ''' its placement-date coverage gives their statistics and a histogram of four equal bins.
  ''' </summary>
  <Fact>
  Public Sub CompactorAnalysisGivesStatisticsAndHistogramOfItsCells()
    Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject())
    Dim oProject = mWorkspace.Project
    Using oManager As New FileSourceManagerDataFile({Sample("grid.csv")}, Workspace.TempPath, oProject.Servers)
      Assert.Equal(eFileImportResult.Success, oProject.AddFiles(oManager, Nothing, CancellationToken.None).Single().Result)
    End Using
    Dim oRoller = oProject.MachineProjects(eMachineCategory.Compactor)
    ' As the analysis setup does: the measurements offered are those with a spec.
    oRoller.AnalysisSettings.Coverages.SetValues({eCoverageType.PlacementDate})
    oRoller.AnalysisSettings.Measurements.SetValues({eDataSource.CCV})
    oProject.ProjectAnalysisSettings.UseCurrentSelections.SetValue(True)
    oProject.ProjectAnalysisSettings.SelectedMachines.SetValues({CInt(eMachineCategory.Compactor)})

    Assert.Equal(eAnalysisStatus.Success, New ProjectAnalyzer().Analyze(oProject, CancellationToken.None).Status)

    Dim oResults = Assert.Single(Assert.Single(oRoller.Analyses.Values).OverallResults)
    Assert.Equal(eDataSource.CCV, oResults.Measurement)
    With oResults.Statistics
      Assert.Equal(4.0F, .SampleSize.GetValue())
      Assert.Equal(35.0F, .Mean.GetValue(), 3)
      Assert.Equal(20.0F, .Min.GetValue())
      Assert.Equal(50.0F, .Max.GetValue())
      Assert.Equal(CSng(Math.Sqrt(500.0 / 3)), .StandardDeviation.GetValue(), 3)
    End With
    Assert.Equal({25.0F, 25.0F, 25.0F, 25.0F}, oResults.Histograms.Statistic.GetValues())
    Assert.Equal(100.0F, oResults.Histograms.Cumulative.GetValues().Last(), 3)
  End Sub

  ''' <summary>
  ''' roller.csvr is a raw trace of three samples 0.2 m apart heading north (EVIB 80, 82, 84). With a
  ''' 0.6 m drum it is gridded on import into 0.3048 m cells: two columns of five cells, each passed
  ''' once, four of them first reached by the sample with EVIB 80 and one by the sample with 84.
  ''' Its final coverage and placement-date views give the same ten cells.
  ''' </summary>
  <Fact>
  Public Sub RawRollerTraceIsGriddedIntoPassesAndAnalysed()
    Dim oProject = ImportRawRoller("roller.csvr")
    Dim oRoller = oProject.MachineProjects(eMachineCategory.Compactor)
    Assert.Equal(10, oRoller.ProcessedFiles.Single(Function(f) f.CoverageType.GetValue = eCoverageType.AllPasses).Timestamp.Length)
    oRoller.AnalysisSettings.Coverages.SetValues({eCoverageType.FullCoverage, eCoverageType.PlacementDate})
    oRoller.AnalysisSettings.Measurements.SetValues({eDataSource.AllPassesPassCount, eDataSource.BomagIcmv})
    oProject.ProjectAnalysisSettings.UseCurrentSelections.SetValue(True)
    oProject.ProjectAnalysisSettings.SelectedMachines.SetValues({CInt(eMachineCategory.Compactor)})

    Assert.Equal(eAnalysisStatus.Success, New ProjectAnalyzer().Analyze(oProject, CancellationToken.None).Status)

    Dim oResults = Assert.Single(oRoller.Analyses.Values).OverallResults
    For Each iCoverage In {eCoverageType.FullCoverage, eCoverageType.PlacementDate}
      Dim oPasses = oResults.Single(Function(r) r.CoverageType = iCoverage AndAlso r.Measurement = eDataSource.Pass).Statistics
      Assert.Equal({10.0F, 1.0F, 1.0F}, {oPasses.SampleSize.GetValue(), oPasses.Min.GetValue(), oPasses.Max.GetValue()})
      Dim oEvib = oResults.Single(Function(r) r.CoverageType = iCoverage AndAlso r.Measurement = eDataSource.BomagIcmv).Statistics
      Assert.Equal(80.8F, oEvib.Mean.GetValue(), 3)
    Next
  End Sub

  Private Function ImportRawRoller(asFile As String) As Project
    Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject())
    Dim oProject = mWorkspace.Project
    Using oManager As New FileSourceManagerDataFile({Sample(asFile)}, Workspace.TempPath, oProject.Servers)
      oManager.DetermineFileTypes()
      Dim oInit = DirectCast(oManager.CreateReader(0), DataFileReaderBase).CreateImportSettings(oManager, oManager.FileSources(0))
      oInit.DrumWidth.SetValue(0.6F, LORDATIX.Units.eUnit.Meter)
      Assert.Equal(eFileImportResult.Success, oProject.AddFiles(oManager, oInit, CancellationToken.None).Single().Result)
    End Using
    Return oProject
  End Function

  ''' <summary>
  ''' Coverage runs for an operation filter whose inclusion area has a source. roller3.csvr holds
  ''' three runs of the roller.csvr trace, a minute apart: A as there, B one cell (0.3048 m) east,
  ''' C as B but two cells north. The 0.3048 m cells are centred at E 512345.4828 + i * 0.3048, N
  ''' 5400000.0204 + k * 0.3048; A covers columns 0-1 and rows 0-4, B columns 1-2 and rows 0-4, C
  ''' columns 1-2 and rows 2-6. An area drawn from the lower left corner of cell (0, 0), four cell
  ''' widths by three cell rows (12 cells, 1.1148 m2), holds: column 0 passed once (A, 3 cells),
  ''' column 1 twice in rows 0-1 (A, B) and three times in row 2 (A, B, C), column 2 once in rows
  ''' 0-1 (B) and twice in row 2 (B, C), column 3 not at all. So 1 cell (0.0929 m2, 8.33 %) has 3
  ''' passes, 3 cells (0.2787 m2, 25 %) 2, 5 cells (0.4645 m2, 41.67 %) 1, and 3 cells (25 %) are
  ''' left: 0.8361 m2 or 75 % covered. A new project shows US units, so the areas read 12, 9, 1, 3, 5 and 3 ft2
  ''' (one 0.3048 m cell is one square foot). The pass legend (levels 8 down to 1) gives the bins 8+, 7,
  ''' 6 ... 2 and 1, then the slot of the uncovered area.
  ''' </summary>
  <Fact>
  Public Sub LocationFilterGivesPassCountCoverage()
    Dim oProject = ImportRawRoller("roller3.csvr")
    Dim oRoller = oProject.MachineProjects(eMachineCategory.Compactor)
    ' As FiltersVM adds an operation filter, ticks it in the selected group and its area is drawn.
    Dim oFilter As New OperationFilter
    ProjectFactory.InitializeFilter(oFilter, oProject)
    oFilter.Name.SetValue("Lane 1")
    oFilter.DataFilter.ItemAsInt32(eFilterVariable.DesignName).SelectAll.SetValue(True) ' its design list ticked "All"
    Dim oFilters As New FilterLibraryCollection(oProject.FilterLibrary)
    For Each oMachine In oProject.MachineProjects
      oFilters.Add(oMachine.Category, oMachine.FilterLibrary)
    Next
    oFilters.AddFilter(oFilter, oProject.MachineProjects)
    oProject.SelectedFilterGroup.OperationFilterKeys.Append(oFilter.Key)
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

    Dim oCoverage = Assert.Single(Assert.Single(oRoller.Analyses.Values).OverallResults, Function(r) r.Coverage.Count > 0).Coverage
    Assert.Equal({oFilter.Key, String.Empty}.OrderBy(Function(k) k), oCoverage.Keys.OrderBy(Function(k) k))
    For Each oResults In oCoverage.Values
      Assert.Equal(12.0F, oResults.SelectionArea.GetValue(), 2)
      Assert.Equal(9.0F, oResults.SelectionAreaCovered.GetValue(), 2)
      Assert.Equal(75.0F, oResults.SelectionPercentCovered.GetValue(), 2)
      Assert.Equal({8, 7, 6, 5, 4, 3, 2, 1, 0}, oResults.BinLowerPassCount.GetValues())
      Assert.Equal({0, 0, 0, 0, 0, 1.0F, 3.0F, 5.0F, 3.0F}, oResults.BinCompactionArea.GetValues().Select(Function(f) CSng(Math.Round(f, 2))))
      Assert.Equal({0, 0, 0, 0, 0, 8.33F, 25.0F, 41.67F, 25.0F}, oResults.BinPercentage.GetValues().Select(Function(f) CSng(Math.Round(f, 2))))
    Next
  End Sub

  ''' <summary>
  ''' paver.csv: three mat temperatures 150, 148, 146 along one line. The thermal profiler's default
  ''' measurements give their statistics, a coverage and the paver-stop profile.
  ''' </summary>
  <Fact>
  Public Sub PaverAnalysisGivesTemperatureStatistics()
    Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject())
    Dim oProject = mWorkspace.Project
    Using oManager As New FileSourceManagerDataFile({Sample("paver.csv")}, Workspace.TempPath, oProject.Servers)
      Assert.Equal(eFileImportResult.Success, oProject.AddFiles(oManager, Nothing, CancellationToken.None).Single().Result)
    End Using
    Dim oPaver = oProject.MachineProjects(eMachineCategory.Paver)
    oProject.ProjectAnalysisSettings.UseCurrentSelections.SetValue(True)
    oProject.ProjectAnalysisSettings.SelectedMachines.SetValues({CInt(eMachineCategory.Paver)})

    Assert.Equal(eAnalysisStatus.Success, New ProjectAnalyzer().Analyze(oProject, CancellationToken.None).Status)

    Dim oResults = Assert.Single(Assert.Single(oPaver.Analyses.Values).OverallResults)
    Assert.Equal(eDataSource.ThermalProfileIndex, oResults.Measurement)
    With oResults.Statistics
      Assert.Equal({3.0F, 148.0F, 146.0F, 150.0F}, {.SampleSize.GetValue(), .Mean.GetValue(), .Min.GetValue(), .Max.GetValue()})
    End With
    Assert.Single(oResults.Coverage)
    Assert.NotNull(oResults.ThermalProfile)
  End Sub

  ''' <summary>LandXML gives its line; a .pln file its construction area polyline.</summary>
  <Theory>
  <InlineData("road.xml", 100.0)>
  <InlineData("road.pln", 30.0)>
  Public Sub AlignmentIsImported(asFile As String, afLength As Double)
    Using oManager As New FileSourceManagerAlignment({Sample(asFile)})
      oManager.DetermineFileTypes()
      Dim oReader = Assert.IsAssignableFrom(Of AlignmentReaderBase)(oManager.CreateReader(0))
      ' A .pln file has no headers to parse; both get the coordinate system the user would pick.
      Dim oParameters As New AlignmentImportParameters With {.SpatialReference = KnownSpatialReferences.UTMZones.First(), .DistanceUnit = LORDATIX.Units.eUnit.Meter}
      Dim oResult As New AlignmentImportResult
      oReader.ImportData(oManager, 0, oParameters, oResult, CancellationToken.None)
      Assert.Equal(eFileImportResult.Success, oResult.Result)
      Dim oAlignment = Assert.Single(oResult.Alignment.Alignments)
      Dim oLine = Assert.Single(oAlignment.GeometryCollection.Values)
      Dim aX = oLine.ActualEastings.GetValues(LORDATIX.Units.eUnit.Meter), aY = oLine.ActualNorthings.GetValues(LORDATIX.Units.eUnit.Meter)
      Assert.Equal(afLength, Enumerable.Range(1, aX.Length - 1).Sum(Function(i) Math.Sqrt((aX(i) - aX(i - 1)) ^ 2 + (aY(i) - aY(i - 1)) ^ 2)), 3)
    End Using
  End Sub

End Class
