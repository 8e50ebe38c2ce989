' Provides a chart control whose toolbar exports the chart's data as text or its picture as PNG,
' to the clipboard or to a file. Each export first raises an event so the host form can hand over
' its own DataTable or Image through a ByRef argument. If no handler fills it, the control falls
' back to the chart's DataSource or its built-in export. File exports ask for a name first and
' stop quietly when none is chosen. A hover handler shows each point's string Tag as a tooltip.
Imports System.IO
Imports Norrilia.Reports
Imports Norrilia.Common.Workspace

Namespace Norrilia.WinForms
Friend NotInheritable Class ucChart

    Private Const csName As String = "ucChart"

    ''' <summary>
    ''' Handlers may set the ByRef table; a table supplied this way is disposed by the control once
    ''' exporting finishes.
    ''' </summary>
    Friend Delegate Sub DataForExportEventHandler(ByRef aoTable As DataTable)
    Friend Event DataForExport As DataForExportEventHandler

    ''' <summary>
    ''' A handler may set the ByRef image; when it stays Nothing the chart copies itself.
    ''' </summary>
    Friend Delegate Sub CopyImageToClipboardEventHandler(ByRef aoImage As System.Drawing.Image)
    Friend Event CopyImageToClipboard As CopyImageToClipboardEventHandler

    ''' <summary>
    ''' A handler may set the ByRef image; the control saves it as PNG and then disposes it.
    ''' </summary>
    Friend Delegate Sub SaveImageToFileEventHandler(ByRef aoImage As System.Drawing.Image)
    Friend Event SaveImageToFile As SaveImageToFileEventHandler

    Private Sub tsbDataToClipboard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbDataToClipboard.Click

        Dim llDelete As Boolean
        Dim loWriter As StringWriter = Nothing
        Dim loTable As DataTable = Nothing

        EventLog.AddTrace(csName, "tsbDataToClipboard_Click")

        ' A non-Nothing table came from a handler and must be disposed here; the chart's own
        ' DataSource is left alone.
        RaiseEvent DataForExport(loTable)
        If loTable Is Nothing Then
            loTable = Chart.DataSource
        Else
            llDelete = True
        End If
        Try
            ' Using the current culture keeps numbers and dates in the user's local format in the
            ' copied text.
            loWriter = New StringWriter(System.Globalization.CultureInfo.CurrentCulture)
            Norrilia.WPFContent.WpfUtils.SaveDataTableToStream(loTable, loWriter)
            Clipboard.SetText(loWriter.ToString)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message)
        Finally
            If loWriter IsNot Nothing Then loWriter.Close()
            ' Only a handler-supplied table is disposed, so the chart keeps its DataSource.
            If llDelete Then loTable.Dispose()
        End Try

    End Sub

    Private Sub tsbDataToFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbDataToFile.Click

        Dim lsName As String
        Dim llDelete As Boolean
        Dim loTable As DataTable = Nothing
        Dim loWriter As StreamWriter = Nothing

        EventLog.AddTrace(csName, "tsbDataToFile_Click")

        ' The file name is asked for before the event is raised, so cancelling the dialog never
        ' makes a handler build a table.
        lsName = Utils.AskFileSaveName(ParentForm, ".txt", "Text File (*.txt)|*.txt", String.Empty)
        If lsName.Length = 0 Then Return

        RaiseEvent DataForExport(loTable)
        If loTable Is Nothing Then
            loTable = Chart.DataSource
        Else
            llDelete = True
        End If
        Try
            loWriter = New StreamWriter(lsName)
            Norrilia.WPFContent.WpfUtils.SaveDataTableToStream(loTable, loWriter)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message)
        Finally
            If loWriter IsNot Nothing Then loWriter.Close()
            If llDelete Then loTable.Dispose()
        End Try

    End Sub

    Private Sub tsbImageToClipboard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbImageToClipboard.Click

        Dim loImage As Image = Nothing

        EventLog.AddTrace(csName, "tsbImageToClipboard_Click")

        RaiseEvent CopyImageToClipboard(loImage)
        If loImage Is Nothing Then
            Chart.ExportToClipboard()
        Else
            Clipboard.SetImage(loImage)
        End If

    End Sub

    Private Sub tsbImageToFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbImageToFile.Click

        Dim lsName As String
        Dim loImage As Image = Nothing

        EventLog.AddTrace(csName, "tsbImageToFile_Click")

        ' An empty name means the dialog was cancelled, so no image is requested or written.
        lsName = Utils.AskFileSaveName(ParentForm, ".png", "PNG Image (*.png)|*.png", String.Empty)
        If lsName.Length = 0 Then Return

        RaiseEvent SaveImageToFile(loImage)
        If loImage Is Nothing Then
            Chart.ExportToImage(lsName, System.Drawing.Imaging.ImageFormat.Png)
        Else
            loImage.Save(lsName, System.Drawing.Imaging.ImageFormat.Png)
            ' The image is disposed only after Save returns.
            loImage.Dispose()
        End If

    End Sub

    Private Sub ucChart_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        tsbDataToClipboard.Image = Utils.LoadResourceAsImage("ChartDataToClipboard_16.png")
        tsbDataToFile.Image = Utils.LoadResourceAsImage("ChartDataToFile_16.png")
        tsbImageToClipboard.Image = Utils.LoadResourceAsImage("ChartImageToClipboard_16.png")
        tsbImageToFile.Image = Utils.LoadResourceAsImage("ChartImageToFile_16.png")

        tsbImageToFile.ToolTipText = Languages.Strings.ChartImageToFile
        tsbImageToClipboard.ToolTipText = Languages.Strings.ChartImageToClipboard
        tsbDataToClipboard.ToolTipText = Languages.Strings.ChartDataToClipboard
        tsbDataToFile.ToolTipText = Languages.Strings.ChartDataToFile

    End Sub

    ''' <summary>
    ''' Turns a hovered series point's string Tag into the chart's tooltip and cancels the chart's
    ''' own hot-tracking.
    ''' </summary>
    Private Sub Chart_ObjectHotTracked(ByVal sender As Object, ByVal e As DevExpress.XtraCharts.HotTrackEventArgs) Handles Chart.ObjectHotTracked

        ' Static keeps the last tip between calls, so SetToolTip runs only when the text changes
        ' rather than on every mouse move.
        Static lsTip As String = String.Empty
        Dim lsText As String = String.Empty

        e.Cancel = True
        If e.HitInfo.SeriesPoint IsNot Nothing AndAlso e.HitInfo.SeriesPoint.Tag IsNot Nothing Then
            lsText = TryCast(e.HitInfo.SeriesPoint.Tag, String)
            ' A Tag that is not a string gives empty text, which clears the tooltip just like
            ' hovering empty space.
            If lsText Is Nothing Then lsText = String.Empty
        End If
        If lsText <> lsTip Then
            lsTip = lsText
            ttChart.SetToolTip(Me.Chart, lsText)
        End If

    End Sub

    ''' <summary>
    ''' Removes titles and series and sets the text the chart shows while it has no data.
    ''' </summary>
    Friend Sub Clear(ByVal asEmptyText As String)

        Chart.EmptyChartText.Text = asEmptyText
        Chart.Titles.Clear()
        Chart.Series.Clear()

    End Sub

End Class
End Namespace
