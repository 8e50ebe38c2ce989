' Extends the DevExpress chart control with helpers to empty the chart, export it as a bitmap or
' to the clipboard, size it in inches, and round axis ranges and label precision to the grid
' spacing. Every export first renders a PNG into an in-memory stream through the base
' ExportToImage, and ExportToClipboard builds on this class's ExportToImage. The two axis helpers
' are shared and work only on the axis passed in, not on this chart's state.
Imports DevExpress.XtraCharts
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Windows.Forms


Public NotInheritable Class DXChartEx
    Inherits ChartControl

    Public Sub New()
        MyBase.New()
    End Sub

#Region "Methods"

    Public Sub ClearData()
        ' The update bracket batches the changes; each series is detached from its data and
        ' emptied before the collection itself is cleared.
        Me.Series.BeginUpdate()

        Me.DataSource = Nothing
        For Each loSeries As Series In Me.Series
            loSeries.DataSource = Nothing
            loSeries.Points.Clear()
        Next
        Me.Series.Clear()

        Me.Series.EndUpdate()
    End Sub

    Public Function ExportToClipboard() As Boolean
        Dim loImage As Image = Nothing
        Dim lbReturned As Boolean = False
        Try
            loImage = ExportToImage()
            ' If ExportToImage returned Nothing, SetImage throws and the method reports False.
            Clipboard.SetImage(loImage)
            lbReturned = True
        Catch ex As Exception
            lbReturned = False
        Finally
            If loImage IsNot Nothing Then
                loImage.Dispose()
            End If
        End Try
        Return lbReturned
    End Function

    Public Overloads Function ExportToImage() As Image
        Dim loStream As New MemoryStream
        Try
            MyBase.ExportToImage(loStream, ImageFormat.Png)
            ' A Bitmap read from a stream needs that stream for its whole life, so it is copied
            ' into a new Bitmap that stays valid after the stream is closed below.
            Using loSource As New Bitmap(loStream)
                Return New Bitmap(loSource)
            End Using
        Catch ex As Exception
            ' Any export failure gives Nothing, so callers must check the result.
            Return Nothing
        Finally
            'close the stream
            loStream.Close()
        End Try
    End Function

    Public Shared Sub FormatAxisAnnotation(ByVal aoAxis As Axis2D)
        Dim lnPrecision As Integer
        Dim lfSpacing As Double

        'check the value
        If aoAxis Is Nothing Then Throw New ArgumentNullException("aoAxis")

        ' Example: a spacing of 0.05 is not below 0.01 but is below 0.1, so the precision is 2 and
        ' the pattern becomes {V:f2}.
        lfSpacing = aoAxis.NumericScaleOptions.GridSpacing
        If lfSpacing < 0.0001 Then
            lnPrecision = 5
        ElseIf lfSpacing < 0.001 Then
            lnPrecision = 4
        ElseIf lfSpacing < 0.01 Then
            lnPrecision = 3
        ElseIf lfSpacing < 0.1 Then
            lnPrecision = 2
        ElseIf lfSpacing < 1 Then
            lnPrecision = 1
        Else
            lnPrecision = 0
        End If
        ' Doubled braces are escapes in String.Format and come out as single literal braces.
        aoAxis.Label.TextPattern = String.Format("{{V:f{0}}}", lnPrecision)
    End Sub

    Public Sub Render()
        Dim loStream As New MemoryStream
        Try
            ' A full PNG export is run only for its side effects; the image is discarded and any
            ' exception is swallowed.
            MyBase.ExportToImage(loStream, ImageFormat.Png)
        Catch ex As Exception
        Finally
            'close the stream
            loStream.Close()
        End Try
    End Sub

    Public Shared Sub SetAxisRange(ByVal aoAxis As AxisBase)
        If aoAxis Is Nothing Then Throw New ArgumentNullException("aoAxis")

        'truncate axis
        If Not aoAxis.WholeRange.AlwaysShowZeroLevel Then
            ' Example with spacing 10: a minimum of 23 gives Truncate(2.3)=2, minus one, so 10; a
            ' maximum of 87 gives 8+1, so 90. Truncate rounds toward zero, so -23 becomes -30, and
            ' an exact 90 still grows to 100. The minimum is only moved when the zero level is not
            ' forced.
            aoAxis.WholeRange.MinValue = aoAxis.NumericScaleOptions.GridSpacing * (Math.Truncate(aoAxis.WholeRange.MinValueInternal / aoAxis.NumericScaleOptions.GridSpacing) - 1)
        End If
        aoAxis.WholeRange.MaxValue = aoAxis.NumericScaleOptions.GridSpacing * (Math.Truncate(aoAxis.WholeRange.MaxValueInternal / aoAxis.NumericScaleOptions.GridSpacing) + 1)
    End Sub

    Public Sub SetSize(ByVal afWidthInches As Single, ByVal afHeightInches As Single)
        'setting the height and width is based on the resolution so 
        'we have to create a graphics context
        Using g As Graphics = Me.CreateGraphics
            ' Pixels are inches times the device DPI, for example 4 inches at 96 DPI gives 384
            ' pixels.
            Me.Size = New Size(System.Convert.ToInt32(afWidthInches * g.DpiX), System.Convert.ToInt32(afHeightInches * g.DpiY))
        End Using
    End Sub

#End Region

End Class
