' Shows the statistics of one AnalysisResults as a grid and its histograms as a chart. UpdateData
' fills the grid, draws the histogram, and builds annotation text from the grid's first two
' columns. When the chart copies an image to the clipboard or saves it to a file, both handlers
' swap in an image rendered with that text as a temporary label.
Imports LORDATIX.Properties
Imports C1.Win.C1Chart
Imports Norrilia.Common
Imports Norrilia.Reports

''' <summary>
''' This user control displays a histogram and a grid for statistics results.
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class ucAnalysisDistribution2
    Inherits DevExpress.XtraEditors.XtraUserControl
    Implements IDataContainer

    ''' <summary>
    ''' Holds one "name: value" line per grid row. It stays empty until UpdateData runs.
    ''' </summary>
    Private msAnnotation As String = String.Empty

    Private Sub chartHistogram_CopyImageToClipboard(ByRef aoImage As System.Drawing.Image) Handles chartHistogram.CopyImageToClipboard
        CreateAnnotatedImage(aoImage)
    End Sub

    Private Sub chartHistogram_SaveImageToFile(ByRef aoImage As System.Drawing.Image) Handles chartHistogram.SaveImageToFile
        CreateAnnotatedImage(aoImage)
    End Sub

    Public Sub New()

        ' This call is necessary for the Microsoft Windows Form Designer.
        Me.InitializeComponent()
        Me.grdResults.InitializeStyles(False)
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Adds a label at chart coordinate (2,2), renders the chart to PNG in memory, then removes the
    ''' label so the on-screen chart is left unchanged. The caller's image is replaced by the
    ''' result.
    ''' </summary>
    Private Sub CreateAnnotatedImage(ByRef aoImage As Image)
        ' Add annotation
        Dim loLabel As Label = chartHistogram.Chart.ChartLabels.LabelsCollection.AddNewLabel()
        loLabel.AttachMethod = AttachMethodEnum.Coordinate
        loLabel.AttachMethodData.X = 2
        loLabel.AttachMethodData.Y = 2
        loLabel.Compass = LabelCompassEnum.SouthEast
        loLabel.Style.BackColor = Color.White
        loLabel.Style.HorizontalAlignment = AlignHorzEnum.Near
        loLabel.Style.Border.BorderStyle = BorderStyleEnum.Solid
        loLabel.Text = msAnnotation
        loLabel.Visible = True

        Using loStream As New IO.MemoryStream()
            chartHistogram.Chart.SaveImage(loStream, System.Drawing.Imaging.ImageFormat.Png)
            loStream.Position = 0
            Using loTempImage As System.Drawing.Image = System.Drawing.Image.FromStream(loStream)
                ' An image loaded from a stream needs that stream to stay open. The Bitmap copy
                ' stays valid after both Using blocks dispose the stream and the temporary image.
                aoImage = New System.Drawing.Bitmap(loTempImage)
            End Using
        End Using

        'Remove annotation
        chartHistogram.Chart.ChartLabels.LabelsCollection.Remove(loLabel)
    End Sub

    Public Sub ClearData() Implements IDataContainer.ClearData
        grdResults.DataSource = Nothing
    End Sub

    Friend Sub UpdateData(ByVal aoResults As AnalysisResults, ByVal asMeasurement As String)
        ' Draw grid.
        grdResults.DataSource = DistributionReports.StatsToTable(aoResults.Statistics)
        grdResults.UpdateColumnFormats()
        ' Right-aligns the last column.
        grdResults.Cols(grdResults.Cols.Count - 1).TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.RightCenter
        grdResults.AutoSizeCols()
        ' Draw chart.
        DistributionReports.DrawHistogram2(chartHistogram.Chart, aoResults.Histograms, asMeasurement)

        ' Create annotation string
        Dim loSB As New System.Text.StringBuilder
        ' Every row from 0 up becomes one line. For example, a row holding X and 3 gives "X: 3".
        For liLoop As Int32 = 0 To grdResults.Rows.Count - 1
            loSB.AppendLine(grdResults(liLoop, 0).ToString & ": " & grdResults(liLoop, 1).ToString)
        Next liLoop
        ' TrimEnd drops the newline after the last line.
        msAnnotation = loSB.ToString.TrimEnd

    End Sub
End Class
