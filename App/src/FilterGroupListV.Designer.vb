Namespace Norrilia.WinForms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FilterGroupListV
    Inherits System.Windows.Forms.UserControl

    'UserControl reprodukuje metodu Dispose k čištění seznamu součástí.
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

    'Vyžadováno Návrhářem formulářů systému Windows.
    Private components As System.ComponentModel.IContainer

    Private WithEvents hostGroupList As System.Windows.Forms.Integration.ElementHost

    ' instance WPF controlu
    Private ucGroupList As WPFContent.FilterGroupList

    'POZNÁMKA: Následující procedura je vyžadována Návrhářem formulářů systému Windows
    'Může být upraveno pomocí Návrháře formulářů systému Windows.  
    'Neupravujte to pomocí editoru kódu.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
      Me.hostGroupList = New System.Windows.Forms.Integration.ElementHost
      Me.ucGroupList = New WPFContent.FilterGroupList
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


  End Class
End Namespace
