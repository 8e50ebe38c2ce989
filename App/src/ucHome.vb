' Drives the start page: a ribbon group with New, Open and Clear buttons, plus a panel of links to
' recently used projects. Files can arrive from the Open dialog, from drag and drop or from a
' recent link. A project file among them goes to OpenProject, and other files go to ImportFiles,
' whose window hands off to AddFilesClosedHandler when it closes. Creating, importing or
' successfully opening a project ends with CurrentWorkspace.NotifyLoad inside a status display.
' Initialize must run before Show or Hide, because it builds the RibbonPageGroup that they toggle.
Option Strict On

Imports Norrilia.Common
Imports LORDATIX.Collections
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports Norrilia.WPFContent
Imports Norrilia.Languages
Imports LORDATIX.UI.Win

Namespace Norrilia.WinForms
Friend NotInheritable Class ucHome
	Inherits Norrilia.WinForms.IContentControl
	''' <summary>
	''' Passed to every trace call so that log entries identify this control.
	''' </summary>
	Const csName As String = "ucHome"

	''' <summary>
	''' Every handler that creates, imports or opens a project dereferences this, so it must be set
	''' before the user can click anything.
	''' </summary>
	Friend Property CurrentWorkspace As Workspace

	''' <summary>
	''' Being ReadOnly, this cannot be declared WithEvents, so its click handler is attached in the
	''' constructor rather than with Handles.
	''' </summary>
	Private ReadOnly Property tbbNew As BarButtonItem
	Private WithEvents tbbOpen As BarButtonItem
	Private WithEvents tbbClear As BarButtonItem


	Sub New()
	
		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		tbbNew = New BarButtonItem()
		tbbOpen = New BarButtonItem()
		tbbClear = New BarButtonItem()

		' Only tbbNew needs this; tbbOpen and tbbClear are WithEvents fields whose handlers use
		' Handles clauses.
		AddHandler tbbNew.ItemClick, AddressOf tbbNew_ItemClick
	End Sub

	Private Sub lnkRecentProject_MouseDown(sender As Object, e As MouseEventArgs)
		' MouseDown fires before the context menu opens, so the Tag holds the RecentProject under
		' the cursor for "open file location".
		mnuRecentOpenFolder.Tag = DirectCast(sender, LinkLabel).Links(0).LinkData
	End Sub

	''' <summary>
	''' Explorer's /select switch opens the containing folder with the file highlighted. The path is
	''' quoted so that spaces survive, and a failed launch is only logged.
	''' </summary>
	Private Sub mnuRecentOpenFolder_Click(sender As Object, e As EventArgs) Handles mnuRecentOpenFolder.Click
		Dim lsFilePath = DirectCast(mnuRecentOpenFolder.Tag, RecentProject).OriginalPath

		Try
			Process.Start("explorer.exe", "/select,""" & lsFilePath & """")
		Catch ex As Exception
			Workspace.EventLog.AddError(ex)
		End Try
	End Sub

	''' <summary>
	''' Empties and persists the recent list, then removes the links. The button stays disabled
	''' until UpdateData finds entries again.
	''' </summary>
	Private Sub tbbClear_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles tbbClear.ItemClick
		Workspace.EventLog.AddTrace(csName, "tbbClear_ItemClick")

		Workspace.Options.ProjectList.Clear()
		Workspace.Options.Save()

		WindowsUtils.ClearControls(pnlRecentProjects.Controls)

		tbbClear.Enabled = False
	End Sub

	''' <summary>
	''' CreateProject runs before the chosen name is checked, so cancelling the save dialog still
	''' leaves a new, unsaved project, which is then loaded. With "C:\data\Site A.vetaproj",
	''' ProjectName becomes "Site A" and the save runs on the UI thread.
	''' </summary>
	Private Sub tbbNew_ItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs)
		Workspace.EventLog.AddTrace(csName, "tbbNew_ItemClick")

		Dim lsFile = AskFileSaveName(Me, ".vetaproj", "Norrilia Project (*.vetaproj)|*.vetaproj", String.Empty)
		CurrentWorkspace.CreateProject()

		If lsFile.Length = 0 Then
			ShowStatusSync(ParentForm, Strings.CreatingMaps)
			CurrentWorkspace.NotifyLoad()
			HideStatus()
			Exit Sub
		End If

		CurrentWorkspace.Project.ProjectName.SetValue(IO.Path.GetFileNameWithoutExtension(lsFile))

		ShowStatusSync(ParentForm, Strings.SavingProject)

		' Only SaveResult.Failed counts as failure, and it is reported after the project has been
		' loaded anyway.
		Dim lbOK As Boolean = (CurrentWorkspace.Project.Save(lsFile) <> SaveResult.Failed)

		UpdateStatus(Strings.CreatingMaps)
		CurrentWorkspace.NotifyLoad()
		HideStatus()

		If Not lbOK Then
			System.Windows.MessageBox.Show(Strings.ErrorSavingProject, Strings.AppName, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
		End If
	End Sub

	Private Sub ucHome_DragOver(sender As Object, e As DragEventArgs) Handles Me.DragOver
		' Shows the copy cursor as soon as one dropped file has a supported extension, compared in
		' upper case so that "a.Csv" matches. Otherwise Effect is left as it was.
		If e.Data.GetDataPresent(DataFormats.FileDrop) Then
			Dim laFiles() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())

			For Each llrFile In laFiles
				Dim lsExtension As String = IO.Path.GetExtension(llrFile).ToUpperInvariant

				Select Case lsExtension
					Case ".PLN", ".CSV", ".CSVA", ".CSVR", ".GZ", ".LOG", ".TDS", ".TXT", ".VEXP", ".PAVEPROJ", ".ZIP", ".VETAPROJ", ".VETAIMPORT"
						e.Effect = DragDropEffects.Copy

						Exit Sub
				End Select
			Next
		End If
	End Sub
	Private Sub ucHome_Resize(sender As Object, e As System.EventArgs) Handles MyBase.Resize
		Invalidate()
	End Sub

	''' <summary>
	''' Hides the ribbon group together with the control, mirroring Show.
	''' </summary>
	Public Overrides Sub Hide()
		RibbonPageGroup.Visible = False

		Visible = False
	End Sub

	Private Sub ImportFiles(aoFiles As IList(Of String))
		' The window is shown modeless and owned by ParentForm; everything after the user's choice
		' happens in AddFilesClosedHandler.
		Dim loVM = New AddFilesVM(CurrentWorkspace, aoFiles)
		Dim loV = New AddFilesV With {.DataContext = loVM}

		AddHandler loV.Closed, AddressOf AddFilesClosedHandler
		loV.Show(ParentForm)
	End Sub

	''' <summary>
	''' Configures the three buttons and the group. Resources are loaded here rather than in the
	''' constructor.
	''' </summary>
	Public Overrides Sub Initialize(ByVal aoRibbon As DevExpress.XtraBars.Ribbon.RibbonControl)
		tbbNew.ItemShortcut = New BarShortcut(Shortcut.CtrlN)
		tbbNew.LargeGlyph = LoadResourceAsImage("NewProject_32.png")
		tbbNew.LargeWidth = 64
		tbbNew.RibbonStyle = RibbonItemStyles.Large

		tbbClear.LargeGlyph = LoadResourceAsImage("ClearFiles_32.png")
		tbbClear.LargeWidth = 64
		tbbClear.RibbonStyle = RibbonItemStyles.Large

		tbbOpen.LargeGlyph = LoadResourceAsImage("Open_32.png")
		tbbOpen.LargeWidth = 64
		tbbOpen.RibbonStyle = RibbonItemStyles.Large

		RibbonPageGroup.AllowMinimize = False
		RibbonPageGroup.Name = "home"
		RibbonPageGroup.ShowCaptionButton = False
		RibbonPageGroup.Visible = False
		RibbonPageGroup.AllowTextClipping = False

		' Index 0 puts the group first on the ribbon's first page; it stays hidden until Show.
		aoRibbon.Pages(0).Groups.Insert(0, RibbonPageGroup)

		RibbonPageGroup.ItemLinks.Add(tbbNew)
		RibbonPageGroup.ItemLinks.Add(tbbOpen)
		RibbonPageGroup.ItemLinks.Add(tbbClear)

		SetLanguage()
	End Sub

	''' <summary>
	''' Rereads every caption from Strings, so calling it again applies a language change.
	''' </summary>
	Public Overrides Sub SetLanguage()
		RibbonPageGroup.Text = Strings.GettingStarted

		tbbNew.Caption = Strings.NewProject

		tbbOpen.Caption = Strings.Open
		tbbOpen.Hint = Strings.OpenHint
		tbbClear.Caption = Strings.ClearFiles

		lblOpen.Text = Strings.RecentProjects
		mnuRecentOpenFolder.Text = Strings.OpenFileLocation
	End Sub

	Public Overrides Sub Show(ByVal aoRibbon As DevExpress.XtraBars.Ribbon.RibbonControl)
		' The recent-project list is rebuilt before the control becomes visible.
		UpdateData(Nothing)

		RibbonPageGroup.Visible = True

		Visible = True
	End Sub

	Public Overrides Sub ClearData()
	
	End Sub

	Public Overrides Sub UpdateData(ByVal aoProject As Common.Project)
		If Visible Then
			Return
		End If
		Dim llr As LinkLabel = Nothing
		Dim lnI As Integer

		pnlRecentProjects.SuspendLayout()

		' The loop runs backwards because disposing a child control removes it from Controls and
		' shifts the later indices. Each link was given its own font and image, so those are
		' disposed as well.
		For lnI = pnlRecentProjects.Controls.Count - 1 To 0 Step -1
			llr = DirectCast(pnlRecentProjects.Controls(lnI),  LinkLabel)

			RemoveHandler llr.LinkClicked, AddressOf lnkRecentProject_LinkClicked
			RemoveHandler llr.MouseDown, AddressOf lnkRecentProject_MouseDown
			Dim loFont As Font = llr.Font
			Dim loImage As Image = llr.Image
			llr.Dispose()
			loFont.Dispose()
			If loImage IsNot Nothing Then
				loImage.Dispose()
			End If
		Next

		' The workspace tidies the recent list before it is read back from Options.
		CurrentWorkspace.CleanRecentProjects()
		For Each lopj In New CollectionReverseEnumerator(Of RecentProject)(Workspace.Options.ProjectList)
			Try
				llr = New LinkLabel

				llr.AutoSize = True
				llr.Image = LoadResourceAsImage("File_16.png")
				llr.ImageAlign = ContentAlignment.MiddleLeft
				llr.Padding = New Padding(16, 2, 0, 0)

				' Size 12 in the family of the label's default font.
				llr.Font = New Font(llr.Font.FontFamily, 12)
				llr.LinkBehavior = LinkBehavior.HoverUnderline
				' A recent entry with no path is shown as "Unsaved project", and its tooltip is
				' empty.
				If lopj.OriginalPath.Length = 0 Then
					llr.Text = "Unsaved project"
				Else
					llr.Text = IO.Path.GetFileNameWithoutExtension(lopj.OriginalPath)
				End If

				llr.ContextMenuStrip = mnuRecent
				ToolTip1.SetToolTip(llr, lopj.OriginalPath)
				' The LinkClicked and MouseDown handlers read the RecentProject back from here.
				llr.Links(0).LinkData = lopj

				AddHandler llr.LinkClicked, AddressOf lnkRecentProject_LinkClicked
				AddHandler llr.MouseDown, AddressOf lnkRecentProject_MouseDown

				' With Dock Top, each newly added link is laid out above the earlier ones, so the
				' first entry the enumerator yields ends up at the bottom.
				llr.Dock = DockStyle.Top
				pnlRecentProjects.Controls.Add(llr)
			Catch ex As Exception
				' A link that fails during setup is disposed, and the remaining entries are still
				' added.
				If llr IsNot Nothing Then
					llr.Dispose()
				End If
			End Try
		Next

		' Clear is offered only while the saved list has entries.
		tbbClear.Enabled = Workspace.Options.ProjectList.Count <> 0

		pnlRecentProjects.ResumeLayout()
	End Sub

	Private Async Sub lnkRecentProject_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs)

		' Only left-button activation opens a project; the right button is left for the context
		' menu.
		If e.Button <> System.Windows.Forms.MouseButtons.Left Then
			Return
		End If

		Workspace.EventLog.AddTrace(csName, "lnkRecentProject_LinkClicked")

		' e.Link carries this link's RecentProject for both mouse and keyboard activation.
		Dim loItem = DirectCast(e.Link.LinkData, RecentProject)

		Await OpenProject(loItem.OriginalPath).ConfigureAwait(False)
	End Sub


	''' <summary>
	''' Lets the user pick several supported files. A project file takes priority over importing.
	''' </summary>
	Private Async Sub tbbOpen_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles tbbOpen.ItemClick
		Workspace.EventLog.AddTrace(csName, "tbbOpen_ItemClick")

		Using ofdOpen As New OpenFileDialog
			ofdOpen.InitialDirectory = Workspace.DialogPath
			ofdOpen.Multiselect = True
			ofdOpen.Filter = "Supported files (*.vetaproj;*.vetaimport;*.csv;*.csva;*.csvr;*.gz;*.log;*.paveproj;*.pln;*.tds;*.txt;*.vexp;*.zip)|*.vetaproj;*.vetaimport;*.csv;*.csva;*.csvr;*.gz;*.log;*.paveproj;*.pln;*.tds;*.txt;*.vexp;*.zip|Norrilia Project (*.vetaproj)|*.vetaproj|Machine Data (*.csv;*.csva;*.csvr;*.gz;*.log;*.paveproj;*.pln;*.tds;*.txt;*.vexp;*.zip)|*.csv;*.csva;*.csvr;*.gz;*.log;*.paveproj;*.pln;*.tds;*.txt;*.vexp;*.zip"

			If ofdOpen.ShowDialog <> Windows.Forms.DialogResult.OK Then
				Return
			End If

			Dim lstrSelectedFiles As New List(Of String)(ofdOpen.FileNames)
			' After sorting, the same selection always resolves to the same project file.
			lstrSelectedFiles.Sort()
			' The folder is taken from the first selected name, and all selected files share it.
			Workspace.DialogPath = IO.Path.GetDirectoryName(ofdOpen.FileNames(0))

			' For example, selecting b.csv and a.vetaproj opens a.vetaproj and ignores b.csv.
			' Without a project file, all the files are imported.
			If lstrSelectedFiles.Any(Function(item) item.EndsWith(".vetaproj", StringComparison.OrdinalIgnoreCase)) Then
				Await OpenProject(lstrSelectedFiles.First(Function(item) item.EndsWith(".vetaproj", StringComparison.OrdinalIgnoreCase))).ConfigureAwait(False)
			Else
				ImportFiles(lstrSelectedFiles)
			End If
		End Using
	End Sub
	Private Async Sub ucHome_DragDrop(sender As Object, e As DragEventArgs) Handles Me.DragDrop
		Workspace.EventLog.AddTrace(csName, "ucHome_DragDrop")

		ParentForm.Activate()

		Dim lafilesDropped() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
		Array.Sort(lafilesDropped)
		' Same rule as the Open button: the first project file after sorting wins, and the other
		' dropped files are ignored.
		Dim lsFile As String = lafilesDropped.FirstOrDefault(Function(item) item.EndsWith(".VETAPROJ", StringComparison.OrdinalIgnoreCase))
		If String.IsNullOrEmpty(lsFile) Then
			' BeginInvoke queues the import on the message loop, so it runs after this drop
			' handler returns.
			BeginInvoke(New Action(Of IList(Of String))(AddressOf Me.ImportFiles), New List(Of String)(lafilesDropped))
		Else
			Await OpenProject(lsFile).ConfigureAwait(False)
		End If
	End Sub
	''' <summary>
	''' Runs when the add-files window closes, and finishes the import according to the choices in
	''' its view model.
	''' </summary>
	Private Async Sub AddFilesClosedHandler(sender As Object, e As EventArgs)
		Dim lsFile As String = String.Empty

		Dim vm As AddFilesVM = TryCast(TryCast(sender, AddFilesV)?.DataContext, AddFilesVM)

		If vm Is Nothing Then
			Return
		End If

		' Cancelling discards the project the import started, if one exists.
		If vm.Canceled Then
			If CurrentWorkspace.Project Is Nothing Then
				Return
			End If

			CurrentWorkspace.CloseProject()
			Return
		End If

		' The next file dialog starts in the folder of the first imported file.
		Workspace.DialogPath = IO.Path.GetDirectoryName(vm.SourceFilePaths.First)

		If vm.SaveProject Then
			lsFile = AskFileSaveName(Me, ".vetaproj", "Norrilia Project (*.vetaproj)|*.vetaproj", String.Empty)
		End If

		' If saving was not requested or the save dialog was cancelled, the imported data is
		' loaded as an unsaved project.
		If lsFile.Length = 0 Then
			ShowStatusSync(ParentForm, Strings.CreatingMaps)
			CurrentWorkspace.NotifyLoad()
			HideStatus()

			Return
		End If

		CurrentWorkspace.Project.ProjectName.SetValue(IO.Path.GetFileNameWithoutExtension(lsFile))

		ShowStatusSync(ParentForm, Strings.SavingProject)

		' The save runs on the thread pool. ConfigureAwait(True) resumes on the UI thread, which
		' the status calls and NotifyLoad use.
		Dim lbOK = Await Task.Run(Function() CurrentWorkspace.Project.Save(lsFile)).ConfigureAwait(True)

		UpdateStatus(Strings.CreatingMaps)
		CurrentWorkspace.NotifyLoad()
		HideStatus()

		If lbOK = SaveResult.Failed Then
			System.Windows.MessageBox.Show(Strings.ErrorSavingProject, Strings.AppName, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
		End If
	End Sub

	''' <summary>
	''' Opens a project file, offering recovery when its recent entry holds a recovery folder, and
	''' returns True only when loading succeeded. Example: a path with no recent entry, or one with
	''' an empty recovery folder, takes the first branch and loads the file directly.
	''' </summary>
	Private Async Function OpenProject(ByVal asFile As String) As Task(Of Boolean)
		Dim lsRecoveryFolder As String = String.Empty
		Dim lsRecoverFile As String = String.Empty
		Dim loResult As OpenProjectResult
		Dim msg As String = String.Empty

		Dim item = Workspace.Options.ProjectList.ItemByFile(asFile)
		If item IsNot Nothing Then
			lsRecoveryFolder = item.RecoveryFolder
		End If

		' The first branch covers no recovery data, or an empty path. With an empty path and a
		' recovery folder, the folder is loaded as a recovery.
		If String.IsNullOrEmpty(asFile) OrElse String.IsNullOrEmpty(lsRecoveryFolder) Then
			If String.IsNullOrEmpty(lsRecoveryFolder) = False Then
				ShowStatusSync(ParentForm, Strings.RecoveringProject)
				lsRecoverFile = lsRecoveryFolder
			Else
				ShowStatusSync(ParentForm, Strings.StatusLoadingProject)
				Workspace.DialogPath = IO.Path.GetDirectoryName(asFile)
				lsRecoverFile = asFile
			End If

			' Loading runs off the UI thread; each failure result is mapped to its own message.
			loResult = Await Task.Run(Function() CurrentWorkspace.CreateProject(lsRecoverFile)).ConfigureAwait(True)

			Select Case loResult
				Case OpenProjectResult.OldVersion
					msg = Strings.OpenProjectErrorOld
				Case OpenProjectResult.NewVersion
					msg = Strings.OpenProjectErrorNew
				Case OpenProjectResult.DiskFull
					msg = Strings.OpenProjectDiskFull
				Case OpenProjectResult.Loaded
					msg = ""
				Case Else
					msg = Strings.ErrorLoadingProject
			End Select

		Else
			' Both a file and recovery data exist, so the user chooses. Recover loads the recovery
			' folder, Discard loads the file, and Cancel does neither.
			Using mbDlg As New MessageBoxEx
				mbDlg.Message = "A previous version of a project with this name was found. Attempt to recover?"
				mbDlg.AddButton("Recover", Windows.Forms.DialogResult.Yes)
				mbDlg.AddButton("Discard", Windows.Forms.DialogResult.No)
				mbDlg.AddButton(Strings.Cancel, Windows.Forms.DialogResult.Cancel)
				mbDlg.IconType = MessageBoxIcon.Exclamation
				mbDlg.Text = Strings.AppName

				Dim loDR = mbDlg.ShowDialog(ParentForm)

				If loDR = DialogResult.Yes Then
					ShowStatusSync(ParentForm, Strings.RecoveringProject)

					Workspace.DialogPath = IO.Path.GetDirectoryName(lsRecoveryFolder)
					loResult = Await Task.Run(Function() CurrentWorkspace.CreateProject(lsRecoveryFolder)).ConfigureAwait(True)

					If loResult <> OpenProjectResult.Loaded Then
						msg = Strings.ErrorRecoverProject
					End If
				ElseIf loDR = DialogResult.Cancel OrElse loDR <> DialogResult.No Then
				Else
					ShowStatusSync(ParentForm, Strings.StatusLoadingProject)
					Workspace.DialogPath = IO.Path.GetDirectoryName(asFile)
					loResult = Await Task.Run(Function() CurrentWorkspace.CreateProject(asFile)).ConfigureAwait(True)

					Select Case loResult
						Case OpenProjectResult.OldVersion
							msg = Strings.OpenProjectErrorOld
						Case OpenProjectResult.NewVersion
							msg = Strings.OpenProjectErrorNew
						Case OpenProjectResult.DiskFull
							msg = Strings.OpenProjectDiskFull
						Case OpenProjectResult.Loaded
							msg = ""
						Case Else
							msg = Strings.ErrorLoadingProject
					End Select
				End If
			End Using
		End If

		' Maps are built only after a successful load. Otherwise the status is cleared and any
		' message is shown.
		If loResult = OpenProjectResult.Loaded Then
			ShowStatusSync(ParentForm, Strings.CreatingMaps)
			CurrentWorkspace.NotifyLoad()
			HideStatus()
			Return True
		Else
			HideStatus()

			If msg.Length > 0 Then
				WindowsUtils.ShowMessageBox(Me, msg, Strings.AppName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
			End If

			Return False
		End If
	End Function
End Class
End Namespace
