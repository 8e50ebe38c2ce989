Imports System.Windows.Forms.Integration

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucViewer
    Inherits IContentControl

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
        Me.hostMap = New System.Windows.Forms.Integration.ElementHost()
        Me.SuspendLayout()
        '
        'hostMap
        '
        Me.hostMap.Dock = System.Windows.Forms.DockStyle.Fill
        Me.hostMap.Location = New System.Drawing.Point(3, 3)
        Me.hostMap.Name = "hostMap"
        Me.hostMap.Size = New System.Drawing.Size(831, 673)
        Me.hostMap.TabIndex = 0
        Me.hostMap.Child = Nothing
        '
        'ucViewer
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.hostMap)
        Me.Name = "ucViewer"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.Size = New System.Drawing.Size(837, 679)
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents hostMap As ElementHost
End Class
