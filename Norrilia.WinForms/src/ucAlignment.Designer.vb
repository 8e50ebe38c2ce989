<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucAlignment
    Inherits IContentControl

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.tvAlignment = New System.Windows.Forms.TreeView()
        Me.mnuTreeViewContextDummy = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.SplitContainerControl1 = New DevExpress.XtraEditors.SplitContainerControl()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.lblRegions = New System.Windows.Forms.Label()
        Me.lvRegions = New System.Windows.Forms.ListView()
        Me.hostMap = New System.Windows.Forms.Integration.ElementHost()
        CType(Me.SplitContainerControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainerControl1.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'tvAlignment
        '
        Me.tvAlignment.AllowDrop = True
        Me.tvAlignment.BackColor = System.Drawing.Color.White
        Me.tvAlignment.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tvAlignment.ContextMenuStrip = Me.mnuTreeViewContextDummy
        Me.tvAlignment.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvAlignment.HideSelection = False
        Me.tvAlignment.LabelEdit = True
        Me.tvAlignment.Location = New System.Drawing.Point(0, 0)
        Me.tvAlignment.Margin = New System.Windows.Forms.Padding(0)
        Me.tvAlignment.Name = "tvAlignment"
        Me.tvAlignment.Size = New System.Drawing.Size(250, 558)
        Me.tvAlignment.TabIndex = 0
        '
        'mnuTreeViewContextDummy
        '
        Me.mnuTreeViewContextDummy.Name = "mnuContextDummy"
        Me.mnuTreeViewContextDummy.Size = New System.Drawing.Size(61, 4)
        '
        'SplitContainerControl1
        '
        Me.SplitContainerControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainerControl1.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainerControl1.Name = "SplitContainerControl1"
        '
        'SplitContainerControl1.Panel1
        '
        Me.SplitContainerControl1.Panel1.Controls.Add(Me.tvAlignment)
        Me.SplitContainerControl1.Panel1.Text = "Panel1"
        '
        'SplitContainerControl1.Panel2
        '
        Me.SplitContainerControl1.Panel2.Controls.Add(Me.SplitContainer1)
        Me.SplitContainerControl1.Panel2.Text = "Panel2"
        Me.SplitContainerControl1.Size = New System.Drawing.Size(584, 558)
        Me.SplitContainerControl1.SplitterPosition = 250
        Me.SplitContainerControl1.TabIndex = 0
        Me.SplitContainerControl1.Text = "SplitContainerControl1"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblRegions)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lvRegions)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.hostMap)
        Me.SplitContainer1.Size = New System.Drawing.Size(329, 558)
        Me.SplitContainer1.SplitterDistance = 150
        Me.SplitContainer1.TabIndex = 1
        '
        'lblRegions
        '
        Me.lblRegions.AutoSize = True
        Me.lblRegions.Location = New System.Drawing.Point(3, 0)
        Me.lblRegions.Name = "lblRegions"
        Me.lblRegions.Size = New System.Drawing.Size(56, 13)
        Me.lblRegions.TabIndex = 0
        Me.lblRegions.Text = "lblRegions"
        '
        'lvRegions
        '
        Me.lvRegions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvRegions.FullRowSelect = True
        Me.lvRegions.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvRegions.LabelEdit = True
        Me.lvRegions.LabelWrap = False
        Me.lvRegions.Location = New System.Drawing.Point(0, 16)
        Me.lvRegions.MultiSelect = False
        Me.lvRegions.Name = "lvRegions"
        Me.lvRegions.ShowGroups = False
        Me.lvRegions.Size = New System.Drawing.Size(329, 132)
        Me.lvRegions.TabIndex = 1
        Me.lvRegions.UseCompatibleStateImageBehavior = False
        Me.lvRegions.View = System.Windows.Forms.View.Details
        '
        'hostMap
        '
        Me.hostMap.Dock = System.Windows.Forms.DockStyle.Fill
        Me.hostMap.Location = New System.Drawing.Point(0, 0)
        Me.hostMap.Name = "hostMap"
        Me.hostMap.Size = New System.Drawing.Size(329, 404)
        Me.hostMap.TabIndex = 3
        Me.hostMap.Child = Nothing
        '
        'ucAlignment
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SplitContainerControl1)
        Me.Name = "ucAlignment"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.Size = New System.Drawing.Size(590, 564)
        CType(Me.SplitContainerControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerControl1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents tvAlignment As System.Windows.Forms.TreeView
    Private WithEvents SplitContainerControl1 As DevExpress.XtraEditors.SplitContainerControl
    Private WithEvents mnuTreeViewContextDummy As System.Windows.Forms.ContextMenuStrip
    Private WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Private WithEvents lblRegions As System.Windows.Forms.Label
    Private WithEvents lvRegions As System.Windows.Forms.ListView
    Private WithEvents hostMap As System.Windows.Forms.Integration.ElementHost
End Class
