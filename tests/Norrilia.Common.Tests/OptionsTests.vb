Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Xunit

''' <summary>
''' xUnit runs no two test classes of the "Workspace" collection in parallel, so these tests, which
''' write files under the workspace's app-data folder and open and close its project, never overlap
''' with AnalysisTests or other classes in that collection.
''' </summary>
<Collection("Workspace")>
Public Class OptionsTests

  ''' <summary>
  ''' This class has no Dispose to close the project, so CustomisedLegendsAreReadBack closes it in
  ''' its Finally.
  ''' </summary>
  Private ReadOnly mWorkspace As Workspace

  Public Sub New(aoFixture As WorkspaceFixture)
    mWorkspace = aoFixture.Workspace
  End Sub

  ''' <summary>Options.xml and "Filter Defaults.xml" give back what was saved, recent projects included.</summary>
  <Fact>
  Public Sub SavedOptionsFilterDefaultsAndRecentProjectsAreReadBack()
    ' Workspace.Options is shared through the class, so later tests see these changes; Save writes
    ' them to Options.xml.
    Dim oOptions = Workspace.Options
    Dim oDefaults = oOptions.SelectedFilterDefaults
    oDefaults.Name.SetValue("Night shift")
    oOptions.UserName = "Inspector 4"
    oOptions.ProjectList.Add(New RecentProject With {.OriginalPath = "/data/bridge.vetaproj", .RecoveryFolder = "/tmp/bridge"})
    oOptions.Save()

    Dim oRead As Options = Nothing
    ' LoadOptions is handed Nothing and fills it from the saved file, so the asserts compare a
    ' separate instance against the one that was saved.
    Options.LoadOptions(oRead)
    Assert.Equal("Inspector 4", oRead.UserName)
    ' UseMetric is left unchanged; the assert only checks that its current value survives the
    ' round trip.
    Assert.Equal(oOptions.UseMetric, oRead.UseMetric)
    Assert.Equal("/tmp/bridge", oRead.ProjectList.ItemByFile("/data/bridge.vetaproj").RecoveryFolder)
    Dim oReadDefaults = Assert.Single(oRead.FilterDefaults.Values)
    Assert.Equal("Night shift", oReadDefaults.Name.GetValue())
    ' Keys are sorted on both sides so dictionary order cannot fail the test; only the categories
    ' and the compactor's filter count are compared, not the filters' contents.
    Assert.Equal(oDefaults.Filters.Keys.OrderBy(Function(k) k), oReadDefaults.Filters.Keys.OrderBy(Function(k) k))
    Assert.Equal(oDefaults.Filters(eMachineCategory.Compactor).Count, oReadDefaults.Filters(eMachineCategory.Compactor).Count)
  End Sub

  ''' <summary>
  ''' Spot test type sets, with comments and a type's legend, come back from an Options.xml that holds no
  ''' whitespace between its elements.
  ''' </summary>
  <Fact>
  Public Sub SpotTestTypesAreReadBackFromCompactOptions()
    Dim oOptions = Workspace.Options
    ' The shared instance's spot test types are kept and restored in Finally; only the in-memory
    ' value is restored, and Options.xml keeps the test's types.
    Dim oSaved = oOptions.SpotTestTypes
    Try
      Dim oTypes As New SpotTestTypeManager()
      oTypes.CreateDefaults()
      oTypes(0).Comments = "Lab values"
      Dim oDensity = oTypes(1).Items(SpotTestTypeID.Density)
      oDensity.LegendItems.Add(New LegendItem With {.FillColor = Color.Red, .Threshold = 2.5F, .StartComparison = eComparison.LessThan})
      oOptions.SpotTestTypes = oTypes
      oOptions.Save()
      ' The saved file is reloaded and written back through an XmlWriter with default settings,
      ' which do not indent, so no whitespace is left between elements and the text is UTF-16.
      Dim sFile = Path.Combine(Workspace.LocalAppDataPath, "Options.xml")
      Dim oDocument As New Xml.XmlDocument()
      oDocument.Load(sFile)
      Using oWriter = Xml.XmlWriter.Create(sFile, New Xml.XmlWriterSettings With {.Encoding = System.Text.Encoding.Unicode})
        oDocument.Save(oWriter)
      End Using

      Dim oRead As Options = Nothing
      Options.LoadOptions(oRead)
      Assert.Equal(oTypes.DefaultKey, oRead.SpotTestTypes.DefaultKey)
      ' Key, name, comments and item count are joined per type, so the number and order of the
      ' types must also match.
      Assert.Equal(oTypes.Select(Function(s) s.Key & s.Name & s.Comments & s.Items.Count), oRead.SpotTestTypes.Select(Function(s) s.Key & s.Name & s.Comments & s.Items.Count))
      Dim oReadDensity = oRead.SpotTestTypes(1).Items(SpotTestTypeID.Density)
      Assert.Equal(oDensity.ShortName & oDensity.PredefinedUnit.ToString(), oReadDensity.ShortName & oReadDensity.PredefinedUnit.ToString())
      Dim oItem = Assert.Single(oReadDensity.LegendItems)
      ' Colours are compared by ARGB because System.Drawing.Color equality also compares names,
      ' and a colour read back from a file is not the named Color.Red.
      Assert.Equal((Color.Red.ToArgb(), 2.5F, eComparison.LessThan), (oItem.FillColor.ToArgb(), oItem.Threshold, oItem.StartComparison))
    Finally
      oOptions.SpotTestTypes = oSaved
    End Try
  End Sub

  ''' <summary>
  ''' A compactor's pass legend, customised as LegendV applies the dialog, comes back from the saved
  ''' project, from a legend file imported as LegendDefaultsVM does, and, saved as the default
  ''' Legends.xml, in the next project's compactor.
  ''' </summary>
  <Fact>
  Public Sub CustomisedLegendsAreReadBack()
    ' sDefaults is deleted in Finally, so the default legends written here last only for this
    ' test.
    Dim sDefaults = Path.Combine(Workspace.LocalAppDataPath, "Legends.xml"), sFile = Path.Combine(WorkspaceFixture.Root, "legends.xml")
    Dim sProject = Path.Combine(WorkspaceFixture.Root, "legends.vetaproj")
    Dim sExpected = "FFFFFFFF 6:FF008000 3:FFFFFF00 1:FFFF0000" ' white; green, yellow, red
    Try
      ' PassLegend opens a new project with grid.csv; its pass legend starts with eight levels.
      Dim oLegend = PassLegend()
      Assert.Equal(8, oLegend.Levels.Count)
      oLegend.BackgroundColor.SetValue(Color.White)
      ' sExpected lists only the three levels added here after the background, so none of the
      ' eight default levels remain after EndUpdate.
      oLegend.BeginUpdate()
      For Each oLevel In {(1, Color.Red), (3, Color.Yellow), (6, Color.Green)}
        oLegend.AddLevel(oLevel.Item1, oLevel.Item2)
      Next
      oLegend.EndUpdate()
      ' The legend is saved three ways: in the project, as an exported legend file, and as the
      ' default Legends.xml. The checks below cover these in the same order.
      Assert.Equal(SaveResult.Success, mWorkspace.Project.Save(sProject))
      mWorkspace.Project.SaveLegends(sFile)
      mWorkspace.Project.SaveLegends(sDefaults)
      mWorkspace.CloseProject()

      Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject(sProject))
      Assert.Equal(sExpected, Describe(mWorkspace.Project.MachineProjects(eMachineCategory.Compactor).DataLegends(eDataSource.PassCount)))
      mWorkspace.CloseProject()
      Dim oImported As New DataLegendCollection(eMachineCategory.Compactor)
      Assert.True(oImported.LoadFromFile(sFile))
      Assert.Equal(sExpected, Describe(oImported(eDataSource.PassCount)))
      ' A fresh project opened after Legends.xml was written must show the customised legend,
      ' which shows that new projects load that file.
      Assert.Equal(sExpected, Describe(PassLegend()))
    Finally
      ' PassLegend leaves its project open, and the asserts may exit early, so the project is
      ' closed here as well.
      mWorkspace.CloseProject()
      File.Delete(sDefaults)
    End Try
  End Sub

  ''' <summary>A version-4 legends file names a compactor ICMV legend by its display name ("1|6|CCV"); it lands on the readers' CCV.</summary>
  <Fact>
  Public Sub Version4IcmvLegendLandsOnReaderSource()
    ' The test starts from the system defaults' CCV legend and adds a red level at 7, so the
    ' legend differs from the defaults.
    Dim oLegend = DataLegendCollection.LoadSystemDefaults(eMachineCategory.Compactor)(eDataSource.IcmvCCV)
    oLegend.BeginUpdate()
    oLegend.AddLevel(7, Color.Red)
    Dim sFile As String = Path.GetTempFileName()
    ' A minimal Legends document marked Version 4 is written, holding only this legend.
    Using oWriter = Xml.XmlWriter.Create(sFile)
      oWriter.WriteStartElement("Legends")
      oWriter.WriteAttributeString("Version", "4")
      oLegend.Write(oWriter)
      oWriter.WriteEndElement()
    End Using
    ' The legend's quoted key is replaced with the display-name form "1|6|CCV". The reader must
    ' map that name back onto IcmvCCV.
    File.WriteAllText(sFile, File.ReadAllText(sFile).Replace("""" & oLegend.Key & """", """1|6|CCV"""))
    Dim oImported As New DataLegendCollection(eMachineCategory.Compactor)
    Assert.True(oImported.LoadFromFile(sFile))
    Assert.Equal(Describe(oLegend), Describe(oImported(eDataSource.IcmvCCV)))
    File.Delete(sFile)
  End Sub

  ''' <summary>The pass legend of a new project's compactor (grid.csv).</summary>
  Private Function PassLegend() As DataLegend
    ' The caller is left with the project open.
    Assert.Equal(OpenProjectResult.Success, mWorkspace.CreateProject())
    Dim oProject = mWorkspace.Project
    Using oManager As New FileSourceManagerDataFile({Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "grid.csv")}, Workspace.TempPath, oProject.Servers)
      Assert.Equal(eFileImportResult.Success, oProject.AddFiles(oManager, Nothing, CancellationToken.None).Single().Result)
    End Using
    Return oProject.MachineProjects(eMachineCategory.Compactor).DataLegends(eDataSource.PassCount)
  End Function

  ''' <summary>
  ''' The result is the background as ARGB hex, then each level as "lower bound:ARGB hex", with
  ''' spaces between. For example, a white background with one red level at 1 gives "FFFFFFFF
  ''' 1:FFFF0000".
  ''' </summary>
  Private Shared Function Describe(aoLegend As DataLegend) As String
    Return Hex(aoLegend.BackgroundColor.GetValue().ToArgb()) & " " & String.Join(" ", aoLegend.Levels.Select(Function(l) l.LowerBound.GetValue() & ":" & Hex(l.Color.GetValue().ToArgb())))
  End Function

End Class
