<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ucAnalysisOverall
  '''<summary>
  '''Required designer variable.
  '''</summary>
  Private components As System.ComponentModel.IContainer

  '''<summary>
  '''Clean up any resources being used.
  '''</summary>
  <System.Diagnostics.DebuggerNonUserCode()>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  '''<summary>
  '''Required method for Designer support - do not modify
  '''the contents of this method with the code editor.
  '''</summary>
  <System.Diagnostics.DebuggerStepThrough()>
  Private Sub InitializeComponent()
    Me.tabContents = New DevExpress.XtraTab.XtraTabControl()
    Me.tbpDistribution = New DevExpress.XtraTab.XtraTabPage()
    Me.ucDistribution = New Norrilia.WinForms.ucAnalysisDistribution2()
    Me.tbpCorrelation = New DevExpress.XtraTab.XtraTabPage()
    Me.ucCorrelation = New Norrilia.WinForms.ucAnalysisCorrelation()
    Me.lblCoverage = New System.Windows.Forms.Label()
    Me.ddCoverage = New System.Windows.Forms.ComboBox()
    CType(Me.tabContents, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.tabContents.SuspendLayout()
    Me.tbpDistribution.SuspendLayout()
    Me.tbpCorrelation.SuspendLayout()
    Me.SuspendLayout()
    '
    'tabContents
    '
    Me.tabContents.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
          Or System.Windows.Forms.AnchorStyles.Left) _
          Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.tabContents.Location = New System.Drawing.Point(0, 33)
    Me.tabContents.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
    Me.tabContents.Name = "tabContents"
    Me.tabContents.SelectedTabPage = Me.tbpDistribution
    Me.tabContents.Size = New System.Drawing.Size(692, 362)
    Me.tabContents.TabIndex = 2
    Me.tabContents.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.tbpDistribution, Me.tbpCorrelation})
    '
    'tbpDistribution
    '
    Me.tbpDistribution.Controls.Add(Me.ucDistribution)
    Me.tbpDistribution.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
    Me.tbpDistribution.Name = "tbpDistribution"
    Me.tbpDistribution.Size = New System.Drawing.Size(686, 334)
    Me.tbpDistribution.Text = "tbpDistribution"
    '
    'ucDistribution
    '
    Me.ucDistribution.Appearance.BackColor = System.Drawing.SystemColors.Control
    Me.ucDistribution.Appearance.Options.UseBackColor = True
    Me.ucDistribution.Dock = System.Windows.Forms.DockStyle.Fill
    Me.ucDistribution.Location = New System.Drawing.Point(0, 0)
    Me.ucDistribution.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
    Me.ucDistribution.Name = "ucDistribution"
    Me.ucDistribution.Size = New System.Drawing.Size(686, 334)
    Me.ucDistribution.TabIndex = 0
    '
    'tbpCorrelation
    '
    Me.tbpCorrelation.Controls.Add(Me.ucCorrelation)
    Me.tbpCorrelation.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
    Me.tbpCorrelation.Name = "tbpCorrelation"
    Me.tbpCorrelation.Size = New System.Drawing.Size(686, 334)
    Me.tbpCorrelation.Text = "tbpCorrelation"
    '
    'ucCorrelation
    '
    Me.ucCorrelation.Dock = System.Windows.Forms.DockStyle.Fill
    Me.ucCorrelation.Location = New System.Drawing.Point(0, 0)
    Me.ucCorrelation.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
    Me.ucCorrelation.Name = "ucCorrelation"
    Me.ucCorrelation.Size = New System.Drawing.Size(686, 334)
    Me.ucCorrelation.TabIndex = 0
    '
    'lblCoverage
    '
    Me.lblCoverage.AutoSize = True
    Me.lblCoverage.Location = New System.Drawing.Point(4, 6)
    Me.lblCoverage.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
    Me.lblCoverage.Name = "lblCoverage"
    Me.lblCoverage.Size = New System.Drawing.Size(63, 13)
    Me.lblCoverage.TabIndex = 0
    Me.lblCoverage.Text = "lblCoverage"
    '
    'ddCoverage
    '
    Me.ddCoverage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.ddCoverage.Location = New System.Drawing.Point(158, 3)
    Me.ddCoverage.Name = "ddCoverage"
    Me.ddCoverage.Size = New System.Drawing.Size(121, 21)
    Me.ddCoverage.TabIndex = 1
    '
    'ucAnalysisOverall
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.ddCoverage)
    Me.Controls.Add(Me.lblCoverage)
    Me.Controls.Add(Me.tabContents)
    Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
    Me.Name = "ucAnalysisOverall"
    Me.Size = New System.Drawing.Size(692, 395)
    CType(Me.tabContents, System.ComponentModel.ISupportInitialize).EndInit()
    Me.tabContents.ResumeLayout(False)
    Me.tbpDistribution.ResumeLayout(False)
    Me.tbpCorrelation.ResumeLayout(False)
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub

  Private WithEvents tabContents As DevExpress.XtraTab.XtraTabControl
  Private WithEvents lblCoverage As System.Windows.Forms.Label
  Private WithEvents ucDistribution As ucAnalysisDistribution2
  Private WithEvents tbpCorrelation As DevExpress.XtraTab.XtraTabPage
  Private WithEvents tbpDistribution As DevExpress.XtraTab.XtraTabPage
  Private WithEvents ucCorrelation As ucAnalysisCorrelation
  Private WithEvents ddCoverage As System.Windows.Forms.ComboBox
End Class
