<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ucAnalysisPaverStop
  '''<summary>
  '''Required designer variable.
  '''</summary>
  Private components As System.ComponentModel.IContainer

  '''<summary>
  '''Clean up any resources being used.
  '''</summary>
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

  '''<summary>
  '''Required method for Designer support - do not modify
  '''the contents of this method with the code editor.
  '''</summary>
  <System.Diagnostics.DebuggerStepThrough()>
  Private Sub InitializeComponent()
    Me.hostContent = New System.Windows.Forms.Integration.ElementHost()
    Me.SuspendLayout()
    '
    'hostContent
    '
    Me.hostContent.Dock = System.Windows.Forms.DockStyle.Fill
    Me.hostContent.Location = New System.Drawing.Point(0, 0)
    Me.hostContent.Name = "hostContent"
    Me.hostContent.Size = New System.Drawing.Size(706, 628)
    Me.hostContent.TabIndex = 0
    Me.hostContent.Text = "ElementHost1"
    Me.hostContent.Child = Nothing
    '
    'ucAnalysisPaverStop
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.hostContent)
    Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
    Me.Name = "ucAnalysisPaverStop"
    Me.Padding = New System.Windows.Forms.Padding(0, 0, 4, 0)
    Me.Size = New System.Drawing.Size(710, 628)
    Me.ResumeLayout(False)

  End Sub

  Private WithEvents hostContent As System.Windows.Forms.Integration.ElementHost
End Class
