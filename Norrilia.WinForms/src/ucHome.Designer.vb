<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ucHome
	Inherits IContentControl

	'UserControl overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()>
	Protected Overrides Sub Dispose(disposing As Boolean)
		If disposing Then
			If components IsNot Nothing Then
				components.Dispose()
			End If
			If tbbNew IsNot Nothing Then tbbNew.Dispose()
			If tbbOpen IsNot Nothing Then tbbOpen.Dispose()
			If tbbClear IsNot Nothing Then tbbClear.Dispose()
		End If
		MyBase.Dispose(disposing)
	End Sub

	Private WithEvents lblOpen As Label
	Private WithEvents pnlOpenProject As DevExpress.XtraEditors.PanelControl
	Private WithEvents ToolTip1 As ToolTip
	Private WithEvents mnuRecent As ContextMenuStrip
	Private WithEvents mnuRecentOpenFolder As ToolStripMenuItem
	Private WithEvents pnlRecentProjects As Panel

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Me.pnlOpenProject = New DevExpress.XtraEditors.PanelControl()
		Me.pnlRecentProjects = New System.Windows.Forms.Panel()
		Me.lblOpen = New System.Windows.Forms.Label()
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.mnuRecent = New System.Windows.Forms.ContextMenuStrip(Me.components)
		Me.mnuRecentOpenFolder = New System.Windows.Forms.ToolStripMenuItem()
		CType(Me.pnlOpenProject, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.pnlOpenProject.SuspendLayout()
		Me.mnuRecent.SuspendLayout()
		Me.SuspendLayout()
		'
		'pnlOpenProject
		'
		Me.pnlOpenProject.Controls.Add(Me.pnlRecentProjects)
		Me.pnlOpenProject.Controls.Add(Me.lblOpen)
		Me.pnlOpenProject.Dock = System.Windows.Forms.DockStyle.Fill
		Me.pnlOpenProject.Location = New System.Drawing.Point(3, 5)
		Me.pnlOpenProject.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.pnlOpenProject.Name = "pnlOpenProject"
		Me.pnlOpenProject.Size = New System.Drawing.Size(969, 907)
		Me.pnlOpenProject.TabIndex = 1
		'
		'pnlRecentProjects
		'
		Me.pnlRecentProjects.AutoScroll = True
		Me.pnlRecentProjects.Dock = System.Windows.Forms.DockStyle.Fill
		Me.pnlRecentProjects.Location = New System.Drawing.Point(2, 21)
		Me.pnlRecentProjects.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.pnlRecentProjects.Name = "pnlRecentProjects"
		Me.pnlRecentProjects.Size = New System.Drawing.Size(965, 884)
		Me.pnlRecentProjects.TabIndex = 0
		'
		'lblOpen
		'
		Me.lblOpen.AutoSize = True
		Me.lblOpen.Dock = System.Windows.Forms.DockStyle.Top
		Me.lblOpen.Location = New System.Drawing.Point(2, 2)
		Me.lblOpen.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.lblOpen.Name = "lblOpen"
		Me.lblOpen.Size = New System.Drawing.Size(64, 19)
		Me.lblOpen.TabIndex = 2
		Me.lblOpen.Text = "lblOpen"
		'
		'mnuRecent
		'
		Me.mnuRecent.ImageScalingSize = New System.Drawing.Size(24, 24)
		Me.mnuRecent.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRecentOpenFolder})
		Me.mnuRecent.Name = "mnuRecent"
		Me.mnuRecent.Size = New System.Drawing.Size(267, 36)
		Me.mnuRecent.Text = "mnuRecent"
		'
		'mnuRecentOpenFolder
		'
		Me.mnuRecentOpenFolder.Name = "mnuRecentOpenFolder"
		Me.mnuRecentOpenFolder.Size = New System.Drawing.Size(266, 32)
		Me.mnuRecentOpenFolder.Text = "mnuRecentOpenFolder"
		'
		'ucHome
		'
		Me.AllowDrop = True
		Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.Controls.Add(Me.pnlOpenProject)
		Me.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
		Me.Name = "ucHome"
		Me.Padding = New System.Windows.Forms.Padding(3, 5, 3, 5)
		Me.Size = New System.Drawing.Size(975, 917)
		CType(Me.pnlOpenProject, System.ComponentModel.ISupportInitialize).EndInit()
		Me.pnlOpenProject.ResumeLayout(False)
		Me.pnlOpenProject.PerformLayout()
		Me.mnuRecent.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub

End Class
