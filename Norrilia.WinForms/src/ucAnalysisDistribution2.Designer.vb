<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucAnalysisDistribution2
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucAnalysisDistribution2))
        Me.grdResults = New LORDATIX.UI.Win.GridEx()
        Me.chartHistogram = New ucChartC1()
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
        Me.grdResults.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.None
        Me.grdResults.ColumnInfo = "0,0,0,0,0,100,Columns:"
        Me.grdResults.Dock = System.Windows.Forms.DockStyle.Left
        Me.grdResults.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw
        Me.grdResults.HighLight = C1.Win.C1FlexGrid.HighLightEnum.WithFocus
        Me.grdResults.Location = New System.Drawing.Point(0, 0)
        Me.grdResults.Name = "grdResults"
        Me.grdResults.Rows.Count = 1
        Me.grdResults.Rows.DefaultSize = 20
        Me.grdResults.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Cell
        Me.grdResults.Size = New System.Drawing.Size(250, 459)
        Me.grdResults.StyleInfo = resources.GetString("grdResults.StyleInfo")
        Me.grdResults.TabIndex = 17
        '
        'chartHistogram
        '
        Me.chartHistogram.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chartHistogram.Location = New System.Drawing.Point(250, 0)
        Me.chartHistogram.Name = "chartHistogram"
        Me.chartHistogram.Size = New System.Drawing.Size(284, 459)
        Me.chartHistogram.TabIndex = 18
        '
        'ucAnalysisDistribution2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.chartHistogram)
        Me.Controls.Add(Me.grdResults)
        Me.DoubleBuffered = True
        Me.Name = "ucAnalysisDistribution2"
        Me.Size = New System.Drawing.Size(534, 459)
        CType(Me.grdResults, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents grdResults As LORDATIX.UI.Win.GridEx
    Private WithEvents chartHistogram As ucChartC1
End Class
