<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ResultsSwitcher
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tspResults = New System.Windows.Forms.ToolStripPanel()
        Me.tsSwitcher = New System.Windows.Forms.ToolStrip()
        Me.tsbChart = New System.Windows.Forms.ToolStripButton()
        Me.tsbTable = New System.Windows.Forms.ToolStripButton()
        Me.tsbSepViewSwitcher = New System.Windows.Forms.ToolStripSeparator()
        Me.pnlContent = New System.Windows.Forms.Panel()
        Me.pnlToolbar = New System.Windows.Forms.Panel()
        Me.tspResults.SuspendLayout()
        Me.tsSwitcher.SuspendLayout()
        Me.pnlToolbar.SuspendLayout()
        Me.SuspendLayout()
        '
        'tspResults
        '
        Me.tspResults.Controls.Add(Me.tsSwitcher)
        Me.tspResults.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tspResults.Location = New System.Drawing.Point(1, 1)
        Me.tspResults.Name = "tspResults"
        Me.tspResults.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.tspResults.RowMargin = New System.Windows.Forms.Padding(0)
        Me.tspResults.Size = New System.Drawing.Size(606, 25)
        Me.tspResults.Tag = "switcher"
        '
        'tsSwitcher
        '
        Me.tsSwitcher.CanOverflow = False
        Me.tsSwitcher.Dock = System.Windows.Forms.DockStyle.None
        Me.tsSwitcher.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsSwitcher.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbChart, Me.tsbTable, Me.tsbSepViewSwitcher})
        Me.tsSwitcher.Location = New System.Drawing.Point(0, 0)
        Me.tsSwitcher.Name = "tsSwitcher"
        Me.tsSwitcher.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.tsSwitcher.ShowItemToolTips = False
        Me.tsSwitcher.Size = New System.Drawing.Size(150, 25)
        Me.tsSwitcher.TabIndex = 0
        Me.tsSwitcher.TabStop = True
        Me.tsSwitcher.Tag = "switcher"
        Me.tsSwitcher.Text = "ToolStrip1"
        '
        'tsbChart
        '
        Me.tsbChart.Checked = True
        Me.tsbChart.CheckState = System.Windows.Forms.CheckState.Checked
        Me.tsbChart.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbChart.Name = "tsbChart"
        Me.tsbChart.Size = New System.Drawing.Size(56, 22)
        Me.tsbChart.Text = "tsbChart"
        '
        'tsbTable
        '
        Me.tsbTable.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbTable.Name = "tsbTable"
        Me.tsbTable.Size = New System.Drawing.Size(54, 22)
        Me.tsbTable.Text = "tsbTable"
        '
        'tsbSepViewSwitcher
        '
        Me.tsbSepViewSwitcher.Name = "tsbSepViewSwitcher"
        Me.tsbSepViewSwitcher.Size = New System.Drawing.Size(6, 25)
        '
        'pnlContent
        '
        Me.pnlContent.BackColor = System.Drawing.Color.DimGray
        Me.pnlContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlContent.Location = New System.Drawing.Point(0, 27)
        Me.pnlContent.Name = "pnlContent"
        Me.pnlContent.Size = New System.Drawing.Size(608, 402)
        Me.pnlContent.TabIndex = 6
        '
        'pnlToolbar
        '
        Me.pnlToolbar.AutoSize = True
        Me.pnlToolbar.BackColor = System.Drawing.Color.DimGray
        Me.pnlToolbar.Controls.Add(Me.tspResults)
        Me.pnlToolbar.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlToolbar.Location = New System.Drawing.Point(0, 0)
        Me.pnlToolbar.Name = "pnlToolbar"
        Me.pnlToolbar.Padding = New System.Windows.Forms.Padding(1)
        Me.pnlToolbar.Size = New System.Drawing.Size(608, 27)
        Me.pnlToolbar.TabIndex = 0
        '
        'ResultsSwitcher
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pnlContent)
        Me.Controls.Add(Me.pnlToolbar)
        Me.Name = "ResultsSwitcher"
        Me.Size = New System.Drawing.Size(608, 429)
        Me.tspResults.ResumeLayout(False)
        Me.tspResults.PerformLayout()
        Me.tsSwitcher.ResumeLayout(False)
        Me.tsSwitcher.PerformLayout()
        Me.pnlToolbar.ResumeLayout(False)
        Me.pnlToolbar.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents tspResults As System.Windows.Forms.ToolStripPanel
    Private WithEvents tsSwitcher As System.Windows.Forms.ToolStrip
    Private WithEvents tsbChart As System.Windows.Forms.ToolStripButton
    Private WithEvents tsbTable As System.Windows.Forms.ToolStripButton
    Private WithEvents tsbSepViewSwitcher As System.Windows.Forms.ToolStripSeparator
    Private WithEvents pnlContent As System.Windows.Forms.Panel
    Private WithEvents pnlToolbar As System.Windows.Forms.Panel

End Class
