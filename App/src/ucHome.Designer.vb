Namespace Norrilia.WinForms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucHome
	Inherits Norrilia.WinForms.IContentControl

	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If components IsNot Nothing Then
				components.Dispose()
			End If

			If tbbNew IsNot Nothing Then
				tbbNew.Dispose()
			End If

			If tbbOpen IsNot Nothing Then
				tbbOpen.Dispose()
			End If

			If tbbClear IsNot Nothing Then
				tbbClear.Dispose()
			End If
		End If

		MyBase.Dispose(disposing)
	End Sub

	'Required by the Control Designer
	Private components As System.ComponentModel.IContainer

	' NOTE: The following procedure is required by the Control Designer
	' It can be modified using the Control Designer.
	' Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Me.pnlOpenProject = New DevExpress.XtraEditors.PanelControl
		Me.pnlRecentProjects = New System.Windows.Forms.Panel
		Me.lblOpen = New System.Windows.Forms.Label
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.mnuRecent = New System.Windows.Forms.ContextMenuStrip(Me.components)
		Me.mnuRecentOpenFolder = New System.Windows.Forms.ToolStripMenuItem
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
		Me.pnlOpenProject.Location = New System.Drawing.Point(2, 3)
		Me.pnlOpenProject.Name = "pnlOpenProject"
		Me.pnlOpenProject.Size = New System.Drawing.Size(646, 590)
		Me.pnlOpenProject.TabIndex = 1
		'
		'pnlRecentProjects
		'
		Me.pnlRecentProjects.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.pnlRecentProjects.AutoScroll = True
		Me.pnlRecentProjects.Location = New System.Drawing.Point(5, 34)
		Me.pnlRecentProjects.Name = "pnlRecentProjects"
		Me.pnlRecentProjects.Size = New System.Drawing.Size(636, 551)
		Me.pnlRecentProjects.TabIndex = 0
		'
		'lblOpen
		'
		Me.lblOpen.AutoSize = True
		Me.lblOpen.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblOpen.Location = New System.Drawing.Point(5, 5)
		Me.lblOpen.Name = "lblOpen"
		Me.lblOpen.Size = New System.Drawing.Size(74, 23)
		Me.lblOpen.TabIndex = 2
		Me.lblOpen.Text = "lblOpen"
		'
		'mnuRecent
		'
		Me.mnuRecent.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRecentOpenFolder})
		Me.mnuRecent.Name = "mnuRecent"
		Me.mnuRecent.Size = New System.Drawing.Size(218, 26)
		Me.mnuRecent.Text = "mnuRecent"
		'
		'mnuRecentOpenFolder
		'
		Me.mnuRecentOpenFolder.Name = "mnuRecentOpenFolder"
		Me.mnuRecentOpenFolder.Size = New System.Drawing.Size(217, 22)
		Me.mnuRecentOpenFolder.Text = "mnuRecentOpenFolder"
		'
		'ucHome
		'
		Me.AllowDrop = True
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.Controls.Add(Me.pnlOpenProject)
		Me.Name = "ucHome"
		Me.Padding = New System.Windows.Forms.Padding(2, 3, 2, 3)
		Me.Size = New System.Drawing.Size(650, 596)
		CType(Me.pnlOpenProject, System.ComponentModel.ISupportInitialize).EndInit()
		Me.pnlOpenProject.ResumeLayout(False)
		Me.pnlOpenProject.PerformLayout()
		Me.mnuRecent.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub
	Private WithEvents lblOpen As System.Windows.Forms.Label
	Private WithEvents pnlOpenProject As DevExpress.XtraEditors.PanelControl
	Private WithEvents ToolTip1 As System.Windows.Forms.ToolTip
	Private WithEvents mnuRecent As System.Windows.Forms.ContextMenuStrip
	Private WithEvents mnuRecentOpenFolder As System.Windows.Forms.ToolStripMenuItem
	Private WithEvents pnlRecentProjects As System.Windows.Forms.Panel

End Class
End Namespace
