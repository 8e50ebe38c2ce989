Namespace Norrilia.WinForms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucAnalysisCompactionCurve
    Inherits DevExpress.XtraEditors.XtraUserControl

    'UserControl1 overrides dispose to clean up the component list.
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
        Me.chartCurve = New Norrilia.WinForms.ucChart()
        Me.SuspendLayout()
        '
        'chartCurve
        '
        Me.chartCurve.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chartCurve.Location = New System.Drawing.Point(2, 2)
        Me.chartCurve.Name = "chartCurve"
        Me.chartCurve.Size = New System.Drawing.Size(507, 326)
        Me.chartCurve.TabIndex = 0
        '
        'ucAnalysisCompactionCurve
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.chartCurve)
        Me.DoubleBuffered = True
        Me.Name = "ucAnalysisCompactionCurve"
        Me.Padding = New System.Windows.Forms.Padding(2)
        Me.Size = New System.Drawing.Size(511, 330)
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents chartCurve As Norrilia.WinForms.ucChart

End Class
End Namespace
