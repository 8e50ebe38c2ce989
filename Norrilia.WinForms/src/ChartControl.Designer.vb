<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ChartControl
    Inherits System.Windows.Forms.UserControl

    'Форма переопределяет dispose для очистки списка компонентов.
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

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ChartControl))
        Me.tsChart = New ToolStrip()
        Me.tsbDataToClipboard = New ToolStripButton()
        Me.tsbDataToFile = New ToolStripButton()
        Me.tsbImageToClipboard = New ToolStripButton()
        Me.tsbImageToFile = New ToolStripButton()
        Me.ToolStripSeparator1 = New ToolStripSeparator()
        Me.tsbZoomFit = New ToolStripButton()
        Me.tsbLegend = New ToolStripButton()
        Me.pnlToolbar = New Panel()
        Me.ucLegend = New LegendV()
        Me.ToolStripSeparator2 = New ToolStripSeparator()
        Me.hostChart = New System.Windows.Forms.Integration.ElementHost()
        Me.tsChart.SuspendLayout()
        Me.pnlToolbar.SuspendLayout()
        Me.SuspendLayout()
        '
        'tsChart
        '
        Me.tsChart.BackColor = Color.WhiteSmoke
        Me.tsChart.CanOverflow = False
        Me.tsChart.Dock = DockStyle.Fill
        Me.tsChart.GripStyle = ToolStripGripStyle.Hidden
        Me.tsChart.Items.AddRange(New ToolStripItem() {Me.tsbDataToClipboard, Me.tsbDataToFile, Me.tsbImageToClipboard, Me.tsbImageToFile, Me.ToolStripSeparator1, Me.tsbZoomFit, Me.ToolStripSeparator2, Me.tsbLegend})
        Me.tsChart.Location = New Point(0, 1)
        Me.tsChart.Name = "tsChart"
        Me.tsChart.RenderMode = ToolStripRenderMode.System
        Me.tsChart.Size = New Size(429, 23)
        Me.tsChart.TabIndex = 2
        Me.tsChart.TabStop = True
        Me.tsChart.Text = "ToolStrip1"
        '
        'tsbDataToClipboard
        '
        Me.tsbDataToClipboard.DisplayStyle = ToolStripItemDisplayStyle.Image
        Me.tsbDataToClipboard.ImageTransparentColor = Color.Magenta
        Me.tsbDataToClipboard.Name = "tsbDataToClipboard"
        Me.tsbDataToClipboard.Size = New Size(23, 20)
        Me.tsbDataToClipboard.Text = "ToolStripButton1"
        Me.tsbDataToClipboard.Visible = False
        '
        'tsbDataToFile
        '
        Me.tsbDataToFile.DisplayStyle = ToolStripItemDisplayStyle.Image
        Me.tsbDataToFile.ImageTransparentColor = Color.Magenta
        Me.tsbDataToFile.Name = "tsbDataToFile"
        Me.tsbDataToFile.Size = New Size(23, 20)
        Me.tsbDataToFile.Text = "ToolStripButton1"
        Me.tsbDataToFile.Visible = False
        '
        'tsbImageToClipboard
        '
        Me.tsbImageToClipboard.DisplayStyle = ToolStripItemDisplayStyle.Image
        Me.tsbImageToClipboard.ImageTransparentColor = Color.Magenta
        Me.tsbImageToClipboard.Name = "tsbImageToClipboard"
        Me.tsbImageToClipboard.Size = New Size(23, 20)
        Me.tsbImageToClipboard.Text = "ToolStripButton2"
        '
        'tsbImageToFile
        '
        Me.tsbImageToFile.DisplayStyle = ToolStripItemDisplayStyle.Image
        Me.tsbImageToFile.ImageTransparentColor = Color.Magenta
        Me.tsbImageToFile.Name = "tsbImageToFile"
        Me.tsbImageToFile.Size = New Size(23, 20)
        Me.tsbImageToFile.Text = "ToolStripButton3"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New Size(6, 23)
        '
        'tsbZoomFit
        '
        Me.tsbZoomFit.DisplayStyle = ToolStripItemDisplayStyle.Text
        Me.tsbZoomFit.ImageScaling = ToolStripItemImageScaling.None
        Me.tsbZoomFit.ImageTransparentColor = Color.Magenta
        Me.tsbZoomFit.Name = "tsbZoomFit"
        Me.tsbZoomFit.Size = New Size(81, 20)
        Me.tsbZoomFit.Text = "tsbZoomFit"
        '
        'tsbLegend
        '
        Me.tsbLegend.CheckOnClick = True
        Me.tsbLegend.DisplayStyle = ToolStripItemDisplayStyle.Text
        Me.tsbLegend.ImageTransparentColor = Color.Magenta
        Me.tsbLegend.Name = "tsbLegend"
        Me.tsbLegend.Size = New Size(78, 20)
        Me.tsbLegend.Text = "tsbLegend"
        '
        'hostChart
        '
        Me.hostChart.Dock = DockStyle.Fill
        Me.hostChart.Location = New Point(0, 25)
        Me.hostChart.Name = "hostMap"
        Me.hostChart.Size = New Size(429, 403)
        Me.hostChart.TabIndex = 3
        Me.hostChart.Child = Nothing
        '
        'pnlToolbar
        '
        Me.pnlToolbar.Controls.Add(Me.tsChart)
        Me.pnlToolbar.Dock = DockStyle.Top
        Me.pnlToolbar.Location = New Point(0, 0)
        Me.pnlToolbar.Name = "pnlToolbar"
        Me.pnlToolbar.Padding = New Padding(0, 1, 0, 1)
        Me.pnlToolbar.Size = New Size(429, 25)
        Me.pnlToolbar.TabIndex = 4
        '
        'ucLegend
        '
        Me.ucLegend.Location = New Point(241, 26)
        Me.ucLegend.Margin = New Padding(4, 3, 4, 3)
        Me.ucLegend.MinimumSize = New Size(133, 0)
        Me.ucLegend.Name = "ucLegend"
        Me.ucLegend.Padding = New Padding(1)
        Me.ucLegend.Size = New Size(188, 117)
        Me.ucLegend.TabIndex = 5
        Me.ucLegend.Visible = False
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New Size(6, 23)
        '
        'ChartControl
        '
        Me.AutoScaleDimensions = New SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.BackColor = Color.DarkGray
        Me.Controls.Add(Me.ucLegend)
        Me.Controls.Add(Me.hostChart)
        Me.Controls.Add(Me.pnlToolbar)
        Me.Name = csName
        Me.Size = New Size(429, 428)
        Me.tsChart.ResumeLayout(False)
        Me.tsChart.PerformLayout()
        Me.pnlToolbar.ResumeLayout(False)
        Me.pnlToolbar.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents tsChart As ToolStrip
    Friend WithEvents tsbDataToClipboard As ToolStripButton
    Private WithEvents tsbDataToFile As ToolStripButton
    Private WithEvents tsbImageToClipboard As ToolStripButton
    Private WithEvents tsbImageToFile As ToolStripButton
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Private WithEvents tsbZoomFit As ToolStripButton
    Private WithEvents hostChart As System.Windows.Forms.Integration.ElementHost
    Private WithEvents pnlToolbar As Panel
    Private WithEvents tsbLegend As ToolStripButton
    Friend WithEvents ucLegend As LegendV
    Private WithEvents ToolStripSeparator2 As ToolStripSeparator
End Class
