Imports System.Drawing

Partial Class ucAnalysisCorrelation
    Inherits System.Windows.Forms.UserControl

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
        Me.lblTestType = New System.Windows.Forms.Label
        Me.chartResults = New Norrilia.WinForms.ucChart
        Me.ddTestType = New System.Windows.Forms.ComboBox
        Me.SuspendLayout()
        '
        'lblTestType
        '
        Me.lblTestType.AutoSize = True
        Me.lblTestType.Location = New System.Drawing.Point(3, 6)
        Me.lblTestType.Name = "lblTestType"
        Me.lblTestType.Size = New System.Drawing.Size(62, 13)
        Me.lblTestType.TabIndex = 0
        Me.lblTestType.Text = "lblTestType"
        '
        'chartResults
        '
        Me.chartResults.Location = New System.Drawing.Point(3, 29)
        Me.chartResults.Name = "chartResults"
        Me.chartResults.Size = New System.Drawing.Size(691, 416)
        Me.chartResults.TabIndex = 2
        '
        'ddTestType
        '
        Me.ddTestType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ddTestType.Location = New System.Drawing.Point(108, 3)
        Me.ddTestType.Name = "ddTestType"
        Me.ddTestType.Size = New System.Drawing.Size(210, 21)
        Me.ddTestType.TabIndex = 1
        '
        'ucAnalysisCorrelation
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ddTestType)
        Me.Controls.Add(Me.chartResults)
        Me.Controls.Add(Me.lblTestType)
        Me.Name = "ucAnalysisCorrelation"
        Me.Size = New System.Drawing.Size(697, 448)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#Region "Component Variables" '==========================================================

    Private WithEvents lblTestType As System.Windows.Forms.Label
    Private WithEvents chartResults As ucChart
    Private WithEvents ddTestType As System.Windows.Forms.ComboBox

#End Region

End Class
