Imports System.ComponentModel
Imports System.Windows.Forms.Integration

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FilterGroupListV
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
    Private components As IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.hostGroupList = New System.Windows.Forms.Integration.ElementHost()
        Me.ucGroupList = New Norrilia.WPFContent.FilterGroupList()
        Me.SuspendLayout()
        '
        'hostGroupList
        '
        Me.hostGroupList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.hostGroupList.Location = New System.Drawing.Point(0, 0)
        Me.hostGroupList.Name = "hostGroupList"
        Me.hostGroupList.Size = New System.Drawing.Size(460, 451)
        Me.hostGroupList.TabIndex = 0
        Me.hostGroupList.Child = Me.ucGroupList
        '
        'FilterGroupListV
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.hostGroupList)
        Me.Name = "FilterGroupListV"
        Me.Size = New System.Drawing.Size(460, 451)
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents hostGroupList As ElementHost
    Private ucGroupList As Norrilia.WPFContent.FilterGroupList
End Class
