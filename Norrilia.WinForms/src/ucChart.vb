' Provides a chart panel with a toolbar that exports the chart's data as text, or its picture as
' PNG, to the clipboard or to a file. Each export button first raises a ByRef event so the host
' can supply its own table or image. When no handler fills the argument, the chart's own
' DataSource or rendering is used. Every export runs inside a telemetry activity, and failures are
' recorded. Hovering over a series point shows that point's String Tag as a tooltip.
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports DevExpress.XtraCharts
Imports DevExpress.XtraEditors
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Reports
Imports Norrilia.WPFContent

Friend NotInheritable Class ucChart
    Inherits XtraUserControl

    Public Sub New()

        ' Этот вызов является обязательным для дизайнера.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().

    End Sub


#Region " CONSTANTS "

    Const csName As String = "ucChart"

#End Region

#Region " EVENTS "

    ''' <summary>
    ''' Handlers may assign a table to the ByRef argument to replace the chart's DataSource for
    ''' export; a supplied table is disposed once the export ends.
    ''' </summary>
    Friend Event DataForExport(
        ByRef aoTable As DataTable)

    ''' <summary>
    ''' A handler may supply the image to copy; if left Nothing, the chart copies its own rendering,
    ''' and a supplied image is disposed afterwards.
    ''' </summary>
    Friend Event CopyImageToClipboard(
            ByRef aoImage As Image)

    ''' <summary>
    ''' A handler may supply the image to save; if left Nothing, the chart exports itself, and a
    ''' supplied image is disposed afterwards.
    ''' </summary>
    Friend Event SaveImageToFile(
            ByRef aoImage As Image)

#End Region


#Region " MEMBERS "


    Private mAllowDataCopy As Boolean = True


#End Region


#Region " PROPERTIES "

    ''' <summary>
    ''' Setting it also shows or hides the two data-export buttons; the image buttons stay visible
    ''' either way.
    ''' </summary>
    Friend Property AllowDataCopy As Boolean
        Get
            Return mAllowDataCopy
        End Get
        Set(value As Boolean)
            mAllowDataCopy = value
            tsbDataToClipboard.Visible = value
            tsbDataToFile.Visible = value

        End Set
    End Property

#End Region

