' A WinForms user control that wraps a C1Chart and adds a toolbar for exporting the chart's data
' or image to the clipboard or to a file. Each export handler first raises an event with a ByRef
' argument set to Nothing, so the host can supply its own DataTable or Image. If the host leaves
' it Nothing, the handler falls back to the chart's DataSource or to the chart's own image output.
' Every handler runs inside a telemetry activity and records exceptions there. Clear empties the
' labels and series of both chart groups.
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports C1.Win.C1Chart
Imports C1.Win.C1ChartBase
Imports Norrilia.Languages
Imports Norrilia.Common
Imports Norrilia.WPFContent
Imports System.Diagnostics

Friend NotInheritable Class ucChartC1
    Public Sub New()
        Me.InitializeComponent()
    End Sub

#Region "Events"

    ''' <summary>
    ''' Handlers receive Nothing and may assign a table; a table assigned here is exported instead
    ''' of the chart's DataSource and is disposed by this control afterwards.
    ''' </summary>
    Friend Event DataForExport(ByRef aoTable As DataTable)
    ''' <summary>
    ''' A host-supplied image goes to the clipboard and is then disposed by this control; leaving it
    ''' Nothing lets the chart produce the image itself.
    ''' </summary>
    Friend Event CopyImageToClipboard(ByRef aoImage As System.Drawing.Image)
    ''' <summary>
    ''' A host-supplied image is written as PNG to the path the user picked.
    ''' </summary>
    Friend Event SaveImageToFile(ByRef aoImage As System.Drawing.Image)

#End Region

    ''' <summary>
    ''' Toggles only the two data-export buttons; the image buttons stay visible either way.
    ''' </summary>
    Friend Property AllowDataCopy() As Boolean
        Get
            Return mAllowDataCopy
        End Get
        Set(ByVal value As Boolean)
            mAllowDataCopy = value
            tsbDataToClipboard.Visible = value
            tsbDataToFile.Visible = value
        End Set
    End Property

    Private mAllowDataCopy As Boolean = True

