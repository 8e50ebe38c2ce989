<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AnalysisAllSublotsTransverseSVG
    Inherits IAnalysisContent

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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AnalysisAllSublotsTransverseSVG))
        Me.grdSummary = New LORDATIX.UI.Win.GridEx()
        Me.ucResults = New Norrilia.WinForms.ResultsSwitcher()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.grdTsi = New LORDATIX.UI.Win.GridEx()
        CType(Me.grdSummary, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.grdTsi, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grdSummary
        '
        Me.grdSummary.AllowCopy = True
        Me.grdSummary.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        Me.grdSummary.AllowEditing = False
        Me.grdSummary.AllowPaste = False
        Me.grdSummary.AllowResizing = C1.Win.C1FlexGrid.AllowResizingEnum.None
        Me.grdSummary.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        Me.grdSummary.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.Light3D
        Me.grdSummary.ColumnInfo = "0,0,0,0,0,100,Columns:"
        Me.grdSummary.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw
        Me.grdSummary.HighLight = C1.Win.C1FlexGrid.HighLightEnum.WithFocus
        Me.grdSummary.Location = New System.Drawing.Point(3, 3)
        Me.grdSummary.Name = "grdSummary"
        Me.grdSummary.Rows.Count = 1
        Me.grdSummary.Rows.DefaultSize = 20
        Me.grdSummary.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.grdSummary.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Cell
        Me.grdSummary.Size = New System.Drawing.Size(250, 116)
        Me.grdSummary.StyleInfo = resources.GetString("grdSummary.StyleInfo")
        Me.grdSummary.TabIndex = 0
        '
        'ucResults
        '
        Me.ucResults.Location = New System.Drawing.Point(3, 247)
        Me.ucResults.Name = "ucResults"
        Me.ucResults.Size = New System.Drawing.Size(573, 219)
        Me.ucResults.TabIndex = 1
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.ucResults, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.grdSummary, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.grdTsi, 0, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(579, 469)
        Me.TableLayoutPanel1.TabIndex = 3
        '
        'grdTsi
        '
        Me.grdTsi.AllowCopy = True
        Me.grdTsi.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None
        Me.grdTsi.AllowEditing = False
        Me.grdTsi.AllowPaste = False
        Me.grdTsi.AllowResizing = C1.Win.C1FlexGrid.AllowResizingEnum.None
        Me.grdTsi.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        Me.grdTsi.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.Light3D
        Me.grdTsi.ColumnInfo = "0,0,0,0,0,100,Columns:"
        Me.grdTsi.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw
        Me.grdTsi.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.grdTsi.Location = New System.Drawing.Point(3, 125)
        Me.grdTsi.Name = "grdSummary"
        Me.grdTsi.Rows.Count = 1
        Me.grdTsi.Rows.DefaultSize = 20
        Me.grdTsi.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.grdTsi.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Cell
        Me.grdTsi.Size = New System.Drawing.Size(292, 116)
        Me.grdTsi.StyleInfo = resources.GetString("grdTsi.StyleInfo")
        Me.grdTsi.TabIndex = 0
        '
        'AnalysisAllSublotsTransverseSVG
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.DoubleBuffered = True
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Name = "AnalysisAllSublotsTransverseSVG"
        Me.Size = New System.Drawing.Size(579, 469)
        CType(Me.grdSummary, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.grdTsi, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents grdSummary As LORDATIX.UI.Win.GridEx
    Friend WithEvents ucResults As ResultsSwitcher
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Private WithEvents grdTsi As LORDATIX.UI.Win.GridEx
End Class
