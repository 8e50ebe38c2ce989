<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucAnalysisSVG
    Inherits DevExpress.XtraEditors.XtraUserControl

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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucAnalysisSVG))
        Me.grdResults = New LORDATIX.UI.Win.GridEx()
        Me.chartResults = New Norrilia.WinForms.ucChart()
        CType(Me.grdResults, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grdResults
        '
        Me.grdResults.AllowCopy = True
        Me.grdResults.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        Me.grdResults.AllowEditing = False
        Me.grdResults.AllowPaste = False
        Me.grdResults.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        Me.grdResults.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.Light3D
        Me.grdResults.ColumnInfo = "0,0,0,0,0,100,Columns:"
        Me.grdResults.Dock = System.Windows.Forms.DockStyle.Left
        Me.grdResults.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw
        Me.grdResults.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.grdResults.HighLight = C1.Win.C1FlexGrid.HighLightEnum.WithFocus
        Me.grdResults.Location = New System.Drawing.Point(0, 0)
        Me.grdResults.Rows.Count = 1
        Me.grdResults.Rows.DefaultSize = 20
        Me.grdResults.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Cell
        Me.grdResults.Size = New System.Drawing.Size(250, 394)
        Me.grdResults.StyleInfo = resources.GetString("grdResults.StyleInfo")
        Me.grdResults.TabIndex = 19
        '
        'chartResults
        '
        Me.chartResults.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chartResults.Location = New System.Drawing.Point(250, 0)
        Me.chartResults.Name = "chartResults"
        Me.chartResults.Size = New System.Drawing.Size(149, 394)
        Me.chartResults.TabIndex = 20
        '
        'ucAnalysisSVG
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.chartResults)
        Me.Controls.Add(Me.grdResults)
        Me.Name = "ucAnalysisSVG"
        Me.Size = New System.Drawing.Size(399, 394)
        CType(Me.grdResults, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents grdResults As LORDATIX.UI.Win.GridEx
    Private WithEvents chartResults As ucChart


End Class