#Region "Members"

    Private Sub tsbDataToClipboard_Click(sender As Object, e As EventArgs) _
        Handles tsbDataToClipboard.Click
        ' Records whether the table came from a DataForExport handler, because only such tables
        ' are disposed; the chart's own DataSource must stay alive.
        Dim bDeleteDT As Boolean
        Dim ldt As DataTable = Nothing

        Using lo As Activity = TelemetryHelpers.Instrumentation.StartActivity($"{NameOf(ucChartC1)}.{NameOf(tsbDataToClipboard_Click)}")
            Try
                RaiseEvent DataForExport(ldt)
                If ldt Is Nothing Then
                    ' If DataSource holds something other than a DataTable, DirectCast throws and
                    ' the Catch below reports it.
                    ldt = DirectCast(Me.Chart.DataSource, DataTable)
                Else
                    bDeleteDT = True
                End If
                ' The writer carries the current culture as its format provider, so the copied
                ' text follows the user's locale settings.
                Using lo1 As New StringWriter(CultureInfo.CurrentCulture)
                    WpfUtils.SaveDataTableToStream(ldt, lo1)
                    Clipboard.SetText(lo1.ToString)
                End Using
            Catch ex As Exception
                ' The activity can be Nothing when no listener started it, hence the
                ' null-conditional calls.
                lo?.AddException(ex)
                lo?.SetStatus(ActivityStatusCode.Error)
                MessageBox.Show(Me.ParentForm, ex.Message, Strings.AppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                ' Disposes only a host-supplied table, leaving the chart's bound table untouched.
                If (ldt IsNot Nothing) AndAlso bDeleteDT Then
                    ldt.Dispose()
                End If
            End Try
        End Using
    End Sub

    Private Sub tsbDataToFile_Click(sender As Object, e As EventArgs) Handles tsbDataToFile.Click
        Dim sFileName As String
        ' An empty name stops the export before any event is raised or any file is touched.
        sFileName = Utils.AskFileSaveName(Me.ParentForm, ".txt", "Text File (*.txt)|*.txt", String.Empty)
        If sFileName.Length = 0 Then
            Return
        End If
        Dim bDeleteDT As Boolean
        Dim ldt As DataTable
        Using lo As Activity = TelemetryHelpers.Instrumentation.StartActivity($"{NameOf(ucChartC1)}.{NameOf(tsbDataToFile_Click)}")
            ldt = Nothing
            RaiseEvent DataForExport(ldt)
            If ldt Is Nothing Then
                ldt = DirectCast(Me.Chart.DataSource, DataTable)
            Else
                bDeleteDT = True
            End If
            Try
                ' This StreamWriter constructor overwrites an existing file at that path.
                Using lo1 As New StreamWriter(sFileName)
                    WpfUtils.SaveDataTableToStream(ldt, lo1)
                End Using
            Catch ex As Exception
                Instrumentation.AddException(Of ucChartC1)(ex)
                MessageBox.Show(Me.ParentForm, ex.Message, Strings.AppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                If bDeleteDT Then
                    ldt.Dispose()
                End If
            End Try
        End Using
    End Sub

    Private Sub tsbImageToClipboard_Click(sender As Object, e As EventArgs) Handles tsbImageToClipboard.Click
        Using lo As Activity = TelemetryHelpers.Instrumentation.StartActivity($"{NameOf(ucChartC1)}.{NameOf(tsbImageToClipboard_Click)}")
            Dim loImage As System.Drawing.Image = Nothing
            Try
                RaiseEvent CopyImageToClipboard(loImage)
                If loImage Is Nothing Then
                    Me.Chart.SaveImage(ImageFormat.Png)
                Else
                    System.Windows.Forms.Clipboard.SetImage(loImage)
                End If
            Catch ex As Exception
                ' Failures here are only recorded in telemetry; unlike the other handlers, no
                ' message box is shown.
                Instrumentation.AddException(Of ucChartC1)(ex)
            Finally
                If loImage IsNot Nothing Then
                    ' The control disposes the host-supplied image once it has been placed on the
                    ' clipboard.
                    DirectCast(loImage, IDisposable).Dispose()
                End If
            End Try
        End Using
    End Sub

    Private Sub tsbImageToFile_Click(sender As Object, e As EventArgs) Handles tsbImageToFile.Click
        Dim sFileName As String = Utils.AskFileSaveName(Me.ParentForm, ".png", "PNG Image (*.png)|*.png", String.Empty)
        If sFileName.Length = 0 Then
            Return
        End If
        Using lo As Activity = TelemetryHelpers.Instrumentation.StartActivity($"{NameOf(ucChartC1)}.{NameOf(tsbImageToFile_Click)}")
            Try
                Dim loImage As System.Drawing.Image = Nothing
                RaiseEvent SaveImageToFile(loImage)
                If loImage Is Nothing Then
                    ' The output is always PNG, whatever extension the user typed.
                    Me.Chart.SaveImage(sFileName, ImageFormat.Png)
                Else
                    loImage.Save(sFileName, ImageFormat.Png)
                End If
            Catch ex As Exception
                Instrumentation.AddException(Of ucChartC1)(ex)
                MessageBox.Show(Me.ParentForm, ex.Message, Strings.AppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Button icons and localized tooltips are set at load time rather than in the designer.
    ''' </summary>
    Private Sub ucChart_Load(sender As Object, e As EventArgs) _
        Handles Me.Load
        tsbDataToClipboard.Image = Utils.LoadResourceAsImage("ChartDataToClipboard_16.png")
        tsbDataToFile.Image = Utils.LoadResourceAsImage("ChartDataToFile_16.png")
        tsbImageToClipboard.Image = Utils.LoadResourceAsImage("ChartImageToClipboard_16.png")
        tsbImageToFile.Image = Utils.LoadResourceAsImage("ChartImageToFile_16.png")
        Me.tsbImageToFile.ToolTipText = Strings.ChartImageToFile
        Me.tsbImageToClipboard.ToolTipText = Strings.ChartImageToClipboard
        Me.tsbDataToClipboard.ToolTipText = Strings.ChartDataToClipboard
        Me.tsbDataToFile.ToolTipText = Strings.ChartDataToFile
    End Sub

    ''' <summary>
    ''' Removes labels and the series of Group0 and Group1; DataSource and axis settings are left as
    ''' they are.
    ''' </summary>
    Friend Sub Clear()
        Dim o As C1Chart = Me.Chart
        o.ChartLabels.LabelsCollection.Clear()
        o.ChartGroups.Group0.ChartData.SeriesList.Clear()
        o.ChartGroups.Group1.ChartData.SeriesList.Clear()
    End Sub

#End Region

End Class
