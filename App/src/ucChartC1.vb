' Adds a toolbar to a chart control that exports the chart's data as text, to the clipboard or a
' .txt file, and its image, to the clipboard or a PNG file. Each export handler first raises an
' event with a ByRef argument set to Nothing, so the host can supply its own table or image. If
' the host leaves it Nothing, the control falls back to the chart's DataSource or the chart's own
' rendering. Tables supplied by the host are disposed after writing, but the chart's bound table
' is not. AllowDataCopy shows or hides the data buttons, and Clear empties the labels and series
' of both chart groups.
#Region " Imports "

Imports System.Globalization
Imports System.IO

#End Region ' Imports

Namespace Norrilia.WinForms
Friend NotInheritable Class ucChartC1
#Region " Public events "

    ''' <summary>
    ''' A handler may assign its own table here; the control then disposes it after export. Leaving
    ''' it Nothing makes the chart's DataSource be exported instead.
    ''' </summary>
    Friend Event DataForExport(ByRef aoTable As DataTable)
    ''' <summary>
    ''' If no handler assigns an image, the chart handles the copy itself in PNG format.
    ''' </summary>
    Friend Event CopyImageToClipboard(ByRef aoImage As Image)
    ''' <summary>
    ''' An image supplied by a handler is written to the file but not disposed here; only an image
    ''' the control fetched itself is disposed.
    ''' </summary>
    Friend Event SaveImageToFile(ByRef aoImage As Image)

#End Region ' Public events

#Region " Public members "

    Friend Property AllowDataCopy() As Boolean
        Get
            Return mAllowDataCopy
        End Get
        Set(ByVal Value As Boolean)
            ' Hiding both data buttons also removes the only paths that raise DataForExport.
            mAllowDataCopy = Value
            ' скрываем / показываем кнопки копирования данных
            tsbDataToClipboard.Visible = Value
            tsbDataToFile.Visible = Value
        End Set
    End Property

#End Region ' Public members

#Region " Private members "

    ''' <summary>
    ''' Defaults to True, so data export is offered until the host turns it off.
    ''' </summary>
    Private mAllowDataCopy As Boolean = True

#End Region ' Private members

