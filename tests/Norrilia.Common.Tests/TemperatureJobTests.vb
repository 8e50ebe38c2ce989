Imports System.IO
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Xunit

Partial Public Class AnalysisTests

  ''' <summary>
  ''' thermal.log analysed, then the project set to metric: its 18 readings (150, 150.5 and 151
  ''' degrees C on each row) spread by about 0.42 degrees C, a difference, converted without the offset.
  ''' </summary>
  <Fact>
  Public Sub MetricTemperatureDeviationIsInDegreesCelsius()
    Dim oSpec As DataSpecTemperature = Nothing, oSublot As AnalysisResults = Nothing
    Dim oAnalysis = AnalyseThermal(False, oSpec, oSublot)
    mWorkspace.Project.SetUnitSystem(True, eUnit.Meter)
    Assert.InRange(oAnalysis.OverallResults.Single().Statistics.StandardDeviation.GetValue(), 0.4F, 0.43F)
  End Sub

End Class

Partial Public Class ProjectTests

  ''' <summary>
  ''' thermal.log without its Version line is a version-4 text log, which holds no speeds: its rows,
  ''' 1.112 m and one second apart, get the speed derived from their positions and times.
  ''' </summary>
  <Fact>
  Public Sub TextLogSpeedIsDerivedFromItsPositions()
    Dim sFile = Path.Combine(mTemp, "v4.log")
    File.WriteAllLines(sFile, File.ReadAllLines(Sample("thermal.log")).Where(Function(s) Not s.StartsWith("Version;")))
    AddFile(sFile, Nothing)
    Dim oFile = mWorkspace.Project.MachineProjects(eMachineCategory.PavingThermalProfiler).ProcessedFiles.Single()
    Assert.All(oFile.DataSourceAsSingle(eDataSource.Speed).GetValues(eUnit.MetersPerSecond), Sub(f) Assert.Equal(1.11F, f, 2))
  End Sub

End Class
