<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AnalysisResultsDifferentialOneLot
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
        Me.components = New System.ComponentModel.Container
        Me.grdDifferentials = New LORDATIX.UI.Win.GridEx
        CType(Me.grdDifferentials, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grdDifferentials
        '
        Me.grdDifferentials.AllowCopy = True
        Me.grdDifferentials.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        Me.grdDifferentials.AllowEditing = False
        Me.grdDifferentials.AllowPaste = False
        Me.grdDifferentials.AllowResizing = C1.Win.C1FlexGrid.AllowResizingEnum.None
        Me.grdDifferentials.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        Me.grdDifferentials.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.Light3D
        Me.grdDifferentials.ColumnInfo = "0,0,0,0,0,95,Columns:"
        Me.grdDifferentials.Dock = System.Windows.Forms.DockStyle.Left
        Me.grdDifferentials.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw
        Me.grdDifferentials.Location = New System.Drawing.Point(0, 0)
        Me.grdDifferentials.Name = "grdDifferentials"
        Me.grdDifferentials.Rows.Count = 1
        Me.grdDifferentials.Rows.DefaultSize = 19
        Me.grdDifferentials.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.grdDifferentials.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Cell
        Me.grdDifferentials.Size = New System.Drawing.Size(250, 257)
        Me.grdDifferentials.TabIndex = 1
        '
        'AnalysisResultsDifferentialOneLot
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grdDifferentials)
        Me.Name = "AnalysisResultsDifferentialOneLot"
        Me.Size = New System.Drawing.Size(400, 257)
        CType(Me.grdDifferentials, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents grdDifferentials As LORDATIX.UI.Win.GridEx

End Class