#Region " Business Event Handlers "

    Private Sub tsbDataToClipboard_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tsbDataToClipboard.Click

        Common.Workspace.EventLog.AddTrace("ucChartC1", "ucChartC1.tsbDataToClipboard_Click")

        Dim bFlag As Boolean
        Dim oSw As StringWriter = Nothing
        Dim oDataTable As DataTable = Nothing

        RaiseEvent DataForExport(oDataTable)
        ' bFlag marks a handler-supplied table so Finally disposes it; the chart's bound table
        ' must survive because the chart still uses it.
        If oDataTable Is Nothing Then
            oDataTable = CType(Chart.DataSource, DataTable)
        Else
            bFlag = True
        End If

        Try
            ' The current culture governs how the writer formats numbers and dates in the copied
            ' text.
            oSw = New StringWriter(CultureInfo.CurrentCulture)
            ' сохраняем в него данные таблицы
            WPFContent.WpfUtils.SaveDataTableToStream(oDataTable, oSw)
            ' ... и копируем в буфер обмена
            Clipboard.SetText(oSw.ToString)
        Catch oEx As Exception
            ' Failures are only logged, so the click ends without a message to the user.
            Common.Workspace.EventLog.AddError(oEx)
        Finally
            If oSw IsNot Nothing Then
                oSw.Close()
            End If
            If bFlag Then
                oDataTable.Dispose()
            End If
        End Try
    End Sub

    Private Sub tsbDataToFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tsbDataToFile.Click

        Common.Workspace.EventLog.AddTrace(Name, "ucChartC1.tsbDataToFile_Click")

        Dim fileName As String
        Dim bFlag As Boolean
        Dim oDataTable As DataTable = Nothing
        Dim oSw As StreamWriter = Nothing

        fileName = WinForms.Utils.AskFileSaveName(ParentForm, ".txt", "Text File (*.txt)|*.txt", String.Empty)
        ' An empty name means the dialog was cancelled, so no event is raised and no file is
        ' touched.
        If fileName.Length > 0 Then
            RaiseEvent DataForExport(oDataTable)
            If oDataTable Is Nothing Then
                oDataTable = CType(Chart.DataSource, DataTable)
            Else
                bFlag = True
            End If

            Try
                ' The writer creates the file or overwrites an existing one at that path.
                oSw = New StreamWriter(fileName)
                WPFContent.WpfUtils.SaveDataTableToStream(oDataTable, oSw)
            Catch ex As Exception
                Common.Workspace.EventLog.AddError(ex)
            Finally
                If oSw IsNot Nothing Then
                    oSw.Close()
                End If
                If bFlag Then
                    oDataTable.Dispose()
                End If
            End Try
        End If

    End Sub

    Private Sub tsbImageToClipboard_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbImageToClipboard.Click

        Common.Workspace.EventLog.AddTrace(Name, "tsbImageToClipboard_Click")

        Dim oImage As Image = Nothing

        RaiseEvent CopyImageToClipboard(oImage)
        If oImage Is Nothing Then
            Chart.SaveImage(Imaging.ImageFormat.Png)
        Else
            Clipboard.SetImage(oImage)
        End If
    End Sub

    Private Sub tsbImageToFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tsbImageToFile.Click

        Common.Workspace.EventLog.AddTrace(Name, "tsbImageToFile_Click")

        Dim fileName As String
        Dim oImage As Image = Nothing
        Dim bOwnImage As Boolean

        fileName = WinForms.Utils.AskFileSaveName(ParentForm, ".png", "PNG Image (*.png)|*.png", String.Empty)
        If fileName.Length > 0 Then
            Try
                RaiseEvent SaveImageToFile(oImage)
                If oImage Is Nothing Then
                    Chart.SaveImage(fileName, Imaging.ImageFormat.Png)
                    oImage = Chart.GetImage(Imaging.ImageFormat.Png)
                    bOwnImage = True
                End If
                oImage.Save(fileName, System.Drawing.Imaging.ImageFormat.Png)
            Catch ex As Exception
                Common.Workspace.EventLog.AddError(ex)
            Finally
                If bOwnImage AndAlso oImage IsNot Nothing Then oImage.Dispose()
            End Try
        End If
    End Sub

    Private Sub ucChart_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Icons and localized tooltips are set on Load, so the language active at that moment is
        ' the one shown.
        tsbDataToClipboard.Image = Utils.LoadResourceAsImage("ChartDataToClipboard_16.png")
        tsbDataToFile.Image = Utils.LoadResourceAsImage("ChartDataToFile_16.png")
        tsbImageToClipboard.Image = Utils.LoadResourceAsImage("ChartImageToClipboard_16.png")
        tsbImageToFile.Image = Utils.LoadResourceAsImage("ChartImageToFile_16.png")

        tsbImageToFile.ToolTipText = Norrilia.Languages.Strings.ChartImageToFile
        tsbImageToClipboard.ToolTipText = Norrilia.Languages.Strings.ChartImageToClipboard

        tsbDataToClipboard.ToolTipText = Norrilia.Languages.Strings.ChartDataToClipboard
        tsbDataToFile.ToolTipText = Norrilia.Languages.Strings.ChartDataToFile

    End Sub

#End Region ' Business Event Handlers 

#Region " Friend methods "

    Friend Sub Clear()

        ' Labels and the series lists of both groups are emptied so the next data set starts from
        ' a blank chart.
        Chart.ChartLabels.LabelsCollection.Clear()
        Chart.ChartGroups.Group0.ChartData.SeriesList.Clear()
        Chart.ChartGroups.Group1.ChartData.SeriesList.Clear()

    End Sub

#End Region ' Friend methods

End Class
End Namespace
