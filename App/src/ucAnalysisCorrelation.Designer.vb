Namespace Norrilia.WinForms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucAnalysisCorrelation
  Inherits System.Windows.Forms.UserControl

  'UserControl1 overrides dispose to clean up the component list.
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
    Me.lblTestType = New System.Windows.Forms.Label
    Me.ddTestType = New LORDATIX.UI.Win.DXComboBox3
    Me.chartResults = New Norrilia.WinForms.ucChart
    CType(Me.ddTestType.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'lblTestType
    '
    Me.lblTestType.AutoSize = True
    Me.lblTestType.Location = New System.Drawing.Point(3, 6)
    Me.lblTestType.Name = "lblTestType"
    Me.lblTestType.Size = New System.Drawing.Size(62, 13)
    Me.lblTestType.TabIndex = 1
    Me.lblTestType.Text = "lblTestType"
    '
    'ddTestType
    '
    Me.ddTestType.Location = New System.Drawing.Point(108, 3)
    Me.ddTestType.Name = "ddTestType"
    Me.ddTestType.Properties.AccessibleRole = System.Windows.Forms.AccessibleRole.DropList
    Me.ddTestType.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
    Me.ddTestType.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
    Me.ddTestType.Size = New System.Drawing.Size(210, 20)
    Me.ddTestType.TabIndex = 3
    '
    'chartResults
    '
    Me.chartResults.Location = New System.Drawing.Point(3, 29)
    Me.chartResults.Name = "chartResults"
    Me.chartResults.Size = New System.Drawing.Size(691, 416)
    Me.chartResults.TabIndex = 4
    '
    'ucAnalysisCorrelation
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.chartResults)
    Me.Controls.Add(Me.ddTestType)
    Me.Controls.Add(Me.lblTestType)
    Me.Name = "ucAnalysisCorrelation"
    Me.Size = New System.Drawing.Size(697, 448)
    CType(Me.ddTestType.Properties, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Private WithEvents lblTestType As System.Windows.Forms.Label
  Private WithEvents ddTestType As LORDATIX.UI.Win.DXComboBox3
  Private WithEvents chartResults As ucChart

End Class
End Namespace
