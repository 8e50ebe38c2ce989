Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports LORDATIX.UI.Win
Imports Microsoft.Extensions.Logging
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Readers
Imports Norrilia.WPFContent
Imports eView = Norrilia.Common.ProjectViewType.eProjectViewType

''' <summary>
''' The main window. It owns the workspace, the ribbon (application menu, page 0 with the groups of
''' the content controls and a View group) and a status bar. ucHome is created at once; every other
''' content control is created when its view is first needed, each in a lambda of its own, so that a
''' control hosting WPF is loaded only when it is asked for. An open project gets a ProjectVM when a
''' view of its data (or a save) first needs it; its child view models are handed to the controls
''' before their data. Home and the empty-project notice need none.
''' </summary>
Public NotInheritable Class frmMain
    Inherits RibbonForm

    Private Const csName As String = "frmMain"
    ''' <summary>Key of the EmptyProject notice among the views (no ProjectViewType).</summary>
    Private Const ciEmpty As Integer = -1

    Private ReadOnly _Factory As WPFContent.Map.MapParentViewModelFactory
    Private ReadOnly _Logger As ILogger(Of frmMain)
    Private ReadOnly _Workspace As New Workspace
    Private ReadOnly _Views As New Dictionary(Of Integer, IContentControl)
    Private ReadOnly _Creators As New Dictionary(Of Integer, Func(Of IContentControl)) From {
        {ciEmpty, Function() New EmptyProject}, {eView.Viewer, Function() New ucViewer},
        {eView.Editor, Function() New Editor}, {eView.SpotTests, Function() New SpotTestsV},
        {eView.Analysis, Function() New ucAnalysis}, {eView.Alignment, Function() New ucAlignment},
        {eView.Filters, Function() New FiltersV}}
    Private ReadOnly _ProjectItems As New List(Of BarItem)
    Private ReadOnly pnlContent As New Panel With {.Dock = DockStyle.Fill}
    Private ReadOnly rbnMain As New RibbonControl
    Private ReadOnly stbMain As New RibbonStatusBar
    Private ReadOnly mnuApplication As New PopupMenu
    Private ReadOnly tbiStatus As New BarStaticItem
    Private ReadOnly tbbClose As BarButtonItem
    Private _Project As Project
    Private _ProjectVM As ProjectVM

    ''' <summary>Set by the start when an unhandled exception closes the program: closing then asks nothing.</summary>
    Public Property IsCloseReasonException As Boolean

    ''' <summary>The content control shown now.</summary>
    Friend ReadOnly Property CurrentView As IContentControl
        Get
            Return _Views.Values.FirstOrDefault(Function(item) item.Visible)
        End Get
    End Property

    Public Sub New(aMapParentViewModelFactory As WPFContent.Map.MapParentViewModelFactory, aLogger As ILogger(Of frmMain))
        _Factory = aMapParentViewModelFactory
        _Logger = aLogger
        Name = csName
        Text = Strings.AppName
        Size = New Size(1200, 800)
        Controls.Add(pnlContent)
        Controls.Add(stbMain)
        Controls.Add(rbnMain)
        Ribbon = rbnMain
        StatusBar = stbMain
        stbMain.Ribbon = rbnMain
        rbnMain.Pages.Add(New RibbonPage(Strings.AppName))
        rbnMain.ApplicationButtonText = Strings.AppName
        rbnMain.ApplicationButtonDropDownControl = mnuApplication
        mnuApplication.Manager = rbnMain.Manager

        ' Application menu: New and Open run Home's own commands.
        mnuApplication.AddItem(NewItem(Strings.NewProject, Sub() RunHomeCommand(0)))
        mnuApplication.AddItem(NewItem(Strings.OpenProject, Sub() RunHomeCommand(1)))
        mnuApplication.AddItem(NewItem(Strings.Save, Sub() SaveProject(False), True)).BeginGroup = True
        mnuApplication.AddItem(NewItem(Strings.SaveAs, Sub() SaveProject(True), True))
        tbbClose = NewItem(Strings.CloseProject, Sub() CloseProject(), True)
        mnuApplication.AddItem(tbbClose)
        mnuApplication.AddItem(NewItem(Strings.ProjectProperties, AddressOf ShowProjectSettings, True)).BeginGroup = True
        mnuApplication.AddItem(NewItem(Strings.Legends, AddressOf ShowLegendDefaults, True))
        mnuApplication.AddItem(NewItem(Strings.AddAlignment, AddressOf ShowNewAlignments, True))
        mnuApplication.AddItem(NewItem(Strings.Report, AddressOf ShowReport, True))
        Dim loDownload As New BarSubItem With {.Caption = Strings.Download}
        loDownload.AddItem(NewItem(Strings.TccDownload, AddressOf ShowTccDownload, True))
        loDownload.AddItem(NewItem(Strings.TelvorixDownload, AddressOf ShowTelvorixDownload, True))
        loDownload.AddItem(NewItem($"{Strings.Download} MCA", AddressOf ShowMcaDownload, True))
        loDownload.AddItem(NewItem($"{Strings.Download} Vögele", AddressOf ShowVoegeleDownload, True))
        loDownload.AddItem(NewItem($"{Strings.Download} Sitelink2", AddressOf ShowSitelink2Download, True))
        _ProjectItems.Add(loDownload)
        mnuApplication.AddItem(loDownload)
        mnuApplication.AddItem(NewItem(Strings.Options, AddressOf ShowOptions)).BeginGroup = True
        Dim loHelp As New BarSubItem With {.Caption = Strings.Help}
        loHelp.AddItem(NewItem(Strings.HelpSaveLogs, Sub() Utils.SaveLogs(Me)))
        mnuApplication.AddItem(loHelp)
        Dim loScreenshot = NewItem(Strings.Screenshot, AddressOf SaveScreenshot)
        loScreenshot.Hint = Strings.ScreenshotHint
        mnuApplication.AddItem(loScreenshot)
        mnuApplication.AddItem(NewItem(Strings.About, AddressOf ShowAbout))

        ' The View group switches between the content controls of an open project.
        Dim loGroup As New RibbonPageGroup(Strings.View) With {.AllowMinimize = False, .ShowCaptionButton = False}
        For Each leView In {eView.Viewer, eView.Editor, eView.SpotTests, eView.Analysis, eView.Alignment, eView.Filters}
            Dim liView As Integer = leView
            loGroup.ItemLinks.Add(NewItem(ProjectViewType.ToString(leView), Sub() ShowView(liView), True))
        Next
        rbnMain.Pages(0).Groups.Add(loGroup)

        stbMain.ItemLinks.Add(NewItem(Workspace.Options.CultureName, AddressOf ShowOptions))
        stbMain.ItemLinks.Add(tbiStatus, True)

        AddHandler _Workspace.ProjectLoaded, AddressOf ProjectLoadedHandler
        AddHandler _Workspace.StatusUpdate, AddressOf StatusUpdateHandler

        _Views.Add(eView.Home, New ucHome(_Factory) With {.CurrentWorkspace = _Workspace})
        AddView(_Views(eView.Home))
        SetProjectCommands()
        ShowView(eView.Home)
    End Sub

#Region " Views "

    Private Sub AddView(aoView As IContentControl)
        aoView.Dock = DockStyle.Fill
        aoView.Visible = False
        pnlContent.Controls.Add(aoView)
        aoView.Initialize(rbnMain)
    End Sub

    ''' <summary>The control of a view, created, initialized and given the open project's data when first needed.</summary>
    Private Function ViewOf(aiView As Integer) As IContentControl
        Dim loView As IContentControl = Nothing
        If Not _Views.TryGetValue(aiView, loView) Then
            loView = _Creators(aiView)()
            AddView(loView)
            _Views.Add(aiView, loView)
            If aiView > 0 AndAlso _ProjectVM IsNot Nothing Then UpdateView(aiView, loView)
        End If
        Return loView
    End Function

    ''' <summary>The child view model of the open project for a data view.</summary>
    Private Function ViewModelOf(aiView As Integer) As Reports.ContentVM
        Select Case aiView
            Case eView.Viewer : Return _ProjectVM.Viewer
            Case eView.Editor : Return _ProjectVM.FileManager
            Case eView.SpotTests : Return _ProjectVM.SpotTests
            Case eView.Analysis : Return _ProjectVM.Analysis
            Case eView.Alignment : Return _ProjectVM.Alignments
            Case eView.Filters : Return _ProjectVM.Filters
            Case Else : Return Nothing
        End Select
    End Function

    Private Sub UpdateView(aiView As Integer, aoView As IContentControl)
        aoView.UpdateViewModel(ViewModelOf(aiView))
        aoView.UpdateData(_Project)
        aoView.SetLanguage()
    End Sub

    ''' <summary>Builds the ProjectVM of the open project and hands it and the data to every data view made so far.</summary>
    Private Sub CreateProjectVM()
        _ProjectVM = New ProjectVM(_Factory, _Project)
        For Each loPair In _Views.Where(Function(item) item.Key > 0).ToList()
            UpdateView(loPair.Key, loPair.Value)
        Next
    End Sub

    ''' <summary>Shows one view and hides the others (their ribbon groups with them).</summary>
    Friend Sub ShowView(aiView As Integer)
        If aiView > 0 AndAlso _ProjectVM Is Nothing Then CreateProjectVM()
        Dim loView = ViewOf(aiView)
        For Each loOther In _Views.Values.Where(Function(item) item IsNot loView AndAlso item.Visible)
            loOther.Hide()
        Next
        loView.Show(rbnMain)
    End Sub

#End Region

#Region " Project "

    Private Sub ProjectLoadedHandler(sender As Object, e As EventArgs)
        RunScreen(AddressOf LoadProject)
    End Sub

    ''' <summary>Shows the workspace's project: the maps, or the notice when it holds no data yet.</summary>
    Private Sub LoadProject()
        ClearProject()
        _Project = _Workspace.Project
        SetProjectCommands()
        ShowView(If(_Project.MachineProjects.Count = 0, ciEmpty, eView.Viewer))
    End Sub

    ''' <summary>Clears the controls and disposes the ProjectVM; a project that Home replaced in the workspace is disposed too.</summary>
    Private Sub ClearProject()
        If _Project Is Nothing Then Return
        For Each loView In _Views.Values
            loView.ClearData()
        Next
        _ProjectVM?.Dispose()
        _ProjectVM = Nothing
        If _Project IsNot _Workspace.Project Then _Project.Dispose()
        _Project = Nothing
    End Sub

    Private Sub SetProjectCommands()
        Dim lbOpen = _Project IsNot Nothing
        For Each loItem In _ProjectItems
            loItem.Enabled = lbOpen
        Next
        Dim lsName = If(lbOpen, _Project.ProjectName.GetValue(), String.Empty)
        tbbClose.Caption = Strings.CloseProject.Replace("<projectName>", lsName)
        Text = If(lbOpen, $"{Strings.AppName} - {lsName}", Strings.AppName)
    End Sub

    ''' <summary>Saves through the ProjectVM (view state, then the project); False when not saved.</summary>
    Friend Function SaveProject(abAskName As Boolean) As Boolean
        Dim lsFile As String = _Project.Filename
        If abAskName OrElse String.IsNullOrEmpty(lsFile) Then
            lsFile = Utils.AskFileSaveName(Me, ".vetaproj", "Norrilia Project (*.vetaproj)|*.vetaproj", _Project.ProjectName.GetValue())
            If lsFile.Length = 0 Then Return False
            _Project.ProjectName.SetValue(IO.Path.GetFileNameWithoutExtension(lsFile))
        End If
        If _ProjectVM Is Nothing Then CreateProjectVM()
        tbiStatus.Caption = Strings.SavingProject
        Dim leResult = _ProjectVM.Save(lsFile)
        tbiStatus.Caption = String.Empty
        SetProjectCommands()
        If leResult = SaveResult.Success Then Return True
        WindowsUtils.ShowMessageBox(Me, If(leResult = SaveResult.OutOfDiskSpace, Strings.ProjectSaveErrorOutOfSpace, Strings.ErrorSavingProject), Strings.AppName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Return False
    End Function

    ''' <summary>Closes the open project (offering to save a changed one) and shows Home; False when cancelled.</summary>
    Friend Function CloseProject() As Boolean
        If _Workspace.Project Is Nothing Then Return True
        If _Workspace.Project.IsDirty Then
            Select Case WindowsUtils.ShowMessageBox(Me, Strings.ConfirmSavePrompt, Strings.ConfirmSave, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                Case DialogResult.Cancel : Return False
                Case DialogResult.Yes : If Not SaveProject(False) Then Return False
            End Select
        End If
        ClearProject()
        _Workspace.CloseProject()
        SetProjectCommands()
        ShowView(eView.Home)
        Return True
    End Function

    ''' <summary>New and Open of the application menu: close the open project, then run Home's command.</summary>
    Private Sub RunHomeCommand(aiIndex As Integer)
        If Not CloseProject() Then Return
        rbnMain.Pages(0).Groups.First(Function(item) item.Name = "home").ItemLinks(aiIndex).Item.PerformClick()
    End Sub

    Private Sub StatusUpdateHandler(asStatus As String)
        If InvokeRequired Then
            BeginInvoke(New Action(Of String)(AddressOf StatusUpdateHandler), asStatus)
        Else
            tbiStatus.Caption = asStatus
        End If
    End Sub

#End Region

#Region " Commands "

    Private Function NewItem(asCaption As String, aoAction As Action, Optional abNeedsProject As Boolean = False) As BarButtonItem
        Dim loItem As New BarButtonItem With {.Caption = asCaption}
        AddHandler loItem.ItemClick, Sub() RunScreen(aoAction)
        rbnMain.Items.Add(loItem)
        If abNeedsProject Then _ProjectItems.Add(loItem)
        Return loItem
    End Function

    ''' <summary>Runs a command; a failure (here: a WPF screen under Mono) is logged and shown in the status bar.</summary>
    Private Sub RunScreen(aoAction As Action)
        Try
            tbiStatus.Caption = String.Empty
            aoAction()
        Catch ex As Exception
            Instrumentation.AddException(ex, _Logger)
            tbiStatus.Caption = $"{ex.Message} {TryCast(ex, IO.FileNotFoundException)?.FileName}"
        End Try
    End Sub

    Private Sub ShowWindow(aoWindow As System.Windows.Window)
        Dim loHelper As New System.Windows.Interop.WindowInteropHelper(aoWindow) With {.Owner = Handle}
        aoWindow.ShowDialog()
    End Sub

    Private Sub ShowAbout()
        ShowWindow(New AboutV With {.DataContext = New AboutVM})
    End Sub

    Private Sub ShowWelcome()
        ShowWindow(New WelcomeV With {.DataContext = New WelcomeVM})
    End Sub

    Private Sub ShowOptions()
        Dim loWindow As New OptionsV(New OptionsVM(Workspace.Options))
        loWindow.Show(Me)
    End Sub

    Private Sub ShowProjectSettings()
        Dim loVM As New ProjectSettingsVM(_Project)
        Dim loWindow As New ProjectSettingsV With {.DataContext = loVM}
        AddHandler loWindow.Closed, Sub()
                                        If Not loWindow.ChangesAccepted Then Return
                                        loVM.UpdateModel()
                                        RunScreen(AddressOf LoadProject)
                                    End Sub
        loWindow.Show(Me)
    End Sub

    Private Sub ShowLegendDefaults()
        ShowWindow(New LegendDefaultsV With {.DataContext = New LegendDefaultsVM(_Project)})
    End Sub

    ''' <summary>Alignment files (LandXML, PLN) picked by the user go to the import dialog; the views then show them.</summary>
    Private Sub ShowNewAlignments()
        Using loDialog As New OpenFileDialog With {.Multiselect = True, .InitialDirectory = Workspace.DialogPath, .Filter = "Alignment files (*.xml;*.pln)|*.xml;*.pln"}
            If loDialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ShowWindow(New NewAlignmentsV(New NewAlignmentsVM(loDialog.FileNames, _Project)))
        End Using
        LoadProject()
    End Sub

    Private Sub ShowReport()
        Dim loWindow As New ReportConfigV(New ReportConfigVM(_Project))
        loWindow.Show(Me)
    End Sub

    ''' <summary>The project's server of a kind; one is added to the project when it has none yet.</summary>
    Private Function ServerOf(Of T As {ServerBase, New})() As T
        Dim loServer As New T
        If _Project.Servers.Contains(loServer.Key) Then Return DirectCast(_Project.Servers(loServer.Key), T)
        _Project.Servers.Add(loServer)
        Return loServer
    End Function

    Private Sub ShowTccDownload()
        Dim loWindow As New TccServerV(New TccServerVM(_Project, ServerOf(Of TccServer)(), AddressOf DownloadFinished))
        loWindow.Show(Me)
    End Sub

    Private Sub ShowTelvorixDownload()
        Dim loWindow As New TelvorixServerV(New TelvorixServerVM(_Project, ServerOf(Of TelvorixServer)(), AddressOf DownloadFinished))
        loWindow.Show(Me)
    End Sub

    Private Sub ShowMcaDownload()
        Dim loWindow As New McaServerV(New McaServerVM(_Project, ServerOf(Of TelvorixMcaServer)(), AddressOf DownloadFinished))
        loWindow.Show(Me)
    End Sub

    Private Sub ShowVoegeleDownload()
        Dim loWindow As New VoegeleServerV(New VoegeleServerVM(_Project, ServerOf(Of VoegeleServer)(), AddressOf DownloadFinished))
        loWindow.Show(Me)
    End Sub

    Private Sub ShowSitelink2Download()
        Dim loServer = ServerOf(Of Sitelink2Server)()
        Dim loFactory As New Sitelink2Api.ClientFactory
        Dim loClient = loFactory.CreateClient(loFactory.CreateConfiguration(Workspace.Options.Sitelink2IsQa), loServer.Token)
        Dim loSources As New FileSourceManagerSitelink2Server(Workspace.TempPath, New DataFileReaderFactory)
        Dim loWindow As New Sitelink2ServerV(New Sitelink2ServerVM(_Project, loServer, loClient, loSources, AddressOf DownloadFinished))
        loWindow.Show(Me)
    End Sub

    ''' <summary>After a download: the results, then the views with the new data.</summary>
    Private Sub DownloadFinished(aoResults As FileImportResultCollection)
        ShowWindow(New AddFilesResultsV With {.DataContext = New AddFilesResultsVM(aoResults.ResultsToString())})
        If aoResults.HasSuccess Then RunScreen(AddressOf LoadProject)
    End Sub

    Private Sub SaveScreenshot()
        Dim lsFile = Utils.AskFileSaveName(Me, ".png", "PNG (*.png)|*.png", $"{Strings.AppName} {Date.Now:yyyy-MM-dd HH-mm-ss}")
        If lsFile.Length = 0 Then Return
        Using loBitmap As New Bitmap(Width, Height)
            DrawToBitmap(loBitmap, New Rectangle(Point.Empty, Size))
            loBitmap.Save(lsFile, Imaging.ImageFormat.Png)
        End Using
    End Sub

#End Region

#Region " Form "

    Protected Overrides Sub OnLoad(e As EventArgs)
        Dim loBounds = Workspace.Options.WindowBounds
        If Not loBounds.IsEmpty Then Bounds = loBounds
        If Workspace.Options.MainWindowMaximized Then WindowState = FormWindowState.Maximized
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        If Workspace.Options.FirstStart Then RunScreen(AddressOf ShowWelcome)
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If Not IsCloseReasonException AndAlso Not CloseProject() Then e.Cancel = True
        MyBase.OnFormClosing(e)
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        Workspace.Options.MainWindowMaximized = WindowState = FormWindowState.Maximized
        Workspace.Options.WindowBounds = If(WindowState = FormWindowState.Normal, Bounds, RestoreBounds)
        Workspace.Options.Save()
        ClearProject()
        _Workspace.CloseProject()
        _Workspace.Dispose()
        MyBase.OnFormClosed(e)
    End Sub

#End Region

End Class
