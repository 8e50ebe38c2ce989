Namespace Norrilia.WinForms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FiltersV
    Inherits IContentControl

    'UserControl reprodukuje metodu Dispose k čištění seznamu součástí.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      Try
        If disposing Then

          If Not Me.components Is Nothing Then Me.components.Dispose()

          If Not Me.tbbOverrideFilterCreate Is Nothing Then Me.tbbOverrideFilterCreate.Dispose()
          If Not Me.tbbOperationFilterCreate Is Nothing Then Me.tbbOperationFilterCreate.Dispose()
          If Not Me.tbbDataFilterCreate Is Nothing Then Me.tbbDataFilterCreate.Dispose()

          If Not Me.tbbGroupCreate Is Nothing Then Me.tbbGroupCreate.Dispose()
          If Not Me.mnuCreate Is Nothing Then Me.mnuCreate.Dispose()
          If Not Me.tbbCreate Is Nothing Then Me.tbbCreate.Dispose()

        End If
      Finally
        MyBase.Dispose(disposing)
      End Try
    End Sub

    'Vyžadováno Návrhářem formulářů systému Windows.
    Private components As System.ComponentModel.IContainer

    Private WithEvents hostContent As System.Windows.Forms.Integration.ElementHost

    'POZNÁMKA: Následující procedura je vyžadována Návrhářem formulářů systému Windows
    'Může být upraveno pomocí Návrháře formulářů systému Windows.  
    'Neupravujte to pomocí editoru kódu.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

      Me.hostContent = New System.Windows.Forms.Integration.ElementHost
      Me.SuspendLayout()
      '
      'hostContent
      '
      Me.hostContent.Dock = System.Windows.Forms.DockStyle.Fill
      Me.hostContent.Location = New System.Drawing.Point(0, 0)
      Me.hostContent.Name = "hostContent"
      Me.hostContent.Size = New System.Drawing.Size(847, 631)
      Me.hostContent.TabIndex = 0
      Me.hostContent.Child = Nothing
      '
      'FiltersV
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.Controls.Add(Me.hostContent)
      Me.Name = "FiltersV"
      Me.ResumeLayout(False)

    End Sub


  End Class
End Namespace
