<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucAnalysisCoverage
    Inherits IAnalysisContent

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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucAnalysisCoverage))
        Me.chartDetails = New Norrilia.WinForms.ucChart()
        Me.grdSummary = New LORDATIX.UI.Win.GridEx()
        Me.mnuGrid = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuGridCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuGridCopyNoHeaders = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGridCopyNoSummary = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGridCopyDataOnly = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuGridCopySummary = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGridCopySummaryNoHeaders = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlCharts = New System.Windows.Forms.TableLayoutPanel()
        Me.chartSummary = New Norrilia.WinForms.ucChart()
        CType(Me.grdSummary, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuGrid.SuspendLayout()
        Me.pnlCharts.SuspendLayout()
        Me.SuspendLayout()
        '
        'chartDetails
        '
        Me.chartDetails.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chartDetails.Location = New System.Drawing.Point(404, 3)
        Me.chartDetails.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chartDetails.Name = "chartDetails"
        Me.chartDetails.Size = New System.Drawing.Size(392, 388)
        Me.chartDetails.TabIndex = 1
        '
        'grdSummary
        '
        Me.grdSummary.AllowCopy = False
        Me.grdSummary.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        Me.grdSummary.AllowEditing = False
        Me.grdSummary.AllowPaste = False
        Me.grdSummary.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        Me.grdSummary.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.Light3D
        Me.grdSummary.ColumnInfo = "1,1,0,0,0,105,Columns:"
        Me.grdSummary.ContextMenuStrip = Me.mnuGrid
        Me.grdSummary.Dock = System.Windows.Forms.DockStyle.Top
        Me.grdSummary.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw
        Me.grdSummary.Location = New System.Drawing.Point(0, 0)
        Me.grdSummary.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.grdSummary.Name = "grdSummary"
        Me.grdSummary.Rows.Count = 1
        Me.grdSummary.Rows.DefaultSize = 21
        Me.grdSummary.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Cell
        Me.grdSummary.Size = New System.Drawing.Size(800, 200)
        Me.grdSummary.StyleInfo = resources.GetString("grdSummary.StyleInfo")
        Me.grdSummary.TabIndex = 0
        '
        'mnuGrid
        '
        Me.mnuGrid.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuGridCopy, Me.ToolStripSeparator1, Me.mnuGridCopyNoHeaders, Me.mnuGridCopyNoSummary, Me.mnuGridCopyDataOnly, Me.ToolStripSeparator2, Me.mnuGridCopySummary, Me.mnuGridCopySummaryNoHeaders})
        Me.mnuGrid.Name = "mnuGrid"
        Me.mnuGrid.Size = New System.Drawing.Size(287, 148)
        '
        'mnuGridCopy
        '
        Me.mnuGridCopy.Name = "mnuGridCopy"
        Me.mnuGridCopy.Size = New System.Drawing.Size(286, 22)
        Me.mnuGridCopy.Text = "mnuGridCopy"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(283, 6)
        '
        'mnuGridCopyNoHeaders
        '
        Me.mnuGridCopyNoHeaders.Name = "mnuGridCopyNoHeaders"
        Me.mnuGridCopyNoHeaders.Size = New System.Drawing.Size(286, 22)
        Me.mnuGridCopyNoHeaders.Text = "mnuGridCopyNoHeaders"
        '
        'mnuGridCopyNoSummary
        '
        Me.mnuGridCopyNoSummary.Name = "mnuGridCopyNoSummary"
        Me.mnuGridCopyNoSummary.Size = New System.Drawing.Size(286, 22)
        Me.mnuGridCopyNoSummary.Text = "mnuGridCopyNoSummary"
        '
        'mnuGridCopyDataOnly
        '
        Me.mnuGridCopyDataOnly.Name = "mnuGridCopyDataOnly"
        Me.mnuGridCopyDataOnly.Size = New System.Drawing.Size(286, 22)
        Me.mnuGridCopyDataOnly.Text = "mnuGridCopyDataOnly"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(283, 6)
        '
        'mnuGridCopySummary
        '
        Me.mnuGridCopySummary.Name = "mnuGridCopySummary"
        Me.mnuGridCopySummary.Size = New System.Drawing.Size(286, 22)
        Me.mnuGridCopySummary.Text = "mnuGridCopySummary"
        '
        'mnuGridCopySummaryNoHeaders
        '
        Me.mnuGridCopySummaryNoHeaders.Name = "mnuGridCopySummaryNoHeaders"
        Me.mnuGridCopySummaryNoHeaders.Size = New System.Drawing.Size(286, 22)
        Me.mnuGridCopySummaryNoHeaders.Text = "mnuGridCopySummaryNoHeaders"
        '
        'pnlCharts
        '
        Me.pnlCharts.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlCharts.ColumnCount = 2
        Me.pnlCharts.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.pnlCharts.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.pnlCharts.Controls.Add(Me.chartSummary, 0, 0)
        Me.pnlCharts.Controls.Add(Me.chartDetails, 1, 0)
        Me.pnlCharts.Location = New System.Drawing.Point(0, 206)
        Me.pnlCharts.Name = "pnlCharts"
        Me.pnlCharts.RowCount = 1
        Me.pnlCharts.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.pnlCharts.Size = New System.Drawing.Size(800, 394)
        Me.pnlCharts.TabIndex = 1
        '
        'chartSummary
        '
        Me.chartSummary.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chartSummary.Location = New System.Drawing.Point(4, 3)
        Me.chartSummary.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.chartSummary.Name = "chartSummary"
        Me.chartSummary.Size = New System.Drawing.Size(392, 388)
        Me.chartSummary.TabIndex = 0
        '
        'ucAnalysisCoverage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pnlCharts)
        Me.Controls.Add(Me.grdSummary)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Name = "ucAnalysisCoverage"
        Me.Size = New System.Drawing.Size(800, 600)
        CType(Me.grdSummary, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuGrid.ResumeLayout(False)
        Me.pnlCharts.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents chartDetails As ucChart
    Private WithEvents grdSummary As LORDATIX.UI.Win.GridEx
    Private WithEvents pnlCharts As TableLayoutPanel
    Private WithEvents chartSummary As ucChart
    Private WithEvents mnuGrid As ContextMenuStrip
    Private WithEvents mnuGridCopy As ToolStripMenuItem
    Private WithEvents mnuGridCopyNoHeaders As ToolStripMenuItem
    Private WithEvents mnuGridCopyDataOnly As ToolStripMenuItem
    Private WithEvents mnuGridCopyNoSummary As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Private WithEvents mnuGridCopySummary As ToolStripMenuItem
    Private WithEvents mnuGridCopySummaryNoHeaders As ToolStripMenuItem
End Class
