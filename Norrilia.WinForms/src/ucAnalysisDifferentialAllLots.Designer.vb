<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucAnalysisDifferentialAllLots
    Inherits IAnalysisContent

    'Form overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucAnalysisDifferentialAllLots))
        Me.grdSummary = New LORDATIX.UI.Win.GridEx()
        Me.ucResults = New Norrilia.WinForms.ResultsSwitcher()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        CType(Me.grdSummary, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'grdSummary
        '
        Me.grdSummary.AllowCopy = True
        Me.grdSummary.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        Me.grdSummary.AllowEditing = False
        Me.grdSummary.AllowPaste = False
        Me.grdSummary.AllowResizing = C1.Win.C1FlexGrid.AllowResizingEnum.None
        Me.grdSummary.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        Me.grdSummary.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.None
        Me.grdSummary.ColumnInfo = "0,0,0,0,0,100,Columns:"
        Me.grdSummary.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw
        Me.grdSummary.HighLight = C1.Win.C1FlexGrid.HighLightEnum.WithFocus
        Me.grdSummary.Location = New System.Drawing.Point(3, 3)
        Me.grdSummary.Name = "grdSummary"
        Me.grdSummary.Rows.Count = 1
        Me.grdSummary.Rows.DefaultSize = 20
        Me.grdSummary.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.grdSummary.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Cell
        Me.grdSummary.Size = New System.Drawing.Size(250, 108)
        Me.grdSummary.StyleInfo = resources.GetString("grdSummary.StyleInfo")
        Me.grdSummary.TabIndex = 0
        '
        'ucResults
        '
        Me.ucResults.Location = New System.Drawing.Point(342, 3)
        Me.ucResults.Name = "ucResults"
        Me.ucResults.Size = New System.Drawing.Size(317, 293)
        Me.ucResults.TabIndex = 1
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.grdSummary)
        Me.FlowLayoutPanel1.Controls.Add(Me.ucResults)
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(662, 296)
        Me.FlowLayoutPanel1.TabIndex = 2
        Me.FlowLayoutPanel1.WrapContents = False
        '
        'ucAnalysisDifferentialAllLots
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.DoubleBuffered = True
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Name = "ucAnalysisDifferentialAllLots"
        Me.Size = New System.Drawing.Size(662, 296)
        CType(Me.grdSummary, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents grdSummary As LORDATIX.UI.Win.GridEx

    Private WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents ucResults As Norrilia.WinForms.ResultsSwitcher

End Class
