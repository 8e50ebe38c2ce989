Imports System.IO
Imports System.Threading
Imports LORDATIX.GeoFramework
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Xunit

''' <summary>
''' A new user's project settings through reopen and recovery: the unit system Project Properties
''' sets, work recovered after a crash, spot tests entered in the system the project shows.
''' </summary>
Partial Public Class ProjectTests

  ''' <summary>Saves the project and opens it again, as Save, Close and Open on Home do.</summary>
  Private Function Reopen(aoProject As Project, asName As String) As Project
    Dim sFile = Path.Combine(mTemp, asName & ".vetaproj")
    Assert.Equal(SaveResult.Success, aoProject.Save(sFile))
    mWorkspace.CloseProject()
    Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject(sFile))
    Return mWorkspace.Project
  End Function

  ''' <summary>Options metric; Project Properties sets the project to US units.</summary>
  <Fact>
  Public Sub ReopenedProjectKeepsItsUnitSystem()
    Dim bMetric = Workspace.Options.UseMetric
    Workspace.Options.UseMetric = True
    Try
      Dim oProject = NewProjectWith("grid.csv")
      oProject.SetUnitSystem(False, eUnit.Feet)
      Dim oRoller = Reopen(oProject, "us").MachineProjects(eMachineCategory.Compactor)
      Assert.Equal(eUnit.Fahrenheit, oRoller.CurrentUnits.Units(eDataSource.Temperature))
    Finally
      Workspace.Options.UseMetric = bMetric
    End Try
  End Sub

  ''' <summary>A crash leaves the project open and its working folder behind; Recover opens that folder.</summary>
  <Fact>
  Public Sub RecoveredProjectCountsAsUnsaved()
    NewProjectWith("grid.csv")
    Dim sRecovery = Workspace.Options.ProjectList.ItemByFile(String.Empty).RecoveryFolder
    Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject(sRecovery))
    Assert.True(mWorkspace.Project.IsDirty)
  End Sub

  ''' <summary>An empty .csv, which no reader takes, is reported as not detected, not as incompatible with the data.</summary>
  <Fact>
  Public Sub FileNoReaderTakesIsNotDetected()
    Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject())
    Dim sEmpty = Path.Combine(mTemp, "empty.csv")
    File.WriteAllText(sEmpty, String.Empty)
    Using oManager As New FileSourceManagerDataFile({sEmpty}, Workspace.TempPath, mWorkspace.Project.Servers)
      Assert.Equal(eFileImportResult.FileNotDetected, mWorkspace.Project.AddFiles(oManager, Nothing, CancellationToken.None).Single().Result)
    End Using
  End Sub

  ''' <summary>
  ''' Project Properties shows UTM 33N over data read in another system; a location pasted on the
  ''' spot-test page is stored in the spot tests' system and shown back in the display system.
  ''' </summary>
  <Fact>
  Public Sub SpotTestReopensWhereItWasEntered()
    Dim oProject = NewProjectWith("grid.csv")
    oProject.DisplaySRS.PrimarySRS = New SpatialReferenceSystem(KnownSpatialReferences.FromUTMZoneID(33, eHemisphere.North), eUnit.Meter)
    Dim oStored = Utils.ConvertLocation(450000.0, 5400000.0, oProject.DisplaySRS.PrimarySRS, oProject.SpotTests.SpatialReference)
    Dim oTest As New SpotTest
    oTest.X.SetValue(oStored.X)
    oTest.Y.SetValue(oStored.Y)
    oProject.SpotTests.Add(oTest)

    With Reopen(oProject, "spot")
      Dim oShown = Utils.ConvertLocation(.SpotTests.Single().X.GetValue(), .SpotTests.Single().Y.GetValue(), .SpotTests.SpatialReference, .DisplaySRS.PrimarySRS)
      Assert.Equal({450000.0, 5400000.0}, {Math.Round(oShown.X), Math.Round(oShown.Y)})
    End With
  End Sub

  ''' <summary>
  ''' A spot-test file of schema 2 holds no test groups: pass -2 (raw data) reads as thermal, -1 as
  ''' final coverage and a numbered pass as compactor passes.
  ''' </summary>
  <Fact>
  Public Sub SchemaTwoSpotTestsTakeTheirGroupFromThePass()
    Dim oSaved As New SpotTestCollection
    For Each iPass In {-2, -1, 3}
      Dim oTest As New SpotTest
      oTest.PassNumber.SetValue(iPass)
      oSaved.Add(oTest)
    Next
    Dim oStream As New MemoryStream
    Assert.True(oSaved.Write(oStream))
    Dim aBytes = oStream.ToArray()
    ' The schema version is the last value before the DATP section.
    aBytes(Text.Encoding.ASCII.GetString(aBytes).IndexOf("DATP", StringComparison.Ordinal) - 4) = 2
    Dim oRead As New SpotTestCollection
    Assert.Equal(eFileImportResult.Success, oRead.Read(New MemoryStream(aBytes)))
    Assert.Equal({SpotTestCollection.ThermalKey, SpotTestCollection.CompactorFinalCoverageKey, SpotTestCollection.CompactorPassesKey},
                 oRead.Select(Function(t) t.TestGroupKey.GetValue()))
  End Sub

End Class
