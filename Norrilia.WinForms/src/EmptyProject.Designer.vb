<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EmptyProject
    Inherits IContentControl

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
        Me.pnlOpenProject = New DevExpress.XtraEditors.PanelControl()
        Me.lblAddContent = New System.Windows.Forms.Label()
        CType(Me.pnlOpenProject, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlOpenProject.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlOpenProject
        '
        Me.pnlOpenProject.Controls.Add(Me.lblAddContent)
        Me.pnlOpenProject.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlOpenProject.Location = New System.Drawing.Point(2, 3)
        Me.pnlOpenProject.Name = "pnlOpenProject"
        Me.pnlOpenProject.Size = New System.Drawing.Size(843, 625)
        Me.pnlOpenProject.TabIndex = 2
        '
        'lblAddContent
        '
        Me.lblAddContent.AutoSize = True
        Me.lblAddContent.Location = New System.Drawing.Point(5, 5)
        Me.lblAddContent.Name = "lblAddContent"
        Me.lblAddContent.Size = New System.Drawing.Size(127, 23)
        Me.lblAddContent.TabIndex = 2
        Me.lblAddContent.Text = "lblAddContent"
        '
        'EmptyProject
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pnlOpenProject)
        Me.Name = "EmptyProject"
        Me.Padding = New System.Windows.Forms.Padding(2, 3, 2, 3)
        CType(Me.pnlOpenProject, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlOpenProject.ResumeLayout(False)
        Me.pnlOpenProject.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents pnlOpenProject As DevExpress.XtraEditors.PanelControl

    Private WithEvents lblAddContent As System.Windows.Forms.Label

End Class
