Imports System.IO
Imports System.Threading
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Xunit

Partial Public Class AnalysisTests

  ''' <summary>
  ''' A profiler log of four rows of three sensors, heading north, that stands four minutes after its
  ''' second row. The one stop lies at the middle of that row, halfway between its outer sensors, and
  ''' lasts from that row to the next.
  ''' </summary>
  <Fact>
  Public Sub ThermalPaverStopLiesAtTheMiddleOfItsRow()
    Dim sFile = Path.Combine(WorkspaceFixture.Root, "stop.log")
    File.WriteAllText(sFile, "[HEADER]" & vbLf & "NumberOfSensors;3" & vbLf & "SensorDistance;0.25" & vbLf & "SampleRate;100" & vbLf &
      "StartTime;2021-05-14 08:00:00" & vbLf & "Version;5.0" & vbLf & "[DATA]" & vbLf &
      "Time;Distance;Latitude;Longitude;Altitude;Scanner[1];Scanner[2];Scanner[3];" & vbLf &
      "2021-05-14 08:00:01;0;48.10000;11.50000;0;150;150.5;151;" & vbLf &
      "2021-05-14 08:00:02;1.1;48.10001;11.50000;0;150;150.5;151;" & vbLf &
      "2021-05-14 08:04:02;2.2;48.10002;11.50000;0;150;150.5;151;" & vbLf &
      "2021-05-14 08:04:03;3.3;48.10003;11.50000;0;150;150.5;151;" & vbLf)
    Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject())
    Dim oProject = mWorkspace.Project
    Using oManager As New FileSourceManagerDataFile({sFile}, Workspace.TempPath, oProject.Servers)
      Assert.Equal(eFileImportResult.Success, oProject.AddFiles(oManager, Nothing, CancellationToken.None).Single().Result)
    End Using
    Dim oPaver = oProject.MachineProjects(eMachineCategory.Paver)
    oPaver.AnalysisSettings.MinPaverStop.SetValue(2)
    oProject.ProjectAnalysisSettings.UseCurrentSelections.SetValue(True)
    oProject.ProjectAnalysisSettings.SelectedMachines.SetValues({CInt(eMachineCategory.Paver)})

    Assert.Equal(eAnalysisStatus.Success, New ProjectAnalyzer().Analyze(oProject, CancellationToken.None).Status)

    Dim oStop = Assert.Single(Assert.Single(Assert.Single(oPaver.Analyses.Values).OverallResults).ThermalProfile.PaverStops)
    ' Cells 3, 4 and 5 are the second row's sensors, cell 4 its middle one.
    Dim oView = oPaver.ObtainDataView(eCoverageType.PaverCoverage)
    Dim oLocations = oView.GetLocations(oView.GetIndex(DataViewIndex.Filtered), Nothing)
    Dim fRound = Function(d As Double) Math.Round(d, 3)
    Assert.Equal({oLocations.X(4), oLocations.Y(4), oLocations.X(5), oLocations.Y(5)}.Select(fRound),
                 {oStop.X.GetValue(), oStop.Y.GetValue(), oStop.RowStopX.GetValue(), oStop.RowStopY.GetValue()}.Select(fRound))
    Assert.Equal(4, oStop.Duration.GetValue())
  End Sub

End Class
