Imports System.IO
Imports System.Net.Http
Imports DevExpress.XtraBars
Imports Microsoft.Extensions.Logging.Abstractions
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Readers
Imports Norrilia.WPFContent
Imports Norrilia.WPFContent.Map
Imports PrisaviaGroup.Maps.Azure.Render
Imports Xunit

''' <summary>Drives the shell as a user would, where no WPF is needed (WinForms under Mono and Xvfb).</summary>
Public Class ShellTests

    ''' <summary>
    ''' A shared constructor runs before the first test of the class, so each test, and the options
    ''' loading below, sees the redirected data folder and a telemetry instrument.
    ''' </summary>
    Shared Sub New()
        ' Options, projects and the cache go to a folder of the tests, not to the user's.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Path.GetTempPath(), "norrilia-shell-tests"))
        TelemetryHelpers.Instrumentation = New Instrumentation(NullLoggerFactory.Instance, New ActivitySource("tests"))
    End Sub

    ''' <summary>
    ''' The main window is built with a map factory and a null logger, shown, and given one pass of
    ''' pending messages so its start view is in place before a test reads CurrentView.
    ''' </summary>
    Private Shared Function NewMainForm() As Norrilia.WinForms.frmMain
        Dim loFactory As New MapParentViewModelFactory(New ProviderBuilder(), New AzureAttributionService(New HttpClient()))
        Dim loForm As New Norrilia.WinForms.frmMain(loFactory, NullLogger(Of Norrilia.WinForms.frmMain).Instance)
        loForm.Show()
        Application.DoEvents()
        Return loForm
    End Function

    ''' <summary>The roller of grid.csv, imported into a new project of the workspace.</summary>
    Private Shared Function NewGridRoller(aoWorkspace As Workspace) As MachineProject
        ' Each step is asserted, so a failed project creation or import stops the test here
        ' instead of showing up later as a missing machine.
        Assert.Equal(OpenProjectResult.Success, aoWorkspace.CreateProject())
        ' grid.csv is read from the data folder beside the test assembly; the manager is disposed
        ' once the import has returned.
        Using loManager As New FileSourceManagerDataFile({Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "grid.csv")}, Workspace.TempPath, aoWorkspace.Project.Servers)
            Assert.Equal(eFileImportResult.Success, aoWorkspace.Project.AddFiles(loManager, Nothing, Threading.CancellationToken.None).Single().Result)
        End Using
        Return aoWorkspace.Project.MachineProjects(eMachineCategory.Compactor)
    End Function

    ''' <summary>Analyses the roller of the project with its current settings.</summary>
    Private Shared Sub AnalyzeRoller(aoProject As Project)
        ' Current selections with the compactor category as the only selected machine make the
        ' analyzer run just the roller, under the settings the caller set beforehand.
        aoProject.ProjectAnalysisSettings.UseCurrentSelections.SetValue(True)
        aoProject.ProjectAnalysisSettings.SelectedMachines.SetValues({CInt(eMachineCategory.Compactor)})
        Assert.Equal(eAnalysisStatus.Success, New ProjectAnalyzer().Analyze(aoProject, Threading.CancellationToken.None).Status)
    End Sub

    ''' <summary>
    ''' Depth-first, parent before children: each control is yielded, then its whole subtree, so
    ''' nested strips, grids and labels are reached from the top control.
    ''' </summary>
    Private Shared Iterator Function AllControls(aoParent As Control) As IEnumerable(Of Control)
        For Each loChild As Control In aoParent.Controls
            Yield loChild
            For Each loInner In AllControls(loChild)
                Yield loInner
            Next
        Next
    End Function

    Private Shared Function Command(aoForm As Norrilia.WinForms.frmMain, asCaption As String) As BarItem
        ' Commands are matched on their exact caption text; First throws when no item has that
        ' caption, which fails the test.
        Return aoForm.Ribbon.Items.First(Function(item) item.Caption = asCaption)
    End Function

    <Fact>
    Public Sub Start_ShowsHomeWithTheRecentProjectsOfTheOptions()
        ' The file is written empty; Home is then expected to list it by its name alone, "Bridge
        ' 12", without folder or extension.
        Dim lsFile = Path.Combine(Path.GetTempPath(), "Bridge 12.vetaproj")
        File.WriteAllText(lsFile, String.Empty)
        Dim loOptions As Options = Nothing
        ' LoadOptions fills the variable passed by reference, and the options are saved before the
        ' form is built so it starts from them.
        Options.LoadOptions(loOptions)
        loOptions.FirstStart = False
        If Not loOptions.ProjectList.Contains(lsFile) Then loOptions.ProjectList.Add(New RecentProject With {.OriginalPath = lsFile})
        loOptions.Save()

        Using loForm = NewMainForm()
            Assert.Equal("frmMain", loForm.Name)
            Assert.IsType(Of Norrilia.WinForms.ucHome)(loForm.CurrentView)
            ' The home group sits on the first ribbon page and shows only while no project is
            ' open, which the project test checks from the other side.
            Dim loHome = loForm.Ribbon.Pages(0).Groups.Single(Function(item) item.Name = "home")
            Assert.True(loHome.Visible)
            Assert.Equal(Strings.NewProject, loHome.ItemLinks(0).Item.Caption)
            Assert.Contains(AllControls(loForm).OfType(Of LinkLabel)(), Function(item) item.Text = "Bridge 12")
            Assert.False(Command(loForm, Strings.Save).Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub Project_CreatedThroughTheWorkspace_SwitchesTheViews()
        Using loForm = NewMainForm()
            Dim loWorkspace = DirectCast(loForm.CurrentView, Norrilia.WinForms.ucHome).CurrentWorkspace
            Assert.Equal(OpenProjectResult.Success, loWorkspace.CreateProject())
            loWorkspace.NotifyLoad()

            ' A project without data shows the notice, and the project commands come on.
            Assert.IsType(Of Norrilia.WinForms.EmptyProject)(loForm.CurrentView)
            Assert.False(loForm.Ribbon.Pages(0).Groups.Single(Function(item) item.Name = "home").Visible)
            Assert.True(Command(loForm, Strings.SaveAs).Enabled)

            ' The close command's caption carries the project name in place of its placeholder, so
            ' it is rebuilt from the current name; clicking it closes the project and brings back
            ' Home.
            Command(loForm, Strings.CloseProject.Replace("<projectName>", loWorkspace.Project.ProjectName.GetValue())).PerformClick()
            Assert.Null(loWorkspace.Project)
            Assert.IsType(Of Norrilia.WinForms.ucHome)(loForm.CurrentView)
            Assert.False(Command(loForm, Strings.SaveAs).Enabled)
        End Using
    End Sub

    ''' <summary>Answers the next save dialog with a file name, as a user would.</summary>
    Private Shared Sub AnswerSaveDialog(asFile As String)
        ' A WinForms timer ticks on the UI thread while the modal dialog pumps messages, so it can
        ' fill the dialog even though the click that opened it has not returned.
        Dim loTimer As New Timer With {.Interval = 200}
        AddHandler loTimer.Tick,
            Sub()
                Dim loDialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(item) item.Modal)
                ' Until a modal form appears, each tick returns and polling goes on every 200 ms.
                If loDialog Is Nothing Then Return
                loTimer.Dispose()
                ' The file name goes into the first editable combo box of the dialog, and its
                ' accept button confirms it.
                AllControls(loDialog).OfType(Of ComboBox)().First(Function(item) item.DropDownStyle = ComboBoxStyle.DropDown).Text = asFile
                loDialog.AcceptButton.PerformClick()
            End Sub
        loTimer.Start()
    End Sub

    <Fact>
    Public Sub ChartToolbar_CopiesTheDataAndSavesTheImage()
        Dim lsFile = Path.Combine(Path.GetTempPath(), "norrilia-chart.png")
        File.Delete(lsFile)
        Using loForm As New Form, loChart As New Norrilia.WinForms.ucChart With {.Dock = DockStyle.Fill}
            loForm.Controls.Add(loChart)
            loForm.Show()
            Dim loTable As New DataTable
            loTable.Columns.Add("Station", GetType(Double))
            loTable.Columns.Add("Temperature", GetType(Double))
            loTable.Rows.Add(10.0, 141.5)
            loChart.Chart.DataSource = loTable
            Dim loButtons = loChart.tsChart.Items

            loButtons("tsbDataToClipboard").PerformClick()
            Assert.Contains("141.5", Clipboard.GetText())

            AnswerSaveDialog(lsFile)
            ' This click opens the save dialog that the timer answers; once it returns, the file
            ' exists and is loaded.
            loButtons("tsbImageToFile").PerformClick()
            Using loImage As New Bitmap(lsFile)
                Assert.True(loImage.Width > 1)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' grid.csv analysed gives four equal CCV bins (25 % each): the histogram saved from the toolbar shows
    ''' the four touching bars, all of one height.
    ''' </summary>
    <Fact>
    Public Sub Histogram_OfTheAnalysedCells_IsSavedAsImage()
        Dim lsFile = Path.Combine(Path.GetTempPath(), "norrilia-histogram.png")
        File.Delete(lsFile)
        Using loWorkspace As New Workspace, loForm As New Form With {.ClientSize = New Size(700, 500)}, loView As New Norrilia.WinForms.ucAnalysisDistribution2 With {.Dock = DockStyle.Fill}
            Dim loRoller = NewGridRoller(loWorkspace)
            loRoller.AnalysisSettings.Coverages.SetValues({eCoverageType.PlacementDate})
            loRoller.AnalysisSettings.Measurements.SetValues({eDataSource.CCV})
            AnalyzeRoller(loWorkspace.Project)
            loForm.Controls.Add(loView)
            loForm.Show()
            loView.UpdateData(loRoller.Analyses.Values.Single().OverallResults.Single(), "CCV")

            AnswerSaveDialog(lsFile)
            AllControls(loView).OfType(Of ToolStrip)().Single().Items("tsbImageToFile").PerformClick()
            Dim loChart = AllControls(loView).OfType(Of LORDATIX.UI.Win.ChartEx)().Single()
            Using loImage As New Bitmap(lsFile)
                Assert.Equal(loChart.Size, loImage.Size)
                Dim liBlue = Color.DeepSkyBlue.ToArgb()
                ' For each pixel column holding the bar color, Top and Bottom are the smallest and
                ' largest y of those pixels.
                Dim loBars = (From x In Enumerable.Range(0, loImage.Width) From y In Enumerable.Range(0, loImage.Height)
                              Where loImage.GetPixel(x, y).ToArgb() = liBlue Group y By x Into Top = Min(), Bottom = Max()).ToList()
                ' A row just above the X axis crosses four bars parted by their outlines, and the bars
                ' (the columns of each crossing) reach one height: the bins are equal. The view adds its
                ' statistics note, a white box, at the top left of a saved image, over the first bars.
                Dim liRow = loBars.Max(Function(g) g.Bottom) - 2
                ' A bar starts where a blue pixel follows a non-blue one on that row; starting at
                ' x = 1 keeps x - 1 inside the image.
                Dim loStarts = Enumerable.Range(1, loImage.Width - 1).Where(Function(x) loImage.GetPixel(x, liRow).ToArgb() = liBlue AndAlso loImage.GetPixel(x - 1, liRow).ToArgb() <> liBlue).ToList()
                Assert.Equal(4, loStarts.Count)
                ' For each start, the greatest Bottom among columns within a twentieth of the
                ' width to its right is taken, 35 px on a 700 px wide image; Single requires all
                ' four to match.
                Assert.Single(loStarts.Select(Function(x0) loBars.Where(Function(g) g.x >= x0 AndAlso g.x < x0 + loImage.Width \ 20).Max(Function(g) g.Bottom)).Distinct())
                ' A 60 by 60 block, 4 px right of the first blue column and 20 px down, is sampled
                ' where the note box lies.
                Dim loNote = (From x In Enumerable.Range(loBars.Min(Function(g) g.x) + 4, 60) From y In Enumerable.Range(20, 60) Select loImage.GetPixel(x, y).ToArgb()).ToList()
                ' Under a tenth blue there, fewer than 360 of 3600 pixels, shows the note is drawn
                ' over the bars.
                Assert.True(loNote.Where(Function(c) c = liBlue).Count() < loNote.Count \ 10, "the note covers the first bars")
            End Using
            loWorkspace.CloseProject()
        End Using
    End Sub

End Class
