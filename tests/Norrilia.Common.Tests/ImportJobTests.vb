Imports System.IO
Imports System.IO.Compression
Imports System.Threading
Imports LORDATIX.GeoFramework
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Readers
Imports TaggedDataStorage
Imports Xunit

''' <summary>New files added to a new project through Project.AddFiles, as the import and download views do.</summary>
Partial Public Class ProjectTests

  Private Function AddFile(asPath As String, aoInit As FileInitialization) As FileImportResult
    Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject())
    Using oManager As New FileSourceManagerDataFile({asPath}, Workspace.TempPath, mWorkspace.Project.Servers)
      Dim oResult = mWorkspace.Project.AddFiles(oManager, aoInit, CancellationToken.None).Single()
      Assert.True(oResult.Result = eFileImportResult.Success, oResult.Result.ToString() & " " & oResult.ErrorDetails & oResult.Exception?.Message)
      Return oResult
    End Using
  End Function

  ''' <summary>
  ''' "Automatically detect" leaves PrimarySRS Nothing (TccServerVM, McaServerVM): a roller's .tds
  ''' in degrees is read in the UTM zone detected from it, and its speed is derived from its
  ''' positions: 1.2 m a second is 4.32 km/h.
  ''' </summary>
  <Fact>
  Public Sub AutomaticallyDetectedSystemImportsTheFile()
    Dim sFile = Path.Combine(mTemp, "roller.tds")
    Using oWriter As New Writer(sFile)
      oWriter.WriteFileHeaders()
      oWriter.WriteHeaderString("[data-headers]")
      oWriter.WriteDataBlockForLog("timestamp", 10S, UnitID.None, TdsDataTypeID.TdsTimestamp)
      oWriter.WriteDataBlockForLog("latitude", 11S, UnitID.Degree, TdsDataTypeID.TdsDouble)
      oWriter.WriteDataBlockForLog("longitude", 12S, UnitID.Degree, TdsDataTypeID.TdsDouble)
      oWriter.WriteHeaderString("[log-data]")
      For I As Integer = 0 To 2
        oWriter.WriteValueBlock(10S, New DateTime(2024, 5, 1, 12, 0, I))
        oWriter.WriteValueBlock(11S, 45.0 + I * 0.0000108)
        oWriter.WriteValueBlock(12S, -93.0)
      Next
    End Using

    Dim oResult = AddFile(sFile, New FileInitialization())

    Assert.True(oResult.SpatialReference.Matches(KnownSpatialReferences.FromUTMZoneID(15, eHemisphere.North), False))
    Dim oFile = mWorkspace.Project.MachineProjects(eMachineCategory.Compactor).ProcessedFiles.First()
    Assert.Equal(4.32F, oFile.DataSourceAsSingle(eDataSource.IcmvSpeed).GetValues(eUnit.KilometerPerHour)(0), 1)
  End Sub

  ''' <summary>A gzipped roller.csvr imports and stores its original; the saved project reopens with the file.</summary>
  <Fact>
  Public Sub GzipFileImportsAndKeepsItsOriginal()
    Dim sFile = Path.Combine(mTemp, "roller.csvr.gz")
    Using oOut As New GZipStream(File.Create(sFile), CompressionMode.Compress), oIn = File.OpenRead(Sample("roller.csvr"))
      oIn.CopyTo(oOut)
    End Using
    AddFile(sFile, Nothing)
    Dim sProject = Path.Combine(mTemp, "gz.vetaproj")
    Assert.Equal(SaveResult.Success, mWorkspace.Project.Save(sProject))
    mWorkspace.CloseProject()

    Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject(sProject))
    Dim oRoller = mWorkspace.Project.MachineProjects(eMachineCategory.Compactor)
    Assert.Equal(1, oRoller.ImportedFiles.Count)
    Assert.Equal(3, Assert.Single(oRoller.ProcessedFiles).Timestamp.Length)
  End Sub

  ''' <summary>
  ''' sensors-off.log: three sensors over three rows; the log lists sensor 3 as switched off (its
  ''' readings 0) and sensor 2 reads -200 °C, a failed sensor, once. Both are left out and counted
  ''' as no data, so the counts of found and imported agree.
  ''' </summary>
  <Fact>
  Public Sub ThermalLogLeavesOutInvalidReadings()
    Dim oResult = AddFile(Sample("sensors-off.log"), Nothing)

    Dim oFile = mWorkspace.Project.MachineProjects(eMachineCategory.PavingThermalProfiler).ProcessedFiles.Single()
    Assert.Equal({149.0F, 150.0F, 151.0F, 152.0F, 154.0F}, oFile.DataSourceAsSingle(eDataSource.IcmvSurfaceTemperature).GetValues(eUnit.Celsius).OrderBy(Function(f) f))
    Assert.Equal({5, 5}, {oResult.NumDataFound, oResult.NumImported})
  End Sub

  ''' <summary>
  ''' paver-stop.csv: a paver trace 5.56 m a row that stands 4.5 minutes at its third row, 11.1 m
  ''' along. With one row ID per line the stop is found there, and the rows have a footprint. The results tree
  ''' (MachineAnalysisVM) offers Thermal Profile and Paver Stops from the result it asks for.
  ''' </summary>
  <Fact>
  Public Sub VoegelePaverStopIsFound()
    AddFile(Sample("paver-stop.csv"), Nothing)
    Dim oProject = mWorkspace.Project
    Dim oPaver = oProject.MachineProjects(eMachineCategory.Paver)
    oPaver.AnalysisSettings.MinPaverStop.SetValue(2)
    oProject.ProjectAnalysisSettings.UseCurrentSelections.SetValue(True)
    oProject.ProjectAnalysisSettings.SelectedMachines.SetValues({CInt(eMachineCategory.Paver)})

    Assert.Equal(eAnalysisStatus.Success, New ProjectAnalyzer().Analyze(oProject, CancellationToken.None).Status)

    Dim oResults = Assert.Single(Assert.Single(oPaver.Analyses.Values).OverallResults)
    Dim oStop = Assert.Single(oResults.ThermalProfile.PaverStops)
    Assert.Equal(11.1F, oStop.Distance.GetValue(eUnit.Meter), 1)
    Assert.Equal(4, oStop.Duration.GetValue())
    Assert.Same(oResults, oPaver.Analyses.Values.Single().OverallResults.GetItem(eCoverageType.Computed, eDataSource.Temperature))
    Assert.True(Assert.Single(oResults.Coverage).Value.SelectionAreaCovered.GetValue() > 0)
  End Sub

End Class
