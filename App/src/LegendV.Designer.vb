Namespace Norrilia.WinForms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LegendV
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
        Me.lboxLegend = New LORDATIX.UI.Win.DxImageListBox
        Me.mnuLegend = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuLegendCustomize = New System.Windows.Forms.ToolStripMenuItem
        Me.imlLevels = New System.Windows.Forms.ImageList(Me.components)
        Me.lblLegendTitle = New System.Windows.Forms.Label
        CType(Me.lboxLegend, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuLegend.SuspendLayout()
        Me.SuspendLayout()
        '
        'lboxLegend
        '
        Me.lboxLegend.Appearance.Options.UseTextOptions = True
        Me.lboxLegend.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lboxLegend.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.lboxLegend.ContextMenuStrip = Me.mnuLegend
        Me.lboxLegend.GlyphAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.lboxLegend.Location = New System.Drawing.Point(1, 14)
        Me.lboxLegend.Margin = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.lboxLegend.Name = "lboxLegend"
        Me.lboxLegend.SelectionMode = System.Windows.Forms.SelectionMode.None
        Me.lboxLegend.Size = New System.Drawing.Size(100, 103)
        Me.lboxLegend.TabIndex = 3
        Me.lboxLegend.TabStop = False
        '
        'mnuLegend
        '
        Me.mnuLegend.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLegendCustomize})
        Me.mnuLegend.Name = "mnuLegend"
        Me.mnuLegend.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.mnuLegend.ShowImageMargin = False
        Me.mnuLegend.Size = New System.Drawing.Size(190, 26)
        '
        'mnuLegendCustomize
        '
        Me.mnuLegendCustomize.Name = "mnuLegendCustomize"
        Me.mnuLegendCustomize.Size = New System.Drawing.Size(189, 22)
        Me.mnuLegendCustomize.Text = "mnuLegendCustomize"
        '
        'imlLevels
        '
        Me.imlLevels.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.imlLevels.ImageSize = New System.Drawing.Size(16, 16)
        Me.imlLevels.TransparentColor = System.Drawing.Color.Transparent
        '
        'lblLegendTitle
        '
        Me.lblLegendTitle.BackColor = System.Drawing.Color.Gainsboro
        Me.lblLegendTitle.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblLegendTitle.Location = New System.Drawing.Point(0, 0)
        Me.lblLegendTitle.Name = "lblLegendTitle"
        Me.lblLegendTitle.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.lblLegendTitle.Size = New System.Drawing.Size(100, 13)
        Me.lblLegendTitle.TabIndex = 5
        Me.lblLegendTitle.Text = "lblLegendTitle"
        Me.lblLegendTitle.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LegendV
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lblLegendTitle)
        Me.Controls.Add(Me.lboxLegend)
        Me.MinimumSize = New System.Drawing.Size(100, 0)
        Me.Name = "LegendV"
        Me.Size = New System.Drawing.Size(100, 117)
        CType(Me.lboxLegend, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuLegend.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents lboxLegend As LORDATIX.UI.Win.DxImageListBox
    Private WithEvents mnuLegend As System.Windows.Forms.ContextMenuStrip
    Private WithEvents mnuLegendCustomize As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents lblLegendTitle As System.Windows.Forms.Label
    Private WithEvents imlLevels As System.Windows.Forms.ImageList

End Class
End Namespace
