' Shows the color legend for one measurement of a machine project as a title and a list of colored
' swatches, and lets the user edit that legend. UpdateLegend must run first. It stores the
' project, its legend collection and the measurement. GetLegend uses those to pick the legend, and
' the customize menu handler reads them later. The handler edits the legend through a modal WPF
' dialog and writes the chosen background color and levels back into it.
Imports LORDATIX
Imports LORDATIX.UI.Win
Imports LORDATIX.Properties
Imports Norrilia.Common
Imports Norrilia.Languages
Imports System.Windows.Interop

Namespace Norrilia.WinForms
Friend NotInheritable Class LegendV
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Source name passed to the event log trace.
    ''' </summary>
    Private Const csName As String = "LegendV"

    ''' <summary>
    ''' Set by UpdateLegend together with Legends and SelectedMeasurement; after a call with no
    ''' project all three are Nothing or None.
    ''' </summary>
    Private Property CurrentProject As MachineProject
    Private Property Legends As Norrilia.Common.DataLegendCollection
    Private Property SelectedMeasurement As Norrilia.Readers.eDataSource

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.Font = System.Drawing.SystemFonts.MessageBoxFont
        ' The title keeps its current font family but is two points larger and bold, so it stands
        ' out over the list.
        lblLegendTitle.Font = New Drawing.Font( _
                                 lblLegendTitle.Font.FontFamily.Name, _
                                 lblLegendTitle.Font.Size + 2, _
                                 FontStyle.Bold)
        mnuLegendCustomize.Text = Strings.Customize

    End Sub

    Private Sub mnuLegendCustomize_Click(sender As Object, e As EventArgs) Handles mnuLegendCustomize.Click

        Workspace.EventLog.AddTrace(csName, "mnuLegendCustomize_Click")

        Dim oLegend As DataLegend = Me.GetLegend()
        Dim sCaption As String = MachineProject.MeasurementToString(Me.SelectedMeasurement)
        ' Requires an earlier UpdateLegend call with a project, since the caption, category and
        ' key come from CurrentProject.
        Dim oLegendVM As New Norrilia.WPFContent.LegendVM(oLegend, sCaption, Me.CurrentProject.Category, Me.CurrentProject.Key)
        Dim oVm As New Norrilia.WPFContent.CustomizeLegendVM(oLegendVM)

        Dim window As New Norrilia.WPFContent.CustomizeLegend With {
                .DataContext = oVm
            }
        ' Makes the WinForms parent form the owner of the WPF dialog, so the modal window stays
        ' over it.
        Dim ownerHelper = New WindowInteropHelper(window)
        ownerHelper.Owner = Me.ParentForm.Handle
        window.ShowDialog()

        If oVm.Accepted Then
            ' The WPF brush color is converted to ARGB before it becomes a drawing color.
            oLegend.BackgroundColor.SetValue(Drawing.Color.FromArgb(oVm.SelectedBackground.Brush.Color.ToARGB()))
            ' Levels are added between BeginUpdate and EndUpdate so the legend takes the whole set
            ' as one change, in the dialog's sorted view order.
            oLegend.BeginUpdate()
            For Each oItem As Norrilia.WPFContent.CustomizeLegendItemVM In oVm.SortedLegendItems.View
                oLegend.AddLevel(oItem.Level, ColorUtils.GetKnownColor(oItem.BrushInfo.Brush.Color.ToARGB()))
            Next
            oLegend.EndUpdate()
        End If
    End Sub

    Private Function GetLegend() As DataLegend

        Return Me.Legends.ItemByType(Me.SelectedMeasurement)

    End Function

    ''' <summary>
    ''' Updates legend 
    ''' </summary>
    ''' <param name="aoProject"></param>
    ''' <param name="aiMeasurement"></param>
    ''' <remarks>Leave aiMeasurement in 0 if not chartView</remarks>
    Friend Sub UpdateLegend(ByVal aoProject As MachineProject, ByVal aiMeasurement As Norrilia.Readers.eDataSource)

        ' Everything from the previous call is cleared first, so a Nothing project leaves an empty
        ' list and title.
        Me.lboxLegend.Items.Clear()
        Me.lboxLegend.ImageList = Nothing
        Me.imlLevels.Images.Clear()
        Me.CurrentProject = aoProject

        If aoProject Is Nothing Then
            Me.lblLegendTitle.Text = String.Empty
            Me.SelectedMeasurement = Norrilia.Readers.eDataSource.None
            Me.Legends = Nothing
            Exit Sub
        End If

        Me.SelectedMeasurement = aiMeasurement
        Me.Legends = Me.CurrentProject.DataLegends
        Dim sCaption As String
        Dim iNewImageList As Integer


        Dim oLegend As DataLegend = Me.GetLegend
        Me.lboxLegend.BackColor = Drawing.Color.Black
        Me.lboxLegend.ForeColor = Drawing.Color.White
        sCaption = MachineProject.MeasurementToString(Me.SelectedMeasurement)
        ' When the legend has a unit, its short symbol is appended straight after the measurement
        ' name.
        If oLegend.MeasurementUnit <> Units.eUnit.None Then
            sCaption &= Units.UnitConversion.Units(oLegend.MeasurementUnit).ToString(Units.UnitFormat.Short)
        End If
        Me.lblLegendTitle.Text = sCaption
        Me.lboxLegend.ImageList = Me.imlLevels
        ' Builds one list item per level, labelled with its lower bound and shown with a 16 by 16
        ' swatch.
        For iIndex As Integer = 0 To oLegend.Levels.Count - 1
            Dim oDataLegendLevel As DataLegendLevel
            Dim oItem As DevExpress.XtraEditors.Controls.ImageListBoxItem
            Dim oGraphic As Drawing.Graphics = Nothing
            Dim oBrush As Drawing.SolidBrush = Nothing
            Dim oBitmap As Drawing.Bitmap = Nothing

            Try
                oDataLegendLevel = oLegend.Levels.Item(iIndex)
                oItem = New DevExpress.XtraEditors.Controls.ImageListBoxItem(oDataLegendLevel.LowerBound.ToString())
                oBitmap = New Drawing.Bitmap(16, 16)
                oGraphic = Drawing.Graphics.FromImage(oBitmap)
                oBrush = New Drawing.SolidBrush(oDataLegendLevel.Color.GetValue)
                ' The fill covers pixels 1 to 14 and the black outline covers pixels 0 and 15, so
                ' each swatch has a one pixel border.
                oGraphic.FillRectangle(oBrush, 1, 1, 14, 14)
                oGraphic.DrawRectangle(Drawing.Pens.Black, 0, 0, 15, 15)
                imlLevels.Images.Add(oBitmap)
                ' The counter advances only after a bitmap is added, so each item's index matches
                ' its swatch's position in imlLevels.
                oItem.ImageIndex = iNewImageList
                iNewImageList += 1

                Me.lboxLegend.Items.Add(oItem)
            Catch ex As Exception
                If Not oBitmap Is Nothing Then
                    oBitmap.Dispose()
                End If
            Finally
                If Not oBrush Is Nothing Then
                    oBrush.Dispose()
                End If
                If Not oGraphic Is Nothing Then
                    oGraphic.Dispose()
                End If
            End Try
        Next
        Me.lboxLegend.AutoSizeHeight()

        Dim oSize As System.Drawing.Size = System.Windows.Forms.TextRenderer.MeasureText(Norrilia.Languages.Strings.Customize, Me.lblLegendTitle.Font)
        ' Example: a text height of 20 and a bottom padding of 4 give a 24 pixel title, so the
        ' list starts at top 26; with a 100 pixel list the control is 127 high. The width comes
        ' from measuring the Customize text and is never smaller than MinimumSize.Width.
        Me.lblLegendTitle.Height = oSize.Height + Me.lblLegendTitle.Padding.Bottom
        Me.lboxLegend.Top = Me.lblLegendTitle.Height + 2
        Me.lboxLegend.Width = Me.lblLegendTitle.Width
        Me.Height = Me.lboxLegend.Top + Me.lboxLegend.Height + 1
        Me.Width = Math.Max(oSize.Width + Me.lblLegendTitle.Padding.Left + Me.lblLegendTitle.Padding.Right, Me.MinimumSize.Width)

        Me.lblLegendTitle.Text = sCaption

    End Sub

End Class

End Namespace
