''' <summary>
''' Application welcome window.
''' Shows projects that have been recently opened and offers options to open or create new projects.
''' </summary>
Friend NotInheritable Class ucHome

	''' <summary>
	''' Prefix for the telemetry activity names started by the handlers below, so clearing the list
	''' is traced as "ucHome.tbbClear_ItemClick".
	''' </summary>
	Private Const csName As String = "ucHome"

	''' <summary>
	''' Set once here and only handed on to each AddFilesVM that ImportFiles creates.
	''' </summary>
	Private ReadOnly _MapParentViewModelFactory As WPFContent.Map.MapParentViewModelFactory
	''' <summary>
	''' Not assigned in this class, yet UpdateData, OpenProject, the New button and the AddFiles
	''' close handler all call into it, so it has to be set before the control is shown or any of
	''' its buttons are used.
	''' </summary>
	Friend Property CurrentWorkspace As Common.Workspace

	Public Sub New(aMapParentViewModelFactory As WPFContent.Map.MapParentViewModelFactory)
		MyBase.New()

		'This call is required by the designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call.
		_MapParentViewModelFactory = aMapParentViewModelFactory

		' Enlarges the heading by 6 points and makes it bold. For example, a 9 point label font
		' becomes 15 point bold.
		lblOpen.Font = New Font(lblOpen.Font.FontFamily, lblOpen.Font.Size + 6, FontStyle.Bold)

		' The buttons are created here rather than in Initialize because Initialize and
		' SetLanguage configure them and expect them to exist. tbbNew is a ReadOnly auto-property,
		' so it is assigned through its backing field.
		_tbbNew = New DevExpress.XtraBars.BarButtonItem
		tbbOpen = New DevExpress.XtraBars.BarButtonItem
		tbbClear = New DevExpress.XtraBars.BarButtonItem
		' tbbNew cannot be WithEvents because it is a ReadOnly property, so its click handler is
		' attached by hand. tbbOpen and tbbClear get theirs through Handles clauses once they are
		' assigned.
		AddHandler tbbNew.ItemClick, AddressOf tbbNew_ItemClick
	End Sub

	Private ReadOnly Property tbbNew As DevExpress.XtraBars.BarButtonItem
	Private WithEvents tbbOpen As DevExpress.XtraBars.BarButtonItem
	Private WithEvents tbbClear As DevExpress.XtraBars.BarButtonItem

	Private Async Sub lnkRecentProject_LinkClicked(sender As Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
		'Reopen a recently opened project
		If e.Button <> MouseButtons.Left Then Return

		' The activity ends when the Using block exits, after the awaited open, so its span covers
		' the whole load.
		Using Activity = WPFContent.TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(lnkRecentProject_LinkClicked)}")
			' e.Link carries this link's project for both mouse and keyboard activation.
			Dim oP As Common.RecentProject = e.Link.LinkData
			' An empty OriginalPath (shown as "Unsaved project") is still passed on. OpenProject
			' can only load something for it through the entry's recovery folder.
			Dim sOpen As String = oP.OriginalPath

			' The Boolean result is not used. The only step after the await is closing the
			' activity, so it does not matter which thread the continuation runs on.
			Await OpenProject(sOpen).ConfigureAwait(False)
		End Using
	End Sub

	''' <summary>
	''' Links(0) is the single link each label gets in UpdateData, and its LinkData is the
	''' RecentProject.
	''' </summary>
	Private Sub lnkRecentProject_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)
		' MouseDown fires before the context menu opens, so the menu's Tag holds the project of
		' the link last pressed for "open file location".
		mnuRecentOpenFolder.Tag = DirectCast(sender, LinkLabel).Links(0).LinkData
	End Sub

	Private Sub mnuRecentOpenFolder_Click(sender As Object, e As EventArgs) Handles mnuRecentOpenFolder.Click
		'Open the containing folder of a recently opened project.
		Using Activity = WPFContent.TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(mnuRecentOpenFolder_Click)}")
			' The Tag holds a RecentProject because it is only ever set by the label MouseDown
			' handler.
			Dim oProject As Common.RecentProject = mnuRecentOpenFolder.Tag
			Dim sFilePath As String = oProject.OriginalPath
			Try
				' The /select switch makes Explorer open the containing folder with the file
				' highlighted. The path is wrapped in quotes so folders with spaces survive.
				' Failures are only recorded in telemetry and are not shown to the user.
				Process.Start("explorer.exe", "/select,""" & sFilePath & """")
			Catch ex As Exception
				Common.Instrumentation.AddException(Of ucHome)(ex)
			End Try
		End Using
	End Sub

	Private Sub tbbClear_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles tbbClear.ItemClick
		'Clear recent projects list.

		Using Activity = WPFContent.TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(tbbClear_ItemClick)}")
			' The persisted list is cleared and saved before the labels are removed, so the change
			' outlasts this session. The button stays disabled until UpdateData finds entries
			' again.
			Common.Workspace.Options.ProjectList.Clear()
			Common.Workspace.Options.Save()
			LORDATIX.UI.Win.WindowsUtils.ClearControls(Me.pnlRecentProjects.Controls)
			tbbClear.Enabled = False
		End Using
	End Sub

	Private Sub tbbNew_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
		'Create a new project and save it

		Using Activity = WPFContent.TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(tbbNew_ItemClick)}")
			' An empty result means the user cancelled the save dialog; the check below relies on
			' this.
			Dim sFile As String = Utils.AskFileSaveName(ParentForm, ".vetaproj", "Norrilia Project (*.vetaproj)|*.vetaproj", String.Empty)

			' The project is created before the branch, so cancelling still leaves a new, unsaved
			' project open.
			CurrentWorkspace.CreateProject()

			If sFile.Length = 0 Then
				'if the user cancels then create project and open it unsaved
				Utils.ShowStatusSync(Me.ParentForm, Languages.Strings.CreatingMaps)
				CurrentWorkspace.NotifyLoad()
				Utils.HideStatus()
				Return
			End If
			' The project name comes from the chosen file name without its extension, so
			' "Survey.vetaproj" gives "Survey".
			CurrentWorkspace.Project.ProjectName.SetValue(IO.Path.GetFileNameWithoutExtension(sFile))
			Utils.ShowStatusSync(Me.ParentForm, Languages.Strings.SavingProject)
			' Here the save runs synchronously on the UI thread. eRes is True only for
			' SaveResult.Success. NotifyLoad runs even after a failed save, so the project still
			' opens and the error is shown afterwards.
			Dim eRes As Boolean = CurrentWorkspace.Project.Save(sFile) = Common.SaveResult.Success
			Utils.UpdateStatus(Languages.Strings.CreatingMaps)
			CurrentWorkspace.NotifyLoad()
			Utils.HideStatus()
			If Not eRes Then
				System.Windows.MessageBox.Show(Languages.Strings.ErrorSavingProject, Languages.Strings.AppName, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
			End If
		End Using
	End Sub

	''' <summary>
	''' Copy is allowed as soon as any dropped file has a listed extension. Otherwise the effect is
	''' left unchanged and the drop is refused. Dropping "a.doc" together with "b.csv" is accepted
	''' because of b.csv. Upper-casing lets ".Csv" match too.
	''' </summary>
	Private Sub ucHome_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragOver
		'We check if this file can be opened with a drop 
		Dim sFiles() As String
		Dim sFormat As String
		If e.Data.GetDataPresent(DataFormats.FileDrop) Then
			sFiles = e.Data.GetData(DataFormats.FileDrop)
			For Each sFile As String In sFiles
				sFormat = System.IO.Path.GetExtension(sFile).ToUpperInvariant
				Select Case sFormat
					Case ".PLN", ".CSV", ".CSVA", ".CSVR", ".GZ", ".LOG", ".TDS", ".TXT", ".VEXP", ".PAVEPROJ", ".ZIP", _
					 ".VETAPROJ", ".VETAIMPORT"
						e.Effect = System.Windows.Forms.DragDropEffects.Copy
						Return
					Case Else
						'ignore other files
				End Select
			Next
		End If
	End Sub

	Private Sub ucHome_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
		' Repaints the whole control after every size change.
		Me.Invalidate()
	End Sub

	''' <summary>
	''' Hides both the ribbon group and the control; Show reverses both.
	''' </summary>
	Public Overrides Sub Hide()
		RibbonPageGroup.Visible = False
		Me.Visible = False
	End Sub

	''' <summary>
	''' The window is modeless and owned by the parent form. What happens once the user finishes
	''' with it is decided in AddFilesClosedHandler when the window closes.
	''' </summary>
	Private Sub ImportFiles(aoFiles As IList(Of String))
		'Shows the AddFiles window
		Dim AddFiles As New WPFContent.AddFilesVM(_MapParentViewModelFactory, Me.CurrentWorkspace, aoFiles)
		Dim oAddFilesWindow = New WPFContent.AddFilesV With {.DataContext = AddFiles}
		AddHandler oAddFilesWindow.Closed, AddressOf AddFilesClosedHandler
		oAddFilesWindow.Show(Me.ParentForm)
	End Sub

	''' <summary>
	''' Expects the buttons from the constructor. The group is inserted as the first group of the
	''' first ribbon page, in the order New, Open, Clear, and stays hidden until Show. Captions are
	''' filled in by the SetLanguage call at the end.
	''' </summary>
	Public Overrides Sub Initialize(ByVal aoRibbon As DevExpress.XtraBars.Ribbon.RibbonControl)
		Me.BackColor = SystemColors.Control

		Me.lblOpen.AutoSize = False

		tbbNew.ItemShortcut = New DevExpress.XtraBars.BarShortcut(Shortcut.CtrlN)
		tbbNew.LargeGlyph = Utils.LoadResourceAsImage("NewProject_32.png")
		tbbNew.LargeWidth = 64
		tbbNew.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large

		tbbClear.LargeGlyph = Utils.LoadResourceAsImage("ClearFiles_32.png")
		tbbClear.LargeWidth = 64
		tbbClear.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large

		tbbOpen.LargeGlyph = Utils.LoadResourceAsImage("Open_32.png")
		tbbOpen.LargeWidth = 64
		tbbOpen.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large

		RibbonPageGroup.AllowMinimize = False
		RibbonPageGroup.Name = "home"
		RibbonPageGroup.ShowCaptionButton = False
		RibbonPageGroup.Visible = False
		RibbonPageGroup.AllowTextClipping = False
		' Inserting at index 0 puts this group before any groups the page already has.
		aoRibbon.Pages(0).Groups.Insert(0, RibbonPageGroup)
		RibbonPageGroup.ItemLinks.Add(tbbNew)
		RibbonPageGroup.ItemLinks.Add(tbbOpen)
		RibbonPageGroup.ItemLinks.Add(tbbClear)

		SetLanguage()
	End Sub

	''' <summary>
	''' Rereads every caption from Languages.Strings, so calling it again refreshes all texts that
	''' the ribbon group and this control show.
	''' </summary>
	Public Overrides Sub SetLanguage()
		RibbonPageGroup.Text = Languages.Strings.GettingStarted
		tbbNew.Caption = Languages.Strings.NewProject
		tbbOpen.Caption = Languages.Strings.Open
		tbbOpen.Hint = Languages.Strings.OpenHint
		tbbClear.Caption = Languages.Strings.ClearFiles

		lblOpen.Text = Languages.Strings.RecentProjects
		mnuRecentOpenFolder.Text = Languages.Strings.OpenFileLocation
	End Sub

	''' <summary>
	''' UpdateData returns early while the control is visible, so the list must be rebuilt before
	''' Visible is set. aoRibbon is not read.
	''' </summary>
	Public Overrides Sub Show(ByVal aoRibbon As DevExpress.XtraBars.Ribbon.RibbonControl)
		UpdateData(Nothing)
		RibbonPageGroup.Visible = True
		Me.Visible = True
	End Sub

	Public Overrides Sub ClearData()
	End Sub

	Public Overrides Sub UpdateData(ByVal aoProject As Common.Project)
		' The list is rebuilt only while hidden (Show rebuilds it just before showing). aoProject
		' is not read, since the data comes from the options.
		If Me.Visible Then Exit Sub
		'Update the list of recently opened projects from the options.
		Dim oLbCtrl As LinkLabel = Nothing

		' Layout is suspended so removing and adding many docked labels is laid out once at
		' ResumeLayout. The loop runs backwards because disposing a control removes it from its
		' parent's collection, which would shift the indexes of a forward loop.
		Me.pnlRecentProjects.SuspendLayout()
		'First we get rid of the old LinkLabel control children
		For i As Integer = Me.pnlRecentProjects.Controls.Count - 1 To 0 Step -1
			'There should only be LinkLabel controls created here
			oLbCtrl = Me.pnlRecentProjects.Controls(i)
			' Detaches the handlers attached when the label was built below.
			RemoveHandler oLbCtrl.LinkClicked, AddressOf lnkRecentProject_LinkClicked
			RemoveHandler oLbCtrl.MouseDown, AddressOf lnkRecentProject_MouseDown
			' The font and image are captured before the label is disposed. Each label was given
			' its own Font and image when built, so they are freed here as well.
			Dim oFont As Font = oLbCtrl.Font
			Dim oImage As Image = oLbCtrl.Image
			oLbCtrl.Dispose()
			oFont.Dispose()
			oImage?.Dispose()
		Next

		' Runs before the list is read, so the labels reflect the list after cleaning.
		CurrentWorkspace.CleanRecentProjects()

		'Now we start adding new LinkLabel controls
		For Each oProject As Common.RecentProject In Common.Workspace.Options.ProjectList.Reverse
			' Entries are enumerated in reverse of their stored order. A label whose setup throws
			' is disposed and skipped, so one bad entry does not stop the rest of the list.
			Try
				'We create a LinkLabel control for each project.
				oLbCtrl = New LinkLabel
				oLbCtrl.AutoSize = True
				oLbCtrl.Image = Utils.LoadResourceAsImage("File_16.png")
				oLbCtrl.ImageAlign = ContentAlignment.MiddleLeft
				oLbCtrl.Padding = New System.Windows.Forms.Padding(16, 2, 0, 0)
				' A 12 point font in the default family. It is disposed together with its label on
				' the next rebuild.
				oLbCtrl.Font = New Font(oLbCtrl.Font.FontFamily, 12)
				oLbCtrl.LinkBehavior = LinkBehavior.HoverUnderline
				If oProject.OriginalPath.Length = 0 Then
					oLbCtrl.Text = "Unsaved project"
				Else
					oLbCtrl.Text = IO.Path.GetFileNameWithoutExtension(oProject.OriginalPath)
				End If
				' All labels share one context menu; the MouseDown handler records which label it
				' was opened on.
				oLbCtrl.ContextMenuStrip = mnuRecent
				'Set a tooltip with the link's full path
				ToolTip1.SetToolTip(oLbCtrl, oProject.OriginalPath)
				' The RecentProject stored here is read back by both the LinkClicked and MouseDown
				' handlers.
				oLbCtrl.Links(0).LinkData = oProject
				AddHandler oLbCtrl.LinkClicked, AddressOf lnkRecentProject_LinkClicked
				AddHandler oLbCtrl.MouseDown, AddressOf lnkRecentProject_MouseDown
				oLbCtrl.Dock = DockStyle.Top
				'And finally add it to the list. Note, you must dispose all UI controls created!!
				Me.pnlRecentProjects.Controls.Add(oLbCtrl)
			Catch ex As Exception
				oLbCtrl?.Dispose()
			End Try

		Next
		' Clear is enabled exactly when the cleaned list has at least one entry.
		tbbClear.Enabled = Common.Workspace.Options.ProjectList.Count <> 0
		Me.pnlRecentProjects.ResumeLayout()
	End Sub

	''' <summary>
	''' If any selected file is a .vetaproj, only the first one in sorted order is opened and every
	''' other selection is ignored; otherwise all files go to the import window. Selecting
	''' b.vetaproj, a.csv and a.vetaproj opens only a.vetaproj.
	''' </summary>
	Private Async Sub tbbOpen_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles tbbOpen.ItemClick
		Using Activity = WPFContent.TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(tbbOpen_ItemClick)}")
			Using oDialog As New OpenFileDialog
				oDialog.InitialDirectory = Common.Workspace.DialogPath
				oDialog.Multiselect = True
				oDialog.Filter = "Supported files (*.vetaproj;*.vetaimport;*.csv;*.csva;*.csvr;*.gz;*.log;*.paveproj;*.pln;*.tds;*.txt;*.vexp;*.zip)|*.vetaproj;*.vetaimport;*.csv;*.csva;*.csvr;*.gz;*.log;*.paveproj;*.pln;*.tds;*.txt;*.vexp;*.zip|Norrilia Project (*.vetaproj)|*.vetaproj|Machine Data (*.csv;*.csva;*.csvr;*.gz;*.log;*.paveproj;*.pln;*.tds;*.txt;*.vexp;*.zip)|*.csv;*.csva;*.csvr;*.gz;*.log;*.paveproj;*.pln;*.tds;*.txt;*.vexp;*.zip"
				If oDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
					Dim lsFiles As New List(Of String)(oDialog.FileNames)
					lsFiles.Sort()
					' The dialog folder is taken from the dialog's first file name, not from the
					' sorted list; all selected files share the same folder anyway.
					Common.Workspace.DialogPath = IO.Path.GetDirectoryName(oDialog.FileNames(0))
					If lsFiles.Any(Function(item) item.EndsWith(".vetaproj", StringComparison.OrdinalIgnoreCase)) Then
						Await OpenProject(lsFiles.First(Function(item) item.EndsWith(".vetaproj", StringComparison.OrdinalIgnoreCase))).ConfigureAwait(False)
					Else
						ImportFiles(lsFiles)
					End If
				End If
			End Using
		End Using
	End Sub

	Private Async Sub ucHome_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragDrop
		'Currently supports importing several files of different sorts and opening at most one project file
		Using Activity = WPFContent.TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(ucHome_DragDrop)}")
			' Brings the main window forward, since the drop usually comes from another
			' application's window.
			ParentForm.Activate()
			Dim sFile As String
			Dim lsFiles() As String
			lsFiles = e.Data.GetData(DataFormats.FileDrop)

			'sort the array so we remove it from simple string comparison
			Array.Sort(lsFiles)
			' Sorting makes the pick repeatable: among several dropped projects, the first in
			' sorted order is opened and the other files are not imported.
			sFile = lsFiles.FirstOrDefault(Function(item) item.EndsWith(".VETAPROJ", System.StringComparison.OrdinalIgnoreCase))
			If String.IsNullOrEmpty(sFile) Then
				' BeginInvoke posts the import to the message queue, so the AddFiles window opens
				' after the DragDrop handler has returned rather than inside the drop.
				BeginInvoke(New Action(Of IList(Of String))(AddressOf ImportFiles), New List(Of String)(lsFiles))
			Else
				Await OpenProject(sFile).ConfigureAwait(False)
			End If
		End Using
	End Sub

	''' <summary>
	''' Does nothing unless the sender is an AddFilesV whose DataContext is an AddFilesVM. On
	''' cancel, any project left open is closed.
	''' </summary>
	Private Async Sub AddFilesClosedHandler(sender As Object, e As EventArgs)
		Dim asFileName = String.Empty
		Dim AddFilesV As WPFContent.AddFilesV = TryCast(sender, WPFContent.AddFilesV)
		Dim AddFilesVM As WPFContent.AddFilesVM = Nothing
		If AddFilesV IsNot Nothing Then
			AddFilesVM = TryCast(AddFilesV.DataContext, WPFContent.AddFilesVM)
		End If
		If AddFilesVM Is Nothing Then
			Exit Sub
		End If
		If AddFilesVM.Canceled Then
			If Me.CurrentWorkspace.Project IsNot Nothing Then
				CurrentWorkspace.CloseProject()
			End If
		Else
			' The next file dialog starts in the folder of the first imported file.
			Common.Workspace.DialogPath = IO.Path.GetDirectoryName(AddFilesVM.SourceFilePaths.First)
			If AddFilesVM.SaveProject Then
				asFileName = Utils.AskFileSaveName(ParentForm, ".vetaproj", "Norrilia Project (*.vetaproj)|*.vetaproj", String.Empty)
			End If
			' asFileName stays empty both when saving was not requested and when the save dialog
			' was cancelled. Both cases open the project unsaved.
			If asFileName.Length = 0 Then
				'if the user cancels then create project and open it unsaved
				Utils.ShowStatusSync(ParentForm, Languages.Strings.CreatingMaps)
				CurrentWorkspace.NotifyLoad()
				Utils.HideStatus()
				Exit Sub
			End If

			CurrentWorkspace.Project.ProjectName.SetValue(IO.Path.GetFileNameWithoutExtension(asFileName))
			Utils.ShowStatusSync(Me.ParentForm, Languages.Strings.SavingProject)
			' The save runs on a worker thread. ConfigureAwait(True) brings the status updates,
			' NotifyLoad and the message box back onto the UI thread.
			Dim eRes As Boolean = (Await Task.Run(Function() CurrentWorkspace.Project.Save(asFileName)).ConfigureAwait(True)) = Common.SaveResult.Success
			Utils.UpdateStatus(Languages.Strings.CreatingMaps)
			CurrentWorkspace.NotifyLoad()
			Utils.HideStatus()
			If Not eRes Then
				System.Windows.MessageBox.Show(Languages.Strings.ErrorSavingProject, Languages.Strings.AppName, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
			End If
		End If
	End Sub

	''' <summary>
	'''Open project from file. Return true if successful
	''' </summary>
	''' <param name="asFile">If empty attemps recovery opens original</param>
	Private Async Function OpenProject(asFile As String) As Task(Of Boolean)
		Dim lstr As String = String.Empty
		Dim astrRecoveryFile As String = String.Empty

		Dim eRes As Common.OpenProjectResult
		Dim lstrFile As String

		' The recent-list entry for this path supplies a recovery folder. When one exists, it is
		' passed to CreateProject in place of the file.
		Dim lRecent As Common.RecentProject = Common.Workspace.Options.ProjectList.ItemByFile(asFile)
		If lRecent IsNot Nothing Then
			astrRecoveryFile = lRecent.RecoveryFolder
		End If
		' With a named file and a recovery folder, the user chooses whether to recover. Otherwise
		' a recovery folder, if present, is loaded without asking, and the file itself is loaded
		' only when there is none.
		If Not String.IsNullOrEmpty(asFile) AndAlso Not String.IsNullOrEmpty(astrRecoveryFile) Then
			Using oDialog As New LORDATIX.UI.Win.MessageBoxEx
				oDialog.Message = "A previous version of a project with this name was found. Attempt to recover?"
				oDialog.AddButton("Recover", DialogResult.Yes)
				oDialog.AddButton("Discard", DialogResult.No)
				oDialog.AddButton(Languages.Strings.Cancel, DialogResult.Cancel)
				oDialog.IconType = MessageBoxIcon.Exclamation
				oDialog.Text = Languages.Strings.AppName

				Dim leRes = oDialog.ShowDialog(ParentForm)
				If leRes = DialogResult.Yes Then
					Utils.ShowStatusSync(ParentForm, Languages.Strings.RecoveringProject)
					Common.Workspace.DialogPath = IO.Path.GetDirectoryName(astrRecoveryFile)
					' The recovery folder also becomes the dialog path. ConfigureAwait(True) keeps
					' the following UI calls on the UI thread.
					eRes = Await Task.Run(Function() CurrentWorkspace.CreateProject(astrRecoveryFile)).ConfigureAwait(True)
					' A failed recovery gets one generic message, whereas the plain open maps each
					' result to its own text.
					If eRes <> Common.OpenProjectResult.ErrorNone Then
						lstr = Languages.Strings.ErrorRecoverProject
					End If
				ElseIf leRes = DialogResult.Cancel Then
					'we don't open
				ElseIf leRes = DialogResult.No Then
					'open it without recovery
					Utils.ShowStatusSync(ParentForm, Languages.Strings.StatusLoadingProject)
					Common.Workspace.DialogPath = IO.Path.GetDirectoryName(asFile)
					eRes = Await Task.Run(Function() CurrentWorkspace.CreateProject(asFile)).ConfigureAwait(True)
					' Known failures each get their own message, and any other non-success result
					' gets a generic one. ErrorNone leaves the message empty.
					Select Case eRes
						Case Common.OpenProjectResult.ErrorDiskFull
							lstr = Languages.Strings.OpenProjectDiskFull
						Case Common.OpenProjectResult.OldVersion
							lstr = Languages.Strings.OpenProjectErrorOld
						Case Common.OpenProjectResult.VeryOldVersion
							lstr = Languages.Strings.OpenProjectErrorNew
						Case Common.OpenProjectResult.ErrorNone
							lstr = ""
						Case Else
							lstr = Languages.Strings.ErrorLoadingProject
					End Select

				End If
			End Using
		Else
			If Not String.IsNullOrEmpty(astrRecoveryFile) Then
				Utils.ShowStatusSync(ParentForm, Languages.Strings.RecoveringProject)
				lstrFile = astrRecoveryFile
			Else
				Utils.ShowStatusSync(ParentForm, Languages.Strings.StatusLoadingProject)
				Common.Workspace.DialogPath = IO.Path.GetDirectoryName(asFile)
				lstrFile = asFile
			End If
			eRes = Await Task.Run(Function() CurrentWorkspace.CreateProject(lstrFile)).ConfigureAwait(True)
			Select Case eRes
				Case Common.OpenProjectResult.ErrorDiskFull
					lstr = Languages.Strings.OpenProjectDiskFull
				Case Common.OpenProjectResult.OldVersion
					lstr = Languages.Strings.OpenProjectErrorOld
				Case Common.OpenProjectResult.VeryOldVersion
					lstr = Languages.Strings.OpenProjectErrorNew
				Case Common.OpenProjectResult.ErrorNone
					lstr = ""
				Case Else
					lstr = Languages.Strings.ErrorLoadingProject
			End Select
		End If
		' On success, the maps are built under a status message. On failure, the status is hidden
		' and a message appears only when one was chosen. The callers shown here await this method
		' but do not read its result.
		If eRes = Common.OpenProjectResult.ErrorNone Then
			Utils.ShowStatusSync(ParentForm, Languages.Strings.CreatingMaps)
			CurrentWorkspace.NotifyLoad()
			Utils.HideStatus()
			Return True
		Else
			Utils.HideStatus()
			If lstr.Length > 0 Then
				LORDATIX.UI.Win.WindowsUtils.ShowMessageBox(Me, lstr, Languages.Strings.AppName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
			End If
			Return False
		End If
	End Function

End Class