#Region " EVENTS MEMBERS "

    Private Sub tsbDataToClipboard_Click(sender As Object, e As EventArgs) Handles tsbDataToClipboard.Click

        Dim loTable As DataTable = Nothing
        ' Activity
        Using loActivity As Activity = TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(tsbDataToClipboard_Click)}")

            Dim llDontDispose As Boolean
            ' Raised before the Try, so an exception from a handler or from the cast below is not
            ' caught here. Without a handler-supplied table, the chart's DataSource must be a
            ' DataTable or Nothing for the cast to succeed.
            RaiseEvent DataForExport(loTable)
            If loTable Is Nothing Then
                loTable = CType(Chart.DataSource, DataTable)
            Else
                ' The flag is set only for a handler-supplied table, so the Finally block disposes
                ' that table and never the chart's own DataSource.
                llDontDispose = True
            End If

            Try
                ' The whole table is written to the in-memory writer with the current culture
                ' before the text goes to the clipboard in one call.
                Using loWriter As New StringWriter(CultureInfo.CurrentCulture)
                    WpfUtils.SaveDataTableToStream(loTable, loWriter)
                    Clipboard.SetText(loWriter.ToString())
                End Using

            Catch ex As Exception
                ' The activity is Nothing when no listener samples it.
                loActivity?.AddException(ex).SetStatus(ActivityStatusCode.Error)
                MessageBox.Show(Me.ParentForm, ex.Message, Strings.AppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                If llDontDispose Then
                    loTable.Dispose()
                End If

            End Try

        End Using

    End Sub

    Private Sub tsbDataToFile_Click(sender As Object, e As EventArgs) Handles tsbDataToFile.Click
        Dim lsFileName = Utils.AskFileSaveName(ParentForm, ".txt", "Text File (*.txt)|*.txt", String.Empty)
        ' An empty name ends the click before any activity starts or event is raised.
        If lsFileName.Length = 0 Then Exit Sub

        Dim loTable As DataTable = Nothing
        ' Activity
        Using loActivity As Activity = TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(tsbDataToFile_Click)}")

            Dim llDontDispose As Boolean
            RaiseEvent DataForExport(loTable)
            If loTable Is Nothing Then
                loTable = CType(Chart.DataSource, DataTable)
            Else
                llDontDispose = True
            End If

            Try
                ' StreamWriter creates or overwrites the chosen file; an I/O error lands in the
                ' Catch, which records it and shows its message.
                Using loWriter As New StreamWriter(lsFileName)
                    WpfUtils.SaveDataTableToStream(loTable, loWriter)
                End Using

            Catch oException As Exception
                Instrumentation.AddException(Of ucChart)(oException)
                MessageBox.Show(Me.ParentForm, oException.Message, Strings.AppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                If llDontDispose Then
                    loTable.Dispose()
                End If

            End Try

        End Using

    End Sub

    Private Sub tsbImageToClipboard_Click(sender As Object, e As EventArgs) Handles tsbImageToClipboard.Click

        ' Activity
        Using loActivity As Activity = TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(tsbImageToClipboard_Click)}")

            Dim loImage As Image = Nothing
            ' A handler-supplied image is placed on the clipboard and then disposed in Finally;
            ' otherwise the chart copies its own rendering.
            RaiseEvent CopyImageToClipboard(loImage)
            Try

                If loImage Is Nothing Then
                    Chart.ExportToClipboard()
                Else
                    Clipboard.SetImage(loImage)
                End If

            Catch ex As Exception
                ' Failures here are only recorded on the activity; unlike the other exports, no
                ' message is shown to the user.
                loActivity?.AddException(ex).SetStatus(ActivityStatusCode.Error)
            Finally
                loImage?.Dispose()
            End Try
        End Using

    End Sub

    Private Sub tsbImageToFile_Click(sender As Object, e As EventArgs) Handles tsbImageToFile.Click
        Dim lsFileName = Utils.AskFileSaveName(ParentForm, ".png", "PNG Image (*.png)|*.png", String.Empty)
        If lsFileName.Length = 0 Then Exit Sub

        ' The activity is not kept in a variable, but End Using still disposes it, which ends it.
        Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(tsbImageToFile_Click)}")

            Dim loImage As Image = Nothing

            Try
                ' Here the event is raised inside the Try, so handler exceptions are reported the
                ' same way as save errors.
                RaiseEvent SaveImageToFile(loImage)
                If loImage Is Nothing Then
                    Chart.ExportToImage(lsFileName, Drawing.Imaging.ImageFormat.Png)
                Else
                    loImage.Save(lsFileName, Drawing.Imaging.ImageFormat.Png)
                End If

            Catch ex As Exception
                Instrumentation.AddException(Of ucChart)(ex)
                MessageBox.Show(Me.ParentForm, ex.Message, Strings.AppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                loImage?.Dispose()
            End Try

        End Using

    End Sub

    ''' <summary>
    ''' Toolbar icons are loaded from resources by name, and tooltips come from the localized
    ''' Strings.
    ''' </summary>
    Private Sub ucChart_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        tsbDataToClipboard.Image = Utils.LoadResourceAsImage("ChartDataToClipboard_16.png")
        tsbDataToFile.Image = Utils.LoadResourceAsImage("ChartDataToFile_16.png")
        tsbImageToClipboard.Image = Utils.LoadResourceAsImage("ChartImageToClipboard_16.png")
        tsbImageToFile.Image = Utils.LoadResourceAsImage("ChartImageToFile_16.png")

        tsbImageToFile.ToolTipText = Strings.ChartImageToFile
        tsbImageToClipboard.ToolTipText = Strings.ChartImageToClipboard
        tsbDataToClipboard.ToolTipText = Strings.ChartDataToClipboard
        tsbDataToFile.ToolTipText = Strings.ChartDataToFile

    End Sub

    Private Sub Chart_ObjectHotTracked(sender As Object, e As HotTrackEventArgs) Handles Chart.ObjectHotTracked

        Dim lsNewToolTip As String = String.Empty
        ' Static keeps the last tooltip across calls for this control instance, so SetToolTip runs
        ' only when the text changes, not on every hover event.
        Static lsOldToolTip As String = String.Empty

        ' Cancelling stops the chart's own hot-track highlighting; this handler only drives the
        ' tooltip.
        e.Cancel = True
        If e.HitInfo.SeriesPoint IsNot Nothing _
        AndAlso e.HitInfo.SeriesPoint.Tag IsNot Nothing Then
            ' A Tag that is not a String, like a missing point or Tag, yields an empty text, which
            ' clears the tooltip.
            lsNewToolTip = TryCast(e.HitInfo.SeriesPoint.Tag, String)
            If lsNewToolTip Is Nothing Then lsNewToolTip = String.Empty

        End If

        If lsNewToolTip <> lsOldToolTip Then
            lsOldToolTip = lsNewToolTip
            ttChart.SetToolTip(Chart, lsNewToolTip)
        End If

    End Sub

    ''' <summary>
    ''' Removing all series and titles makes the chart show asEmptyText; the DataSource itself is
    ''' left unchanged.
    ''' </summary>
    Friend Sub Clear(asEmptyText As String)
        Chart.EmptyChartText.Text = asEmptyText
        Chart.Titles.Clear()
        Chart.Series.Clear()

    End Sub

#End Region

End Class
