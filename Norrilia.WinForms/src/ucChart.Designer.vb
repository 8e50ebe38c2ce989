<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ucChart
    Inherits DevExpress.XtraEditors.XtraUserControl

    'Форма переопределяет dispose для очистки списка компонентов.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    Private WithEvents tsbDataToFile As System.Windows.Forms.ToolStripButton
    Private WithEvents tsbImageToClipboard As System.Windows.Forms.ToolStripButton
    Private WithEvents tsbImageToFile As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbDataToClipboard As System.Windows.Forms.ToolStripButton
    Private WithEvents ttChart As System.Windows.Forms.ToolTip
    Friend WithEvents Chart As Norrilia.Reports.DXChartEx
    Friend WithEvents tsChart As ToolStrip

    'Внимание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim pnlBorder As DevExpress.XtraEditors.PanelControl
        Dim Label1 As DevExpress.XtraCharts.SideBySideBarSeriesLabel = New DevExpress.XtraCharts.SideBySideBarSeriesLabel()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucChart))
        Me.Chart = New Norrilia.Reports.DXChartEx()
        Me.tsChart = New ToolStrip()
        Me.tsbDataToClipboard = New System.Windows.Forms.ToolStripButton()
        Me.tsbDataToFile = New System.Windows.Forms.ToolStripButton()
        Me.tsbImageToClipboard = New System.Windows.Forms.ToolStripButton()
        Me.tsbImageToFile = New System.Windows.Forms.ToolStripButton()
        Me.ttChart = New System.Windows.Forms.ToolTip(Me.components)
        pnlBorder = New DevExpress.XtraEditors.PanelControl()
        CType(pnlBorder, ComponentModel.ISupportInitialize).BeginInit()
        pnlBorder.SuspendLayout()
        CType(Me.Chart, ComponentModel.ISupportInitialize).BeginInit()
        CType(Label1, ComponentModel.ISupportInitialize).BeginInit()
        Me.tsChart.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlBorder
        '
        pnlBorder.Controls.Add(Me.Chart)
        pnlBorder.Controls.Add(Me.tsChart)
        pnlBorder.Dock = DockStyle.Fill
        pnlBorder.Location = New Point(0, 0)
        pnlBorder.Name = "pnlBorder"
        pnlBorder.Size = New Size(573, 530)
        pnlBorder.TabIndex = 0
        '
        'Chart
        '
        Me.Chart.AppearanceNameSerializable = "Nature Colors"
        Me.Chart.BorderOptions.Visibility = DevExpress.Utils.DefaultBoolean.[False]
        Me.Chart.Dock = DockStyle.Fill
        Me.Chart.Location = New Point(2, 27)
        Me.Chart.Name = "Chart"
        Me.Chart.RefreshDataOnRepaint = False
        Me.Chart.SeriesSerializable = New DevExpress.XtraCharts.Series(-1) {}
        Label1.LineVisibility = DevExpress.Utils.DefaultBoolean.[True]
        Me.Chart.SeriesTemplate.Label = Label1
        Me.Chart.Size = New Size(569, 501)
        Me.Chart.TabIndex = 0
        Me.Chart.TabStop = False
        '
        'tsChart
        '
        Me.tsChart.BackColor = Color.WhiteSmoke
        Me.tsChart.GripStyle = ToolStripGripStyle.Hidden
        Me.tsChart.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbDataToClipboard, Me.tsbDataToFile, Me.tsbImageToClipboard, Me.tsbImageToFile})
        Me.tsChart.Location = New Point(2, 2)
        Me.tsChart.Name = "tsChart"
        Me.tsChart.RenderMode = ToolStripRenderMode.System
        Me.tsChart.Size = New Size(569, 25)
        Me.tsChart.TabIndex = 1
        Me.tsChart.TabStop = True
        Me.tsChart.Tag = "chart"
        Me.tsChart.Text = "ToolStrip1"
        '
        'tsbDataToClipboard
        '
        Me.tsbDataToClipboard.DisplayStyle = ToolStripItemDisplayStyle.Image
        Me.tsbDataToClipboard.Image = CType(resources.GetObject("tsbDataToClipboard.Image"), System.Drawing.Image)
        Me.tsbDataToClipboard.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbDataToClipboard.Name = "tsbDataToClipboard"
        Me.tsbDataToClipboard.Size = New System.Drawing.Size(23, 22)
        Me.tsbDataToClipboard.Text = "ToolStripButton1"
        '
        'tsbDataToFile
        '
        Me.tsbDataToFile.DisplayStyle = ToolStripItemDisplayStyle.Image
        Me.tsbDataToFile.Image = CType(resources.GetObject("tsbDataToFile.Image"), System.Drawing.Image)
        Me.tsbDataToFile.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbDataToFile.Name = "tsbDataToFile"
        Me.tsbDataToFile.Size = New Size(23, 22)
        Me.tsbDataToFile.Text = "ToolStripButton1"
        '
        'tsbImageToClipboard
        '
        Me.tsbImageToClipboard.DisplayStyle = ToolStripItemDisplayStyle.Image
        Me.tsbImageToClipboard.Image = CType(resources.GetObject("tsbImageToClipboard.Image"), System.Drawing.Image)
        Me.tsbImageToClipboard.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbImageToClipboard.Name = "tsbImageToClipboard"
        Me.tsbImageToClipboard.Size = New Size(23, 22)
        Me.tsbImageToClipboard.Text = "ToolStripButton2"
        '
        'tsbImageToFile
        '
        Me.tsbImageToFile.DisplayStyle = ToolStripItemDisplayStyle.Image
        Me.tsbImageToFile.Image = CType(resources.GetObject("tsbImageToFile.Image"), System.Drawing.Image)
        Me.tsbImageToFile.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbImageToFile.Name = "tsbImageToFile"
        Me.tsbImageToFile.Size = New Size(23, 22)
        Me.tsbImageToFile.Text = "ToolStripButton3"
        '
        'ttChart
        '
        Me.ttChart.UseAnimation = False
        Me.ttChart.UseFading = False
        '
        'ucChart
        '
        Me.AutoScaleDimensions = New SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.Controls.Add(pnlBorder)
        Me.Name = "ucChart"
        Me.Size = New Size(573, 530)
        CType(pnlBorder, ComponentModel.ISupportInitialize).EndInit()
        pnlBorder.ResumeLayout(False)
        pnlBorder.PerformLayout()
        CType(Label1, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Chart, ComponentModel.ISupportInitialize).EndInit()
        Me.tsChart.ResumeLayout(False)
        Me.tsChart.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
