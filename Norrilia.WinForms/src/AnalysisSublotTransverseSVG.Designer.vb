<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AnalysisSublotTransverseSVG
    Inherits IAnalysisContent

    'UserControl overrides Dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AnalysisSublotTransverseSVG))
        Me.chartResults = New Norrilia.WinForms.ucChart()
        Me.grdResults = New LORDATIX.UI.Win.GridEx()
        CType(Me.grdResults, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chartResults
        '
        Me.chartResults.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chartResults.Location = New System.Drawing.Point(250, 0)
        Me.chartResults.Name = "chartResults"
        Me.chartResults.Size = New System.Drawing.Size(167, 439)
        Me.chartResults.TabIndex = 22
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
        Me.grdResults.HighLight = C1.Win.C1FlexGrid.HighLightEnum.WithFocus
        Me.grdResults.Location = New System.Drawing.Point(0, 0)
        Me.grdResults.Name = "grdResults"
        Me.grdResults.Rows.Count = 1
        Me.grdResults.Rows.DefaultSize = 20
        Me.grdResults.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Cell
        Me.grdResults.Size = New System.Drawing.Size(250, 439)
        Me.grdResults.StyleInfo = resources.GetString("grdResults.StyleInfo")
        Me.grdResults.TabIndex = 21
        '
        'AnalysisSublotTransverseSVG
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.chartResults)
        Me.Controls.Add(Me.grdResults)
        Me.Name = "AnalysisSublotTransverseSVG"
        Me.Size = New System.Drawing.Size(417, 439)
        CType(Me.grdResults, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents chartResults As Norrilia.WinForms.ucChart
    Private WithEvents grdResults As LORDATIX.UI.Win.GridEx
End Class
