<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucAnalysisSetup
    Inherits Norrilia.WinForms.IAnalysisContent

    'Overrides dispose to clean up the component list.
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
        Me.lblRadius = New System.Windows.Forms.Label()
        Me.lblMinPaverStop = New System.Windows.Forms.Label()
        Me.tblLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.txtSublotLength = New System.Windows.Forms.TextBox()
        Me.lblSublotLength = New System.Windows.Forms.Label()
        Me.txtRadius = New System.Windows.Forms.TextBox()
        Me.grpAnalyses = New DevExpress.XtraEditors.GroupControl()
        Me.pnlAnalyses = New System.Windows.Forms.FlowLayoutPanel()
        Me.chkSublots = New System.Windows.Forms.CheckBox()
        Me.chkSemivariogram = New System.Windows.Forms.CheckBox()
        Me.grpMeasurements = New DevExpress.XtraEditors.GroupControl()
        Me.pnlMeasurements = New System.Windows.Forms.FlowLayoutPanel()
        Me.grpSources = New DevExpress.XtraEditors.GroupControl()
        Me.pnlSources = New System.Windows.Forms.FlowLayoutPanel()
        Me.chkRemovePaverStops = New System.Windows.Forms.CheckBox()
        Me.udMinPaverStop = New System.Windows.Forms.NumericUpDown()
        Me.pnlContent = New DevExpress.XtraEditors.PanelControl()
        Me.ttAnalysis = New System.Windows.Forms.ToolTip(Me.components)
        Me.errAnalysis = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.tblLayout.SuspendLayout()
        CType(Me.grpAnalyses, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpAnalyses.SuspendLayout()
        Me.pnlAnalyses.SuspendLayout()
        CType(Me.grpMeasurements, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpMeasurements.SuspendLayout()
        CType(Me.grpSources, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpSources.SuspendLayout()
        CType(Me.udMinPaverStop, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pnlContent, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlContent.SuspendLayout()
        CType(Me.errAnalysis, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblRadius
        '
        Me.lblRadius.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblRadius.AutoSize = True
        Me.lblRadius.Location = New System.Drawing.Point(4, 3)
        Me.lblRadius.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.lblRadius.Name = "lblRadius"
        Me.lblRadius.Size = New System.Drawing.Size(55, 23)
        Me.lblRadius.TabIndex = 0
        Me.lblRadius.Text = "lblRadius"
        Me.lblRadius.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblMinPaverStop
        '
        Me.lblMinPaverStop.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblMinPaverStop.AutoSize = True
        Me.lblMinPaverStop.Location = New System.Drawing.Point(4, 61)
        Me.lblMinPaverStop.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.lblMinPaverStop.Name = "lblMinPaverStop"
        Me.lblMinPaverStop.Size = New System.Drawing.Size(94, 23)
        Me.lblMinPaverStop.TabIndex = 6
        Me.lblMinPaverStop.Text = "lblMinPaverStop"
        Me.lblMinPaverStop.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tblLayout
        '
        Me.tblLayout.AutoSize = True
        Me.tblLayout.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tblLayout.ColumnCount = 2
        Me.tblLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tblLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tblLayout.Controls.Add(Me.txtSublotLength, 1, 2)
        Me.tblLayout.Controls.Add(Me.lblSublotLength, 0, 2)
        Me.tblLayout.Controls.Add(Me.txtRadius, 1, 0)
        Me.tblLayout.Controls.Add(Me.grpAnalyses, 0, 7)
        Me.tblLayout.Controls.Add(Me.grpMeasurements, 0, 6)
        Me.tblLayout.Controls.Add(Me.lblMinPaverStop, 0, 3)
        Me.tblLayout.Controls.Add(Me.lblRadius, 0, 0)
        Me.tblLayout.Controls.Add(Me.grpSources, 0, 5)
        Me.tblLayout.Controls.Add(Me.chkRemovePaverStops, 0, 4)
        Me.tblLayout.Controls.Add(Me.udMinPaverStop, 1, 3)
        Me.tblLayout.Location = New System.Drawing.Point(5, 5)
        Me.tblLayout.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tblLayout.MinimumSize = New System.Drawing.Size(262, 0)
        Me.tblLayout.Name = "tblLayout"
        Me.tblLayout.RowCount = 8
        Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblLayout.Size = New System.Drawing.Size(262, 252)
        Me.tblLayout.TabIndex = 0
        '
        'txtSublotLength
        '
        Me.txtSublotLength.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSublotLength.Location = New System.Drawing.Point(184, 32)
        Me.txtSublotLength.Name = "txtSublotLength"
        Me.txtSublotLength.Size = New System.Drawing.Size(75, 23)
        Me.txtSublotLength.TabIndex = 5
        Me.txtSublotLength.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblSublotLength
        '
        Me.lblSublotLength.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblSublotLength.AutoSize = True
        Me.lblSublotLength.Location = New System.Drawing.Point(4, 32)
        Me.lblSublotLength.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.lblSublotLength.Name = "lblSublotLength"
        Me.lblSublotLength.Size = New System.Drawing.Size(91, 23)
        Me.lblSublotLength.TabIndex = 4
        Me.lblSublotLength.Text = "lblSublotLength"
        Me.lblSublotLength.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtRadius
        '
        Me.txtRadius.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtRadius.Location = New System.Drawing.Point(184, 3)
        Me.txtRadius.Name = "txtRadius"
        Me.txtRadius.Size = New System.Drawing.Size(75, 23)
        Me.txtRadius.TabIndex = 1
        Me.txtRadius.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'grpAnalyses
        '
        Me.grpAnalyses.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpAnalyses.AutoSize = True
        Me.tblLayout.SetColumnSpan(Me.grpAnalyses, 2)
        Me.grpAnalyses.Controls.Add(Me.pnlAnalyses)
        Me.grpAnalyses.Location = New System.Drawing.Point(3, 175)
        Me.grpAnalyses.Name = "grpAnalyses"
        Me.grpAnalyses.Size = New System.Drawing.Size(256, 74)
        Me.grpAnalyses.TabIndex = 11
        Me.grpAnalyses.Text = "grpAnalyses"
        '
        'pnlAnalyses
        '
        Me.pnlAnalyses.AutoSize = True
        Me.pnlAnalyses.Controls.Add(Me.chkSublots)
        Me.pnlAnalyses.Controls.Add(Me.chkSemivariogram)
        Me.pnlAnalyses.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlAnalyses.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.pnlAnalyses.Location = New System.Drawing.Point(2, 21)
        Me.pnlAnalyses.Name = "pnlAnalyses"
        Me.pnlAnalyses.Padding = New System.Windows.Forms.Padding(3, 1, 0, 0)
        Me.pnlAnalyses.Size = New System.Drawing.Size(252, 51)
        Me.pnlAnalyses.TabIndex = 0
        Me.pnlAnalyses.WrapContents = False
        '
        'chkSublots
        '
        Me.chkSublots.AutoSize = True
        Me.chkSublots.Location = New System.Drawing.Point(6, 4)
        Me.chkSublots.Name = "chkSublots"
        Me.chkSublots.Size = New System.Drawing.Size(84, 19)
        Me.chkSublots.TabIndex = 0
        Me.chkSublots.Text = "chkSublots"
        Me.chkSublots.UseVisualStyleBackColor = True
        '
        'chkSemivariogram
        '
        Me.chkSemivariogram.AutoSize = True
        Me.chkSemivariogram.Location = New System.Drawing.Point(6, 29)
        Me.chkSemivariogram.Name = "chkSemivariogram"
        Me.chkSemivariogram.Size = New System.Drawing.Size(125, 19)
        Me.chkSemivariogram.TabIndex = 1
        Me.chkSemivariogram.Text = "chkSemivariogram"
        Me.chkSemivariogram.UseVisualStyleBackColor = True
        '
        'grpMeasurements
        '
        Me.grpMeasurements.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpMeasurements.AutoSize = True
        Me.tblLayout.SetColumnSpan(Me.grpMeasurements, 2)
        Me.grpMeasurements.Controls.Add(Me.pnlMeasurements)
        Me.grpMeasurements.Location = New System.Drawing.Point(3, 145)
        Me.grpMeasurements.Name = "grpMeasurements"
        Me.grpMeasurements.Size = New System.Drawing.Size(256, 24)
        Me.grpMeasurements.TabIndex = 10
        Me.grpMeasurements.Text = "grpMeasurements"
        '
        'pnlMeasurements
        '
        Me.pnlMeasurements.AutoSize = True
        Me.pnlMeasurements.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMeasurements.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.pnlMeasurements.Location = New System.Drawing.Point(2, 21)
        Me.pnlMeasurements.Name = "pnlMeasurements"
        Me.pnlMeasurements.Padding = New System.Windows.Forms.Padding(3, 1, 0, 0)
        Me.pnlMeasurements.Size = New System.Drawing.Size(252, 1)
        Me.pnlMeasurements.TabIndex = 0
        Me.pnlMeasurements.WrapContents = False
        '
        'grpSources
        '
        Me.grpSources.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpSources.AutoSize = True
        Me.tblLayout.SetColumnSpan(Me.grpSources, 2)
        Me.grpSources.Controls.Add(Me.pnlSources)
        Me.grpSources.Location = New System.Drawing.Point(3, 115)
        Me.grpSources.Name = "grpSources"
        Me.grpSources.Size = New System.Drawing.Size(256, 24)
        Me.grpSources.TabIndex = 9
        Me.grpSources.Text = "grpSources"
        '
        'pnlSources
        '
        Me.pnlSources.AutoSize = True
        Me.pnlSources.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlSources.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.pnlSources.Location = New System.Drawing.Point(2, 21)
        Me.pnlSources.Name = "pnlSources"
        Me.pnlSources.Padding = New System.Windows.Forms.Padding(3, 1, 0, 0)
        Me.pnlSources.Size = New System.Drawing.Size(252, 1)
        Me.pnlSources.TabIndex = 0
        Me.pnlSources.WrapContents = False
        '
        'chkRemovePaverStops
        '
        Me.chkRemovePaverStops.AutoSize = True
        Me.chkRemovePaverStops.Location = New System.Drawing.Point(7, 90)
        Me.chkRemovePaverStops.Margin = New System.Windows.Forms.Padding(7, 3, 3, 3)
        Me.chkRemovePaverStops.Name = "chkRemovePaverStops"
        Me.chkRemovePaverStops.Size = New System.Drawing.Size(146, 19)
        Me.chkRemovePaverStops.TabIndex = 8
        Me.chkRemovePaverStops.Text = "chkRemovePaverStops"
        Me.chkRemovePaverStops.UseVisualStyleBackColor = True
        '
        'udMinPaverStop
        '
        Me.udMinPaverStop.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.udMinPaverStop.Location = New System.Drawing.Point(185, 61)
        Me.udMinPaverStop.Maximum = New Decimal(New Integer() {60, 0, 0, 0})
        Me.udMinPaverStop.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.udMinPaverStop.Name = "udMinPaverStop"
        Me.udMinPaverStop.Size = New System.Drawing.Size(74, 23)
        Me.udMinPaverStop.TabIndex = 7
        Me.udMinPaverStop.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.udMinPaverStop.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'pnlContent
        '
        Me.pnlContent.Controls.Add(Me.tblLayout)
        Me.pnlContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlContent.Location = New System.Drawing.Point(0, 0)
        Me.pnlContent.Name = "pnlContent"
        Me.pnlContent.Size = New System.Drawing.Size(1048, 528)
        Me.pnlContent.TabIndex = 0
        '
        'ttAnalysis
        '
        Me.ttAnalysis.ShowAlways = True
        '
        'errAnalysis
        '
        Me.errAnalysis.ContainerControl = Me
        '
        'ucAnalysisSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.pnlContent)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Name = "ucAnalysisSetup"
        Me.Size = New System.Drawing.Size(1048, 528)
        Me.tblLayout.ResumeLayout(False)
        Me.tblLayout.PerformLayout()
        CType(Me.grpAnalyses, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpAnalyses.ResumeLayout(False)
        Me.grpAnalyses.PerformLayout()
        Me.pnlAnalyses.ResumeLayout(False)
        Me.pnlAnalyses.PerformLayout()
        CType(Me.grpMeasurements, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpMeasurements.ResumeLayout(False)
        Me.grpMeasurements.PerformLayout()
        CType(Me.grpSources, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpSources.ResumeLayout(False)
        Me.grpSources.PerformLayout()
        CType(Me.udMinPaverStop, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pnlContent, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlContent.ResumeLayout(False)
        Me.pnlContent.PerformLayout()
        CType(Me.errAnalysis, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents lblRadius As Label
    Private WithEvents lblMinPaverStop As Label
    Private WithEvents tblLayout As TableLayoutPanel
    Private WithEvents pnlContent As DevExpress.XtraEditors.PanelControl
    Private WithEvents grpAnalyses As DevExpress.XtraEditors.GroupControl
    Private WithEvents grpMeasurements As DevExpress.XtraEditors.GroupControl
    Private WithEvents grpSources As DevExpress.XtraEditors.GroupControl
    Private WithEvents chkRemovePaverStops As CheckBox
    Private WithEvents txtRadius As TextBox
    Private WithEvents ttAnalysis As ToolTip
    Private WithEvents errAnalysis As ErrorProvider
    Private WithEvents pnlSources As FlowLayoutPanel
    Private WithEvents pnlMeasurements As FlowLayoutPanel
    Private WithEvents pnlAnalyses As FlowLayoutPanel
    Private WithEvents chkSublots As CheckBox
    Private WithEvents chkSemivariogram As CheckBox
    Private WithEvents udMinPaverStop As NumericUpDown
    Private WithEvents txtSublotLength As TextBox
    Private WithEvents lblSublotLength As Label
End Class
