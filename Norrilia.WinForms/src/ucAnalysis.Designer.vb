<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucAnalysis
    Inherits Norrilia.WinForms.IContentControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
            If moFormOverall IsNot Nothing Then
                moFormOverall.Dispose()
            End If
            If moFormCoverage IsNot Nothing Then
                moFormCoverage.Dispose()
            End If
            If moFormSublotDetails IsNot Nothing Then
                moFormSublotDetails.Dispose()
            End If
            If moFormPaverStop IsNot Nothing Then
                moFormPaverStop.Dispose()
            End If
            If moFormThermalProfile IsNot Nothing Then
                moFormThermalProfile.Dispose()
            End If
            If moFormSublotSummary IsNot Nothing Then
                moFormSublotSummary.Dispose()
            End If
            If moFormBlank IsNot Nothing Then
                moFormBlank.Dispose()
            End If
            If MachineSetup IsNot Nothing Then
                MachineSetup.Dispose()
            End If
            If QualityControlSublotsV IsNot Nothing Then
                QualityControlSublotsV.Dispose()
            End If
            If OverallCompactionCurvesContainer IsNot Nothing Then
                OverallCompactionCurvesContainer.Dispose()
            End If
            If SpecTargetSingleContainer IsNot Nothing Then
                SpecTargetSingleContainer.Dispose()
            End If
            If SpecTargetThermalContainer IsNot Nothing Then
                SpecTargetThermalContainer.Dispose()
            End If
            DataSpecCompactorContainer.Dispose()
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
        Me.pnlContent = New System.Windows.Forms.Panel()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.hostNavigation = New System.Windows.Forms.Integration.ElementHost()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlContent
        '
        Me.pnlContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlContent.Location = New System.Drawing.Point(0, 0)
        Me.pnlContent.Name = "pnlContent"
        Me.pnlContent.Size = New System.Drawing.Size(477, 524)
        Me.pnlContent.TabIndex = 2
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.hostNavigation)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.pnlContent)
        Me.SplitContainer1.Size = New System.Drawing.Size(731, 524)
        Me.SplitContainer1.SplitterDistance = 250
        Me.SplitContainer1.TabIndex = 3
        '
        'hostNavigation
        '
        Me.hostNavigation.Dock = System.Windows.Forms.DockStyle.Fill
        Me.hostNavigation.Location = New System.Drawing.Point(0, 0)
        Me.hostNavigation.Name = "hostNavigation"
        Me.hostNavigation.Size = New System.Drawing.Size(250, 524)
        Me.hostNavigation.TabIndex = 0
        Me.hostNavigation.Text = "ElementHost1"
        Me.hostNavigation.Child = Nothing
        '
        'ucAnalysis
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.SplitContainer1)
        Me.Name = "ucAnalysis"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.Size = New System.Drawing.Size(737, 530)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents pnlContent As System.Windows.Forms.Panel
    Private WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Private WithEvents hostNavigation As Windows.Forms.Integration.ElementHost
    Private WithEvents tbbAnalyze As DevExpress.XtraBars.BarButtonItem
End Class
