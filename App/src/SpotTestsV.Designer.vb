Namespace Norrilia.WinForms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SpotTestsV
    Inherits IContentControl

    'Component overrides dispose to clean up the component list.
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
        Me.hostContent = New System.Windows.Forms.Integration.ElementHost()
        Me.ContentV = New Norrilia.WPFContent.SpotTestsV()
        Me.SuspendLayout()
        '
        'hostContent
        '
        Me.hostContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.hostContent.Location = New System.Drawing.Point(0, 0)
        Me.hostContent.Name = "hostContent"
        Me.hostContent.Size = New System.Drawing.Size(572, 540)
        Me.hostContent.TabIndex = 0
        Me.hostContent.Child = Me.ContentV
        '
        'SpotTestsV
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.hostContent)
        Me.Name = "SpotTestsV"
        Me.Size = New System.Drawing.Size(572, 540)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents hostContent As Windows.Forms.Integration.ElementHost
    Private ContentV As WPFContent.SpotTestsV
End Class
End Namespace
