<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AnalysisResultsSublotOneDataV
    Inherits Norrilia.WinForms.IAnalysisContent

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AnalysisResultsSublotOneDataV))
        Me.chartAcceptance = New Norrilia.WinForms.ucChartC1()
        Me.SplitContainerControl1 = New DevExpress.XtraEditors.SplitContainerControl()
        Me.tabResults = New DevExpress.XtraTab.XtraTabControl()
        Me.tbpDistribution = New DevExpress.XtraTab.XtraTabPage()
        Me.grdDistribution = New LORDATIX.UI.Win.GridEx()
        Me.tbpMean = New DevExpress.XtraTab.XtraTabPage()
        Me.chartMean = New Norrilia.WinForms.ucChartC1()
        Me.tbpDifferential = New DevExpress.XtraTab.XtraTabPage()
        Me.tbpSVG = New DevExpress.XtraTab.XtraTabPage()
        Me.tbpAcceptance = New DevExpress.XtraTab.XtraTabPage()
        Me.hostMap = New System.Windows.Forms.Integration.ElementHost()
        Me.ucDifferential = New Norrilia.WinForms.ucAnalysisDifferentialAllLots()
        Me.ucSemivariogram = New Norrilia.WinForms.AnalysisAllSublotsTransverseSVG()
        CType(Me.SplitContainerControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainerControl1.SuspendLayout()
        CType(Me.tabResults, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabResults.SuspendLayout()
        Me.tbpDistribution.SuspendLayout()
        CType(Me.grdDistribution, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tbpMean.SuspendLayout()
        Me.tbpDifferential.SuspendLayout()
        Me.tbpSVG.SuspendLayout()
        Me.tbpAcceptance.SuspendLayout()
        Me.SuspendLayout()
        '
        'chartAcceptance
        '
        Me.chartAcceptance.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chartAcceptance.Location = New System.Drawing.Point(0, 0)
        Me.chartAcceptance.Name = "chartAcceptance"
        Me.chartAcceptance.Size = New System.Drawing.Size(725, 382)
        Me.chartAcceptance.TabIndex = 1
        '
        'SplitContainerControl1
        '
        Me.SplitContainerControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainerControl1.Horizontal = False
        Me.SplitContainerControl1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainerControl1.Name = "SplitContainerControl1"
        '
        'SplitContainerControl1.Panel1
        '
        Me.SplitContainerControl1.Panel1.Controls.Add(Me.hostMap)
        Me.SplitContainerControl1.Panel1.Text = "Panel1"
        '
        'SplitContainerControl1.Panel2
        '
        Me.SplitContainerControl1.Panel2.Controls.Add(Me.tabResults)
        Me.SplitContainerControl1.Panel2.Text = "Panel2"
        Me.SplitContainerControl1.Size = New System.Drawing.Size(731, 695)
        Me.SplitContainerControl1.SplitterPosition = 280
        Me.SplitContainerControl1.TabIndex = 2
        Me.SplitContainerControl1.Text = "SplitContainerControl1"
        '
        'tabResults
        '
        Me.tabResults.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabResults.Location = New System.Drawing.Point(0, 0)
        Me.tabResults.Name = "tabResults"
        Me.tabResults.SelectedTabPage = Me.tbpDistribution
        Me.tabResults.Size = New System.Drawing.Size(731, 410)
        Me.tabResults.TabIndex = 0
        Me.tabResults.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.tbpDistribution, Me.tbpMean, Me.tbpDifferential, Me.tbpSVG, Me.tbpAcceptance})
        '
        'tbpDistribution
        '
        Me.tbpDistribution.Controls.Add(Me.grdDistribution)
        Me.tbpDistribution.Name = "tbpDistribution"
        Me.tbpDistribution.Size = New System.Drawing.Size(725, 382)
        Me.tbpDistribution.Text = "tbpDistribution"
        '
        'grdDistribution
        '
        Me.grdDistribution.AllowCopy = False
        Me.grdDistribution.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        Me.grdDistribution.AllowEditing = False
        Me.grdDistribution.AllowPaste = False
        Me.grdDistribution.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        Me.grdDistribution.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.Light3D
        Me.grdDistribution.ColumnInfo = "10,1,0,0,0,105,Columns:"
        Me.grdDistribution.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdDistribution.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw
        Me.grdDistribution.Location = New System.Drawing.Point(0, 0)
        Me.grdDistribution.Name = "grdDistribution"
        Me.grdDistribution.Rows.DefaultSize = 21
        Me.grdDistribution.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row
        Me.grdDistribution.Size = New System.Drawing.Size(725, 382)
        Me.grdDistribution.StyleInfo = resources.GetString("grdDistribution.StyleInfo")
        Me.grdDistribution.TabIndex = 0
        '
        'tbpMean
        '
        Me.tbpMean.Controls.Add(Me.chartMean)
        Me.tbpMean.Name = "tbpMean"
        Me.tbpMean.Size = New System.Drawing.Size(725, 382)
        Me.tbpMean.Text = "tbpMean"
        '
        'chartMean
        '
        Me.chartMean.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chartMean.Location = New System.Drawing.Point(0, 0)
        Me.chartMean.Name = "chartMean"
        Me.chartMean.Size = New System.Drawing.Size(725, 382)
        Me.chartMean.TabIndex = 2
        '
        'tbpDifferential
        '
        Me.tbpDifferential.Controls.Add(Me.ucDifferential)
        Me.tbpDifferential.Name = "tbpDifferential"
        Me.tbpDifferential.Size = New System.Drawing.Size(725, 382)
        Me.tbpDifferential.Text = "tbpDifferential"
        '
        'tbpSVG
        '
        Me.tbpSVG.Controls.Add(Me.ucSemivariogram)
        Me.tbpSVG.Name = "tbpSVG"
        Me.tbpSVG.Size = New System.Drawing.Size(725, 382)
        Me.tbpSVG.Text = "tbpSVG"
        '
        'tbpAcceptance
        '
        Me.tbpAcceptance.Controls.Add(Me.chartAcceptance)
        Me.tbpAcceptance.Name = "tbpAcceptance"
        Me.tbpAcceptance.Size = New System.Drawing.Size(725, 382)
        Me.tbpAcceptance.Text = "tbpAcceptance"
        '
        'hostMap
        '
        Me.hostMap.Dock = System.Windows.Forms.DockStyle.Fill
        Me.hostMap.Location = New System.Drawing.Point(0, 0)
        Me.hostMap.Name = "hostMap"
        Me.hostMap.Size = New System.Drawing.Size(731, 280)
        Me.hostMap.TabIndex = 1
        Me.hostMap.Child = Nothing
        '
        'ucDifferential
        '
        Me.ucDifferential.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ucDifferential.Location = New System.Drawing.Point(0, 0)
        Me.ucDifferential.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.ucDifferential.Name = "ucDifferential"
        Me.ucDifferential.Size = New System.Drawing.Size(725, 382)
        Me.ucDifferential.TabIndex = 0
        '
        'ucSemivariogram
        '
        Me.ucSemivariogram.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ucSemivariogram.Location = New System.Drawing.Point(0, 0)
        Me.ucSemivariogram.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.ucSemivariogram.Name = "ucSemivariogram"
        Me.ucSemivariogram.Size = New System.Drawing.Size(725, 382)
        Me.ucSemivariogram.TabIndex = 0
        '
        'AnalysisResultsSublotDetailsV
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SplitContainerControl1)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Name = "AnalysisResultsSublotDetailsV"
        Me.Size = New System.Drawing.Size(731, 695)
        CType(Me.SplitContainerControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerControl1.ResumeLayout(False)
        CType(Me.tabResults, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabResults.ResumeLayout(False)
        Me.tbpDistribution.ResumeLayout(False)
        CType(Me.grdDistribution, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tbpMean.ResumeLayout(False)
        Me.tbpDifferential.ResumeLayout(False)
        Me.tbpSVG.ResumeLayout(False)
        Me.tbpAcceptance.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub


    Private WithEvents chartAcceptance As ucChartC1
    Private WithEvents SplitContainerControl1 As DevExpress.XtraEditors.SplitContainerControl
    Private WithEvents tabResults As DevExpress.XtraTab.XtraTabControl
    Private WithEvents tbpDistribution As DevExpress.XtraTab.XtraTabPage
    Private WithEvents tbpMean As DevExpress.XtraTab.XtraTabPage
    Private WithEvents chartMean As ucChartC1
    Private WithEvents tbpAcceptance As DevExpress.XtraTab.XtraTabPage
    Private WithEvents grdDistribution As LORDATIX.UI.Win.GridEx
    Private WithEvents tbpDifferential As DevExpress.XtraTab.XtraTabPage
    Private WithEvents ucDifferential As ucAnalysisDifferentialAllLots
    Private WithEvents tbpSVG As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents ucSemivariogram As AnalysisAllSublotsTransverseSVG
    Private WithEvents hostMap As System.Windows.Forms.Integration.ElementHost
End Class
