' Code-behind for a chart view that exports the ICMV and temperature compaction curves as PNG
' images or as tab-separated data. It also aligns the temperature chart's right edge with a second
' chart whenever the control loads or resizes. The view model is taken from the DataContext and
' supplies the curves for data export, while image export reads the named chart controls directly.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Media.Imaging
Imports Norrilia.Reports

''' <summary>
''' Code-behind for the control used to trend ICMV, temperature, number of passes, and machine speed over time.
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class AnalysisCompactionCurvesV

#Region " Class Variables "

  ''' <summary>
  ''' This is Nothing whenever the DataContext is not an AnalysisCompactionCurvesVM; the data export
  ''' handlers read their curves through it.
  ''' </summary>
  Private Property ViewModel As AnalysisCompactionCurvesVM

#End Region

#Region " Methods "

#Region " Event Handlers "

  Private Sub DataContextChangedHandler(sender As Object, e As DependencyPropertyChangedEventArgs)

    ViewModel = TryCast(DataContext, AnalysisCompactionCurvesVM)

  End Sub

  Private Sub UserControlLoadedHandler(sender As Object, e As RoutedEventArgs)
    ' Loaded fires once the control is laid out, so the charts' actual widths and plot areas are
    ' available.
    ResizeCharts(chartTemperatureValues, chartTemperatureElapsed)

  End Sub

  Private Sub UserControlSizeChangedHandler(sender As Object, e As SizeChangedEventArgs)
    ResizeCharts(chartTemperatureValues, chartTemperatureElapsed)

  End Sub

#Region " ICMV Chart Toolbar Handling "

  Private Sub IcmvChartDataToClipboardHandler()
    AnalysisCompactionCurvesVM.WriteDataToClipboard(ViewModel.IcmvCurve)
  End Sub

  Private Sub IcmvChartDataToFileHandler(asTargetFile As String)
    AnalysisCompactionCurvesVM.WriteDataToFile(ViewModel.IcmvCurve, asTargetFile)
  End Sub

  Private Sub IcmvChartToClipboardHandler()
    ' Renders the chart as PNG into memory and passes that stream to the clipboard helper; the
    ' stream is disposed when the Using block ends.
    Using loStream As New MemoryStream
      Call chartIcmvValues.ExportToImage(loStream, New PngBitmapEncoder)
      Call WpfUtils.ImageStreamToClipboard(loStream)
    End Using
  End Sub

  Private Sub IcmvChartToFileHandler(asTargetFile As String)
    ' Writes the PNG straight to the target path.
    Call chartIcmvValues.ExportToImage(asTargetFile, New PngBitmapEncoder)
  End Sub

#End Region

#Region " Temperature Toolbar Handlers "

  Private Sub TemperatureChartToClipboardHandler()
    Using loStream As New MemoryStream
      Call chartTemperatureValues.ExportToImage(loStream, New PngBitmapEncoder)
      Call WpfUtils.ImageStreamToClipboard(loStream)
    End Using
  End Sub

  Private Sub TemperatureChartToFileHandler(asTargetFile As String)
    Call chartTemperatureValues.ExportToImage(asTargetFile, New PngBitmapEncoder)
  End Sub

  Private Sub TemperatureChartDataToClipboardHandler()
    AnalysisCompactionCurvesVM.WriteDataToClipboard(ViewModel.TemperatureCurve)
  End Sub

  Private Sub TemperatureChartDataToFileHandler(asTargetFile As String)
    AnalysisCompactionCurvesVM.WriteDataToFile(ViewModel.TemperatureCurve, asTargetFile)
  End Sub

#End Region

#End Region

#Region " Private Methods "

  ''' <summary>
  ''' Sets the primary chart's right margin so its plot area's right edge lines up with the
  ''' secondary chart's. Each chart's margin is its width minus the plot clip's right edge and the
  ''' pan offset. Example: a secondary chart 500 wide with right 440 and pan 0 gives 60; a primary
  ''' 500 wide with right 470 gives 30; the new right margin is Round(60 - 30) = 30.
  ''' </summary>
  Private Shared Sub ResizeCharts(aoPrimaryChart As RadCartesianChart,
                                  aoSecondaryChart As RadCartesianChart)

    Dim lnSecondaryMargin As Double = 0
    ' The secondary margin is clamped at zero. The difference, and so the new margin, can still be
    ' negative when the primary margin is larger.
    lnSecondaryMargin = Math.Max(lnSecondaryMargin, aoSecondaryChart.ActualWidth - (aoSecondaryChart.PlotAreaClip.Right + aoSecondaryChart.PanOffset.X))

    Dim lnPrimaryMargin As Double = aoPrimaryChart.ActualWidth - (aoPrimaryChart.PlotAreaClip.Right + aoPrimaryChart.PanOffset.X)
    Dim lnChartWidth As Double = aoPrimaryChart.ActualWidth

    Dim lnOldLeft As Double = aoPrimaryChart.Margin.Left
    Dim lnOldRight As Double = aoPrimaryChart.Margin.Right

    ' Only the right margin changes; left, top and bottom are kept.
    aoPrimaryChart.Margin = New Thickness(aoPrimaryChart.Margin.Left, aoPrimaryChart.Margin.Top, Math.Round(lnSecondaryMargin - lnPrimaryMargin), aoPrimaryChart.Margin.Bottom)

  End Sub

#End Region

#End Region

End Class
