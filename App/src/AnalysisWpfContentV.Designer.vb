Namespace Norrilia.WinForms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AnalysisWpfContentV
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
        Me.hostContent = New System.Windows.Forms.Integration.ElementHost()
        Me.SuspendLayout()
        '
        'hostContent
        '
        Me.hostContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.hostContent.Location = New System.Drawing.Point(0, 0)
        Me.hostContent.Name = "ElementHost1"
        Me.hostContent.Size = New System.Drawing.Size(150, 150)
        Me.hostContent.TabIndex = 0
        Me.hostContent.Text = "ElementHost1"
        Me.hostContent.Child = Nothing
        '
        'AnalysisWpfContent
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.hostContent)
        Me.Name = "AnalysisWpfContent"
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents hostContent As System.Windows.Forms.Integration.ElementHost
End Class
End Namespace
