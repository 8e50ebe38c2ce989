<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AnalysisResultsSublotAllDataV
    Inherits IAnalysisContent

    'UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                Me.ucDistribution?.Dispose()
                Me.ucSemivariogram?.Dispose()
                Me.ucTransverseSVG?.Dispose()

                If Me.components IsNot Nothing Then
                    Me.components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AnalysisResultsSublotAllDataV))
        Me.ucDifferential = New Norrilia.WinForms.AnalysisResultsDifferentialOneLot()
        Me.ucCompactionCurves = New AnalysisWpfContentV()
        Me.grdCoverage = New LORDATIX.UI.Win.GridEx()
        Me.lblHint = New System.Windows.Forms.Label()
        Me.splitHorizontal = New System.Windows.Forms.SplitContainer()
        Me.splitVertical = New System.Windows.Forms.SplitContainer()
        Me.grdSublotDetails = New LORDATIX.UI.Win.GridEx()
        Me.grpLastSublot = New System.Windows.Forms.GroupBox()
        Me.lblLastSublot = New System.Windows.Forms.Label()
        Me.hostMap = New System.Windows.Forms.Integration.ElementHost()
        Me.tabContents = New System.Windows.Forms.TabControl()
        Me.tbpDistribution = New System.Windows.Forms.TabPage()
        Me.tbpDifferential = New System.Windows.Forms.TabPage()
        Me.tbpSemivariogram = New System.Windows.Forms.TabPage()
        Me.tbpTransverseSVG = New System.Windows.Forms.TabPage()
        Me.tbpCompactionCurve = New System.Windows.Forms.TabPage()
        Me.tbpCoverage = New System.Windows.Forms.TabPage()
        CType(Me.grdCoverage, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.splitHorizontal, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitHorizontal.Panel1.SuspendLayout()
        Me.splitHorizontal.Panel2.SuspendLayout()
        Me.splitHorizontal.SuspendLayout()
        CType(Me.splitVertical, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitVertical.Panel1.SuspendLayout()
        Me.splitVertical.Panel2.SuspendLayout()
        Me.splitVertical.SuspendLayout()
        CType(Me.grdSublotDetails, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpLastSublot.SuspendLayout()
        Me.tabContents.SuspendLayout()
        Me.tbpDifferential.SuspendLayout()
        Me.tbpCompactionCurve.SuspendLayout()
        Me.tbpCoverage.SuspendLayout()
        Me.SuspendLayout()
        '
        'ucDifferential
        '
        Me.ucDifferential.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ucDifferential.Location = New System.Drawing.Point(3, 3)
        Me.ucDifferential.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.ucDifferential.Name = "ucDifferential"
        Me.ucDifferential.Size = New System.Drawing.Size(707, 246)
        Me.ucDifferential.TabIndex = 0
        '
        'ucCompactionCurves
        '
        Me.ucCompactionCurves.BackColor = System.Drawing.SystemColors.Control
        Me.ucCompactionCurves.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ucCompactionCurves.Location = New System.Drawing.Point(0, 0)
        Me.ucCompactionCurves.Name = "ucCompactionCurves"
        Me.ucCompactionCurves.Size = New System.Drawing.Size(713, 252)
        Me.ucCompactionCurves.TabIndex = 0
        '
        'grdCoverage
        '
        Me.grdCoverage.AllowCopy = False
        Me.grdCoverage.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        Me.grdCoverage.AllowEditing = False
        Me.grdCoverage.AllowPaste = False
        Me.grdCoverage.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        Me.grdCoverage.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.Light3D
        Me.grdCoverage.ColumnInfo = "1,1,0,0,0,105,Columns:"
        Me.grdCoverage.Dock = System.Windows.Forms.DockStyle.Top
        Me.grdCoverage.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw
        Me.grdCoverage.HighLight = C1.Win.C1FlexGrid.HighLightEnum.Always
        Me.grdCoverage.Location = New System.Drawing.Point(0, 0)
        Me.grdCoverage.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.grdCoverage.Name = "grdCoverage"
        Me.grdCoverage.Rows.Count = 1
        Me.grdCoverage.Rows.DefaultSize = 21
        Me.grdCoverage.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Cell
        Me.grdCoverage.Size = New System.Drawing.Size(713, 214)
        Me.grdCoverage.StyleInfo = resources.GetString("grdCoverage.StyleInfo")
        Me.grdCoverage.TabIndex = 1
        '
        'lblHint
        '
        Me.lblHint.AutoSize = True
        Me.lblHint.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblHint.Location = New System.Drawing.Point(0, 39)
        Me.lblHint.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.lblHint.Name = "lblHint"
        Me.lblHint.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.lblHint.Size = New System.Drawing.Size(51, 21)
        Me.lblHint.TabIndex = 0
        Me.lblHint.Text = "lblHint"
        '
        'splitHorizontal
        '
        Me.splitHorizontal.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitHorizontal.Location = New System.Drawing.Point(0, 0)
        Me.splitHorizontal.Name = "splitHorizontal"
        Me.splitHorizontal.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splitHorizontal.Panel1
        '
        Me.splitHorizontal.Panel1.Controls.Add(Me.splitVertical)
        '
        'splitHorizontal.Panel2
        '
        Me.splitHorizontal.Panel2.Controls.Add(Me.tabContents)
        Me.splitHorizontal.Size = New System.Drawing.Size(721, 565)
        Me.splitHorizontal.SplitterDistance = 281
        Me.splitHorizontal.TabIndex = 3
        '
        'splitVertical
        '
        Me.splitVertical.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitVertical.Location = New System.Drawing.Point(0, 0)
        Me.splitVertical.Name = "splitVertical"
        '
        'splitVertical.Panel1
        '
        Me.splitVertical.Panel1.Controls.Add(Me.grdSublotDetails)
        Me.splitVertical.Panel1.Controls.Add(Me.lblHint)
        Me.splitVertical.Panel1.Controls.Add(Me.grpLastSublot)
        '
        'splitVertical.Panel2
        '
        Me.splitVertical.Panel2.Controls.Add(Me.hostMap)
        Me.splitVertical.Size = New System.Drawing.Size(721, 281)
        Me.splitVertical.SplitterDistance = 239
        Me.splitVertical.TabIndex = 4
        '
        'grdSublotDetails
        '
        Me.grdSublotDetails.AllowCopy = False
        Me.grdSublotDetails.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        Me.grdSublotDetails.AllowEditing = False
        Me.grdSublotDetails.AllowPaste = False
        Me.grdSublotDetails.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        Me.grdSublotDetails.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.FixedSingle
        Me.grdSublotDetails.ColumnInfo = "10,1,0,0,0,105,Columns:"
        Me.grdSublotDetails.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdSublotDetails.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw
        Me.grdSublotDetails.Location = New System.Drawing.Point(0, 60)
        Me.grdSublotDetails.Name = "grdSublotDetails"
        Me.grdSublotDetails.Rows.DefaultSize = 21
        Me.grdSublotDetails.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Cell
        Me.grdSublotDetails.Size = New System.Drawing.Size(239, 221)
        Me.grdSublotDetails.StyleInfo = resources.GetString("grdSublotDetails.StyleInfo")
        Me.grdSublotDetails.TabIndex = 0
        '
        'grpLastSublot
        '
        Me.grpLastSublot.AutoSize = True
        Me.grpLastSublot.Controls.Add(Me.lblLastSublot)
        Me.grpLastSublot.Dock = System.Windows.Forms.DockStyle.Top
        Me.grpLastSublot.Location = New System.Drawing.Point(0, 0)
        Me.grpLastSublot.Name = "grpLastSublot"
        Me.grpLastSublot.Size = New System.Drawing.Size(239, 39)
        Me.grpLastSublot.TabIndex = 2
        Me.grpLastSublot.TabStop = False
        Me.grpLastSublot.Text = "grpLastSublot"
        '
        'lblLastSublot
        '
        Me.lblLastSublot.AutoSize = True
        Me.lblLastSublot.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblLastSublot.Location = New System.Drawing.Point(3, 19)
        Me.lblLastSublot.Name = "lblLastSublot"
        Me.lblLastSublot.Padding = New System.Windows.Forms.Padding(1)
        Me.lblLastSublot.Size = New System.Drawing.Size(77, 17)
        Me.lblLastSublot.TabIndex = 0
        Me.lblLastSublot.Text = "lblLastSublot"
        '
        'hostMap
        '
        Me.hostMap.Dock = System.Windows.Forms.DockStyle.Fill
        Me.hostMap.Location = New System.Drawing.Point(0, 0)
        Me.hostMap.Name = "hostMap"
        Me.hostMap.Size = New System.Drawing.Size(478, 281)
        Me.hostMap.TabIndex = 1
        Me.hostMap.Child = Nothing
        '
        'tabContents
        '
        Me.tabContents.Controls.Add(Me.tbpDistribution)
        Me.tabContents.Controls.Add(Me.tbpDifferential)
        Me.tabContents.Controls.Add(Me.tbpSemivariogram)
        Me.tabContents.Controls.Add(Me.tbpTransverseSVG)
        Me.tabContents.Controls.Add(Me.tbpCompactionCurve)
        Me.tabContents.Controls.Add(Me.tbpCoverage)
        Me.tabContents.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabContents.Location = New System.Drawing.Point(0, 0)
        Me.tabContents.Name = "tabContents"
        Me.tabContents.SelectedIndex = 0
        Me.tabContents.Size = New System.Drawing.Size(721, 280)
        Me.tabContents.TabIndex = 0
        '
        'tbpDistribution
        '
        Me.tbpDistribution.Location = New System.Drawing.Point(4, 24)
        Me.tbpDistribution.Name = "tbpDistribution"
        Me.tbpDistribution.Padding = New System.Windows.Forms.Padding(3)
        Me.tbpDistribution.Size = New System.Drawing.Size(713, 252)
        Me.tbpDistribution.TabIndex = 0
        Me.tbpDistribution.Text = "tbpDistribution"
        Me.tbpDistribution.UseVisualStyleBackColor = True
        '
        'tbpDifferential
        '
        Me.tbpDifferential.Controls.Add(Me.ucDifferential)
        Me.tbpDifferential.Location = New System.Drawing.Point(4, 24)
        Me.tbpDifferential.Name = "tbpDifferential"
        Me.tbpDifferential.Padding = New System.Windows.Forms.Padding(3)
        Me.tbpDifferential.Size = New System.Drawing.Size(713, 252)
        Me.tbpDifferential.TabIndex = 1
        Me.tbpDifferential.Text = "tbpDifferential"
        Me.tbpDifferential.UseVisualStyleBackColor = True
        '
        'tbpSemivariogram
        '
        Me.tbpSemivariogram.Location = New System.Drawing.Point(4, 24)
        Me.tbpSemivariogram.Name = "tbpSemivariogram"
        Me.tbpSemivariogram.Size = New System.Drawing.Size(713, 252)
        Me.tbpSemivariogram.TabIndex = 2
        Me.tbpSemivariogram.Text = "tbpSemivariogram"
        Me.tbpSemivariogram.UseVisualStyleBackColor = True
        '
        'tbpTransverseSVG
        '
        Me.tbpTransverseSVG.Location = New System.Drawing.Point(4, 24)
        Me.tbpTransverseSVG.Name = "tbpTransverseSVG"
        Me.tbpTransverseSVG.Size = New System.Drawing.Size(713, 252)
        Me.tbpTransverseSVG.TabIndex = 3
        Me.tbpTransverseSVG.Text = "tbpTransverseSVG"
        Me.tbpTransverseSVG.UseVisualStyleBackColor = True
        '
        'tbpCompactionCurve
        '
        Me.tbpCompactionCurve.Controls.Add(Me.ucCompactionCurves)
        Me.tbpCompactionCurve.Location = New System.Drawing.Point(4, 24)
        Me.tbpCompactionCurve.Name = "tbpCompactionCurve"
        Me.tbpCompactionCurve.Size = New System.Drawing.Size(713, 252)
        Me.tbpCompactionCurve.TabIndex = 4
        Me.tbpCompactionCurve.Text = "tbpCompactionCurve"
        Me.tbpCompactionCurve.UseVisualStyleBackColor = True
        '
        'tbpCoverage
        '
        Me.tbpCoverage.Controls.Add(Me.grdCoverage)
        Me.tbpCoverage.Location = New System.Drawing.Point(4, 24)
        Me.tbpCoverage.Name = "tbpCoverage"
        Me.tbpCoverage.Size = New System.Drawing.Size(713, 252)
        Me.tbpCoverage.TabIndex = 5
        Me.tbpCoverage.Text = "tbpCoverage"
        Me.tbpCoverage.UseVisualStyleBackColor = True
        '
        'AnalysisResultsSublotAllDataV
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.splitHorizontal)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Name = "AnalysisResultsSublotAllDataV"
        Me.Size = New System.Drawing.Size(721, 565)
        CType(Me.grdCoverage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitHorizontal.Panel1.ResumeLayout(False)
        Me.splitHorizontal.Panel2.ResumeLayout(False)
        CType(Me.splitHorizontal, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitHorizontal.ResumeLayout(False)
        Me.splitVertical.Panel1.ResumeLayout(False)
        Me.splitVertical.Panel1.PerformLayout()
        Me.splitVertical.Panel2.ResumeLayout(False)
        CType(Me.splitVertical, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitVertical.ResumeLayout(False)
        CType(Me.grdSublotDetails, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpLastSublot.ResumeLayout(False)
        Me.grpLastSublot.PerformLayout()
        Me.tabContents.ResumeLayout(False)
        Me.tbpDifferential.ResumeLayout(False)
        Me.tbpCompactionCurve.ResumeLayout(False)
        Me.tbpCoverage.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents lblHint As System.Windows.Forms.Label
    Private WithEvents splitHorizontal As System.Windows.Forms.SplitContainer
    Private WithEvents splitVertical As System.Windows.Forms.SplitContainer
    Private WithEvents grdSublotDetails As LORDATIX.UI.Win.GridEx
    Private WithEvents ucDifferential As AnalysisResultsDifferentialOneLot
    Private WithEvents lblLastSublot As System.Windows.Forms.Label
    Private WithEvents hostMap As System.Windows.Forms.Integration.ElementHost
    Private WithEvents grdCoverage As LORDATIX.UI.Win.GridEx
    Private WithEvents ucCompactionCurves As AnalysisWpfContentV
    Private WithEvents tabContents As System.Windows.Forms.TabControl
    Private WithEvents tbpDistribution As System.Windows.Forms.TabPage
    Private WithEvents tbpDifferential As System.Windows.Forms.TabPage
    Private WithEvents tbpSemivariogram As System.Windows.Forms.TabPage
    Private WithEvents tbpTransverseSVG As System.Windows.Forms.TabPage
    Private WithEvents tbpCompactionCurve As System.Windows.Forms.TabPage
    Private WithEvents tbpCoverage As System.Windows.Forms.TabPage
    Private WithEvents grpLastSublot As System.Windows.Forms.GroupBox
End Class
