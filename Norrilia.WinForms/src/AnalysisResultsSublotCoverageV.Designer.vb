<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AnalysisResultsSublotCoverageV
    Inherits IAnalysisContent

    'UserControl overrides dispose to clean up the component list.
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
        Me.SplitContainerControl1 = New DevExpress.XtraEditors.SplitContainerControl()
        Me.hostMap = New System.Windows.Forms.Integration.ElementHost()
        Me.ucResults = New Norrilia.WinForms.ResultsSwitcher()
        CType(Me.SplitContainerControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainerControl1.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitContainerControl1
        '
        Me.SplitContainerControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainerControl1.Horizontal = False
        Me.SplitContainerControl1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainerControl1.Name = "SplitContainerControl1"
        '
        'SplitContainerControl1.Panel1
        '
        Me.SplitContainerControl1.Panel1.Controls.Add(Me.hostMap)
        Me.SplitContainerControl1.Panel1.Text = "Panel1"
        '
        'SplitContainerControl1.Panel2
        '
        Me.SplitContainerControl1.Panel2.Controls.Add(Me.ucResults)
        Me.SplitContainerControl1.Panel2.Text = "Panel2"
        Me.SplitContainerControl1.Size = New System.Drawing.Size(731, 695)
        Me.SplitContainerControl1.SplitterPosition = 280
        Me.SplitContainerControl1.TabIndex = 2
        Me.SplitContainerControl1.Text = "SplitContainerControl1"
        '
        'hostMap
        '
        Me.hostMap.Dock = System.Windows.Forms.DockStyle.Fill
        Me.hostMap.Location = New System.Drawing.Point(0, 0)
        Me.hostMap.Name = "hostMap"
        Me.hostMap.Size = New System.Drawing.Size(731, 280)
        Me.hostMap.TabIndex = 1
        Me.hostMap.Child = Nothing
        '
        'ucResults
        '
        Me.ucResults.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ucResults.Location = New System.Drawing.Point(0, 0)
        Me.ucResults.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.ucResults.Name = "ucResults"
        Me.ucResults.Size = New System.Drawing.Size(731, 410)
        Me.ucResults.TabIndex = 0
        '
        'AnalysisResultsSublotCoverageV
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SplitContainerControl1)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Name = "AnalysisResultsSublotCoverageV"
        Me.Size = New System.Drawing.Size(731, 695)
        CType(Me.SplitContainerControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerControl1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents SplitContainerControl1 As DevExpress.XtraEditors.SplitContainerControl
    Private WithEvents hostMap As System.Windows.Forms.Integration.ElementHost
    Private WithEvents ucResults As Norrilia.WinForms.ResultsSwitcher

End Class
