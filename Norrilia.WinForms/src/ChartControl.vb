' Hosts a WPF C1Chart inside a WinForms control through an element host, with a toolbar to copy or
' save the chart image, reset the zoom and show or hide the legend. Zoom or pan actions on the
' chart and moves of its X-axis scrollbar are turned into absolute X-axis bounds and reported
' through AxisXRangeChanged. The save dialog gets its starting folder from the host through the
' ByRef FileDirectoryRequested event and reports a new choice back through FileDirectoryChanged.
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports C1.WPF.C1Chart
Imports C1.WPF.C1Chart.Extended
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Reports
Friend NotInheritable Class ChartControl
    Private Const csName As String = NameOf(ChartControl)

    Public Event ChartLoaded()
    Public Event AxisXRangeChanged(afMin As Double, afMax As Double)
    Public Event SaveImageToFile(ByRef aoImage As Image)
    Public Event FileDirectoryChanged(asPath As String)
    Public Event FileDirectoryRequested(ByRef asPath As String)

    ''' <summary>
    ''' WithEvents lets the Handles clause follow whichever scrollbar instance is assigned, so a
    ''' newly created bar is wired up with no explicit AddHandler.
    ''' </summary>
    Private WithEvents moAxisXScrollbar As AxisScrollBar
    Private _Chart As C1Chart
    Public ReadOnly Property Chart As C1Chart
        Get
            Return _Chart
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        Me.DockPadding.Left = 1
        Me.DockPadding.Right = 1
        Me.DockPadding.Bottom = 1
        Me.tsChart.Renderer = New ToolStripSystemRenderer2
        Me.tsbDataToClipboard.Image = Utils.LoadResourceAsImage("ChartDataToClipboard_16.png")
        Me.tsbDataToFile.Image = Utils.LoadResourceAsImage("ChartDataToFile_16.png")
        Me.tsbImageToClipboard.Image = Utils.LoadResourceAsImage("ChartImageToClipboard_16.png")
        Me.tsbImageToFile.Image = Utils.LoadResourceAsImage("ChartImageToFile_16.png")
        Me.tsbImageToClipboard.Text = Strings.ChartImageToClipboard
        Me.tsbImageToFile.Text = Strings.ChartImageToFile
        Me.tsbZoomFit.Text = Strings.ZoomToFit
        Me.tsbLegend.Text = Strings.Legend
        ' The chart is created here rather than in the designer, so its events are attached with
        ' AddHandler below instead of Handles.
        _Chart = New C1Chart()
        Me.hostChart.Child = Chart
        AddHandler Chart.ActionLeave, AddressOf ucChart_ActionLeave
        AddHandler Chart.Loaded, AddressOf ucChart_ChartLoaded
    End Sub

    Private Sub tsbImageToClipboard_Click(sender As Object, e As EventArgs) Handles tsbImageToClipboard.Click
        ' Errors are only recorded on the telemetry activity and are not shown to the user; the
        ' null-conditional call skips recording when no activity was started.
        Using loActivity = Norrilia.WPFContent.TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(tsbImageToClipboard_Click)}")
            Try
                Using loBitmap = Norrilia.Reports.ReportUtils.SaveToImage(Me.Chart)
                    Clipboard.SetImage(loBitmap)
                End Using
            Catch ex As Exception
                loActivity?.AddException(ex).SetStatus(ActivityStatusCode.Error)
            End Try
        End Using
    End Sub
    Private Sub tsbImageToFile_Click(sender As Object, e As EventArgs) Handles tsbImageToFile.Click
        Dim lsFileName = AskFileSaveName(Me.ParentForm, ".png", "PNG Image (*.png)|*.png", "")
        ' An empty name means the user cancelled the dialog.
        If lsFileName.Length = 0 Then Exit Sub

        Using Norrilia.WPFContent.TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(tsbImageToFile_Click)}")
            Try
                ' FileMode.Create overwrites an existing file; any failure is logged and shown in
                ' a message box.
                Using lo = New FileStream(lsFileName, FileMode.Create)
                    Export.SaveImage(Me.Chart, lo, ImageFormat.Png)
                End Using
            Catch ex As Exception
                Instrumentation.AddException(Of ChartControl)(ex)
                MessageBox.Show(Me.ParentForm, ex.Message, Strings.AppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' After each chart action, an X-axis scrollbar is attached if there is none, so a zoomed range
    ''' can be scrolled. Then the visible range is reported.
    ''' </summary>
    Private Sub ucChart_ActionLeave(sender As Object, e As EventArgs)
        If Me.Chart.View.AxisX.ScrollBar Is Nothing Then
            Me.moAxisXScrollbar = New AxisScrollBar
            Me.Chart.View.AxisX.ScrollBar = Me.moAxisXScrollbar
        End If
        NotifyRangeChangeX(Me.Chart.View.AxisX.Scale, Me.Chart.View.AxisX.Value)
    End Sub

    Private Sub ucChart_ChartLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
        RaiseEvent ChartLoaded()
    End Sub

    Private Sub moAxisXScrollbar_AxisRangeChanged(sender As Object, e As AxisRangeChangedEventArgs) Handles moAxisXScrollbar.AxisRangeChanged
        NotifyRangeChangeX(e.Scale, e.Value)
    End Sub

    ''' <summary>
    ''' Вызывает окно сохранения файла и возвращает выбранное имя или пустую строку, если пользователь его не выбрал
    ''' </summary>
    Private Function AskFileSaveName(aoParentForm As IWin32Window, asExtension As String, asFilter As String, asFileName As String) As String
        Dim lsResult = String.Empty
        Dim lsPvtDir = String.Empty
        Using loFileDialog As New SaveFileDialog()
            ' The host may fill lsPvtDir through the ByRef argument; if it stays empty, the dialog
            ' opens in its default folder.
            RaiseEvent FileDirectoryRequested(lsPvtDir)
            loFileDialog.DefaultExt = asExtension
            loFileDialog.Filter = asFilter
            ' The dialog is shown again after a too-long path warning; only Cancel or a valid name
            ' ends the loop.
            Do
                If Not String.IsNullOrEmpty(lsPvtDir) Then
                    loFileDialog.InitialDirectory = lsPvtDir
                End If
                loFileDialog.FileName = asFileName
                If loFileDialog.ShowDialog(aoParentForm) = DialogResult.OK Then
                    Try
                        lsResult = loFileDialog.FileName
                        ' The full chosen file name is passed, not just its directory. It is
                        ' raised only when the folder differs from the one the host supplied.
                        If (Not Path.GetDirectoryName(lsResult) = lsPvtDir) Then
                            RaiseEvent FileDirectoryChanged(lsResult)
                        End If
                        Return lsResult
                    Catch ex As PathTooLongException
                        lsResult = String.Empty
                        MessageBox.Show(aoParentForm, Strings.WarningPathTooLong, Strings.AppName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End Try
                Else
                    Exit Do
                End If
            Loop While True
        End Using
        Return String.Empty
    End Function

    ''' <summary>
    ''' Resetting the scale to 1 and removing the scrollbar shows the whole axis. Scale 1 with value
    ''' 0 reports ActualMin to ActualMax.
    ''' </summary>
    Private Sub tsbZoomFit_Click(sender As Object, e As EventArgs) Handles tsbZoomFit.Click
        Me.Chart.View.AxisX.Scale = 1
        Me.Chart.View.AxisX.ScrollBar = Nothing
        NotifyRangeChangeX(1.0, 0.0)
    End Sub

    Private Sub NotifyRangeChangeX(afScale As Double, afValue As Double)
        Dim lfMaxOrig As Double = Me.Chart.View.AxisX.ActualMax - Me.Chart.View.AxisX.ActualMin
        ' The scroll value places the window inside the hidden part of the axis. Example:
        ' ActualMin 0, ActualMax 100, scale 0.25, value 0.5 gives 0 + (100 − 25) × 0.5 = 37.5.
        Dim lfMinValue As Double = Me.Chart.View.AxisX.ActualMin + (lfMaxOrig - afScale * lfMaxOrig) * afValue
        ' The width comes from the axis's current Scale, not the afScale argument; in the example
        ' above, a current Scale of 0.25 gives a maximum of 62.5.
        Dim lfMaxValue As Double = lfMinValue + (lfMaxOrig * Me.Chart.View.AxisX.Scale)
        RaiseEvent AxisXRangeChanged(lfMinValue, lfMaxValue)
    End Sub

    Private Sub tsbLegend_Click(sender As Object, e As EventArgs) Handles tsbLegend.Click
        Me.ucLegend.Visible = Not Me.ucLegend.Visible
    End Sub
    Private Sub ChartControl_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged
        ' Keeps the legend pinned to the right edge, starting one pixel above the toolbar's bottom
        ' edge.
        Me.ucLegend.Location = New Point(Me.Width - Me.ucLegend.Width - 0, Me.pnlToolbar.Bottom - 1)
    End Sub

    ''' <summary>
    ''' A renderer whose empty border override stops the toolbar from drawing a border.
    ''' </summary>
    Private NotInheritable Class ToolStripSystemRenderer2
        Inherits ToolStripRenderer
        Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
        End Sub
    End Class
End Class
