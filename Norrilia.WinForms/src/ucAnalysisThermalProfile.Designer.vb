<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucAnalysisThermalProfile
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
        Me.chartDiagrams = New Norrilia.WinForms.ChartControl()
        Me.SuspendLayout()
        '
        'chartDiagrams
        '
        Me.chartDiagrams.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chartDiagrams.Location = New System.Drawing.Point(0, 0)
        Me.chartDiagrams.Name = "chartDiagrams"
        Me.chartDiagrams.Size = New System.Drawing.Size(656, 547)
        Me.chartDiagrams.TabIndex = 0
        '
        'ucAnalysisThermalProfile
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.chartDiagrams)
        Me.Name = "ucAnalysisThermalProfile"
        Me.Size = New System.Drawing.Size(656, 547)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents chartDiagrams As ChartControl

End Class
