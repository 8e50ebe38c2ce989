Namespace Norrilia.WinForms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucChartC1
    Inherits DevExpress.XtraEditors.XtraUserControl

    'Пользовательский элемент управления (UserControl) переопределяет метод Dispose для очистки списка компонентов.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucChartC1))
        Me.Chart = New LORDATIX.UI.Win.ChartEx
        Me.tsChart = New System.Windows.Forms.ToolStrip
        Me.tsbDataToClipboard = New System.Windows.Forms.ToolStripButton
        Me.tsbDataToFile = New System.Windows.Forms.ToolStripButton
        Me.tsbImageToClipboard = New System.Windows.Forms.ToolStripButton
        Me.tsbImageToFile = New System.Windows.Forms.ToolStripButton
        Me.ttChart = New System.Windows.Forms.ToolTip(Me.components)
        Dim pnlBorder As DevExpress.XtraEditors.PanelControl
        pnlBorder = New DevExpress.XtraEditors.PanelControl
        CType(pnlBorder, System.ComponentModel.ISupportInitialize).BeginInit()
        pnlBorder.SuspendLayout()
        CType(Me.Chart, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tsChart.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlBorder
        '
        pnlBorder.Controls.Add(Me.Chart)
        pnlBorder.Controls.Add(Me.tsChart)
        pnlBorder.Dock = System.Windows.Forms.DockStyle.Fill
        pnlBorder.Location = New System.Drawing.Point(0, 0)
        pnlBorder.Name = "pnlBorder"
        pnlBorder.Size = New System.Drawing.Size(573, 530)
        pnlBorder.TabIndex = 0
        '
        'Chart
        '
        Me.Chart.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(236, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.Chart.ChartTemplate = Nothing
        Me.Chart.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Chart.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.Chart.ForeColor = System.Drawing.Color.FromArgb(CType(CType(32, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(53, Byte), Integer))
        Me.Chart.Location = New System.Drawing.Point(2, 27)
        Me.Chart.Name = "Chart"
        Me.Chart.PropBag = resources.GetString("Chart.PropBag")
        Me.Chart.Size = New System.Drawing.Size(569, 501)
        Me.Chart.TabIndex = 19
        '
        'tsChart
        '
        Me.tsChart.BackColor = System.Drawing.Color.WhiteSmoke
        Me.tsChart.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsChart.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbDataToClipboard, Me.tsbDataToFile, Me.tsbImageToClipboard, Me.tsbImageToFile})
        Me.tsChart.Location = New System.Drawing.Point(2, 2)
        Me.tsChart.Name = "tsChart"
        Me.tsChart.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.tsChart.Size = New System.Drawing.Size(569, 25)
        Me.tsChart.TabIndex = 1
        Me.tsChart.TabStop = True
        Me.tsChart.Tag = "chart"
        Me.tsChart.Text = "ToolStrip1"
        '
        'tsbDataToClipboard
        '
        Me.tsbDataToClipboard.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbDataToClipboard.Name = "tsbDataToClipboard"
        Me.tsbDataToClipboard.Size = New System.Drawing.Size(23, 22)
        Me.tsbDataToClipboard.Text = "ToolStripButton1"
        '
        'tsbDataToFile
        '
        Me.tsbDataToFile.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbDataToFile.Name = "tsbDataToFile"
        Me.tsbDataToFile.Size = New System.Drawing.Size(23, 22)
        Me.tsbDataToFile.Text = "ToolStripButton1"
        '
        'tsbImageToClipboard
        '
        Me.tsbImageToClipboard.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbImageToClipboard.Name = "tsbImageToClipboard"
        Me.tsbImageToClipboard.Size = New System.Drawing.Size(23, 22)
        Me.tsbImageToClipboard.Text = "ToolStripButton2"
        '
        'tsbImageToFile
        '
        Me.tsbImageToFile.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbImageToFile.Name = "tsbImageToFile"
        Me.tsbImageToFile.Size = New System.Drawing.Size(23, 22)
        Me.tsbImageToFile.Text = "ToolStripButton3"
        '
        'ttChart
        '
        Me.ttChart.UseAnimation = False
        Me.ttChart.UseFading = False
        '
        'ucChartC1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(pnlBorder)
        Me.Name = "ucChartC1"
        Me.Size = New System.Drawing.Size(573, 530)
        CType(pnlBorder, System.ComponentModel.ISupportInitialize).EndInit()
        pnlBorder.ResumeLayout(False)
        pnlBorder.PerformLayout()
        CType(Me.Chart, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tsChart.ResumeLayout(False)
        Me.tsChart.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents tsbDataToFile As System.Windows.Forms.ToolStripButton
    Private WithEvents tsbImageToClipboard As System.Windows.Forms.ToolStripButton
    Private WithEvents tsbImageToFile As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbDataToClipboard As System.Windows.Forms.ToolStripButton
    Private WithEvents ttChart As System.Windows.Forms.ToolTip
    Friend WithEvents tsChart As System.Windows.Forms.ToolStrip
    Friend WithEvents Chart As LORDATIX.UI.Win.ChartEx

End Class
End Namespace
