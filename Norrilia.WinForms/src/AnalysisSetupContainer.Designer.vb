<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AnalysisSetupContainer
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
        Me.pnlContent = New DevExpress.XtraEditors.PanelControl()
        Me.hostContent = New System.Windows.Forms.Integration.ElementHost()
        CType(Me.pnlContent, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlContent.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlContent
        '
        Me.pnlContent.Controls.Add(Me.hostContent)
        Me.pnlContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlContent.Location = New System.Drawing.Point(0, 0)
        Me.pnlContent.Name = "pnlContent"
        Me.pnlContent.Padding = New System.Windows.Forms.Padding(2)
        Me.pnlContent.Size = New System.Drawing.Size(748, 560)
        Me.pnlContent.TabIndex = 0
        '
        'hostContent
        '
        Me.hostContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.hostContent.Location = New System.Drawing.Point(4, 4)
        Me.hostContent.Margin = New System.Windows.Forms.Padding(0)
        Me.hostContent.Name = "hostContent"
        Me.hostContent.Size = New System.Drawing.Size(740, 552)
        Me.hostContent.TabIndex = 0
        Me.hostContent.Text = "ElementHost1"
        Me.hostContent.Child = Nothing
        '
        'AnalysisSetupContainer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pnlContent)
        Me.Name = "AnalysisSetupContainer"
        Me.Size = New System.Drawing.Size(748, 560)
        CType(Me.pnlContent, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlContent.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents pnlContent As DevExpress.XtraEditors.PanelControl
    Private WithEvents hostContent As System.Windows.Forms.Integration.ElementHost

End Class
