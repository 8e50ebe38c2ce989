' Drives a quality-control chart over sublot analysis results. It offers four chart kinds as
' checkable items and unchecks the others when one is checked. It picks the analysis results for
' the checked kind and has QualityControlCharts draw into a fresh C1 ChartView and ChartData, then
' overlays a mouse-following tracker with one value marker per series. Callers pass settings and
' sublots to the two-argument UpdateData, which stores them and rebuilds; checking an item later
' re-enters the parameterless UpdateData through the PropertyChanged handler, with the shared
' Updating flag stopping the handler from reacting to changes UpdateData makes itself. Two shared
' helpers send an encoded chart stream to the clipboard or to a file.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports C1.WPF.C1Chart
Imports LORDATIX
Imports LORDATIX.Collections
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Readers
Imports Norrilia.Reports

Public NotInheritable Class QCSublotsVM
  Inherits Norrilia.Reports.ContentVM


#Region "Private Vars"
  ''' <summary>
  ''' True for the whole of the parameterless UpdateData, so the handler ignores the Checked changes
  ''' UpdateData makes; without it, checking a fallback item there would recurse into UpdateData.
  ''' </summary>
  Private Property Updating As Boolean
  Private Property AnalysisSettings As MachineAnalysisSettings
  ''' <summary>
  ''' Must be set through the two-argument UpdateData before the parameterless one runs, since that
  ''' method reads it without a null check.
  ''' </summary>
  Private Property Results As Sublots
  ''' <summary>
  ''' Keyed by chart kind so UpdateData can index items by the enum; each item's Checked and
  ''' Visibility hold the selection state.
  ''' </summary>
  Private ReadOnly _AllChartTypes As New ObservableKeyedCollection(Of eQualityControlChart, LORDATIX.UI.Win.CheckableItemWPF(Of eQualityControlChart))
  ''' <summary>
  ''' Replaced on every AddTracker; Tracker_DataPointChanged reads its DataPoint to place the
  ''' markers.
  ''' </summary>
  Friend Property Tracker As ChartPanelObject


  ''' <summary>
  ''' Holds one series' marker text and position; its change notifications drive the bindings set up
  ''' in AddTracker.
  ''' </summary>
  Private NotInheritable Class ChartMarkerData
    Inherits ObservableObject

    Public Property Text As String
      Get
        Return mText
      End Get
      Set(ByVal value As String)
        MyBase.Set(Of String)(mText, value, NameOf(Text))
      End Set
    End Property
    Private mText As String

    Public Property Location As Point
      Get
        Return mLocation
      End Get
      Set(ByVal value As Point)
        MyBase.Set(Of Point)(mLocation, value, NameOf(Location))
      End Set
    End Property
    Private mLocation As Point
  End Class

  ''' <summary>
  ''' Entry N belongs to ChartData.Children(N); Tracker_DataPointChanged relies on that match of
  ''' indexes.
  ''' </summary>
  Private Property MarkerData As New List(Of ChartMarkerData)

#End Region


#Region "Getters/Setters"
  Public ReadOnly Property AllChartTypes As ObservableKeyedCollection(Of eQualityControlChart, LORDATIX.UI.Win.CheckableItemWPF(Of eQualityControlChart))
    Get
      Return Me._AllChartTypes
    End Get
  End Property

  ''' <summary>
  ''' A new view is assigned on each redraw rather than the old one being modified, so the setter
  ''' raises a change notification.
  ''' </summary>
  Public Property ChartView As ChartView
    Get
      Return mChartView
    End Get
    Set(ByVal value As ChartView)
      MyBase.Set(Of ChartView)(mChartView, value, NameOf(ChartView))
    End Set
  End Property
  Private mChartView As ChartView

  Public Property ChartData As ChartData
    Get
      Return mChartData
    End Get
    Set(ByVal value As ChartData)
      MyBase.Set(Of ChartData)(mChartData, value, NameOf(ChartData))
    End Set
  End Property
  Private mChartData As ChartData

#End Region

  ''' <summary>
  ''' The handler treats the sender as the changed item, so it depends on the collection forwarding
  ''' each item's PropertyChanged with the item as sender.
  ''' </summary>
  Public Sub New()

    Me._AllChartTypes.Add(New UI.Win.CheckableItemWPF(Of eQualityControlChart)(Strings.ThermalSegregationIndex, eQualityControlChart.TSI))
    Me._AllChartTypes.Add(New UI.Win.CheckableItemWPF(Of eQualityControlChart)(Strings.Differential, eQualityControlChart.DifferentialSegregation))
    Me._AllChartTypes.Add(New UI.Win.CheckableItemWPF(Of eQualityControlChart)(Strings.QualityControlTemperature, eQualityControlChart.Temperature))
    Me._AllChartTypes.Add(New UI.Win.CheckableItemWPF(Of eQualityControlChart)(Strings.QualityControlSpeed, eQualityControlChart.Speed))

    AddHandler Me._AllChartTypes.PropertyChanged, AddressOf AllChartTypes_PropertyChanged
  End Sub

  ''' <summary>
  ''' Checking an item unchecks every other one with notifications off, so those changes do not
  ''' re-enter here. It redraws only when exactly one item is checked. Example: TSI is checked and
  ''' Speed gets checked; TSI is unchecked silently, the count is 1 and Speed is drawn. Unchecking
  ''' the only checked item gives a count of 0, which leaves the current chart as it is.
  ''' </summary>
  Private Sub AllChartTypes_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
    If Me.Updating = True Then Return
    Select Case e.PropertyName
      Case NameOf(UI.Win.CheckableItemWPF(Of eQualityControlChart).Checked)
        Dim chartTypeCheckedChanged As LORDATIX.UI.Win.CheckableItemWPF(Of eQualityControlChart) = DirectCast(sender, LORDATIX.UI.Win.CheckableItemWPF(Of eQualityControlChart))
        If chartTypeCheckedChanged.Checked Then
          Me._AllChartTypes.AllowNotifications = False
          For Each chartType In Me._AllChartTypes
            If chartType IsNot chartTypeCheckedChanged Then
              If chartType.Checked Then
                chartType.Checked = False
              End If
            End If
          Next
          Me._AllChartTypes.AllowNotifications = True
        End If

        If Me._AllChartTypes.AsEnumerable.Count(Function(item As UI.Win.CheckableItemWPF(Of eQualityControlChart)) item.Checked) = 1 Then
          Me.UpdateData()
        End If
    End Select
  End Sub

  Public Overloads Sub UpdateData(aoAnalysisSettings As MachineAnalysisSettings, aoSublots As Sublots)
    Me.AnalysisSettings = aoAnalysisSettings
    Me.Results = aoSublots
    Me.UpdateData()
  End Sub

  ''' <summary>
  ''' Sets each kind's visibility from the results available, drops selections that became hidden,
  ''' chooses the results, then draws. ChartData is cleared first, so it stays Nothing when no
  ''' results exist.
  ''' </summary>
  Public Overloads Sub UpdateData()
    Me.Updating = True
    Me.ChartData = Nothing
    Dim chartToSelect As eQualityControlChart
    Dim chartResults As AnalysisResultsCollection = Nothing
    Dim chartTSIResults As AnalysisResultsCollection = Nothing
    Dim chartSpeedResults As AnalysisResultsCollection = Nothing


    'TSI/Differential Charts
    If Not Me.Results.TryGetAnalysis(eCoverageType.Large, eDataSource.TemperatureProbe, chartTSIResults) Then
      Me.Results.TryGetAnalysis(eCoverageType.Sublot, eDataSource.TemperatureProbe, chartTSIResults)
    End If

    If chartTSIResults Is Nothing Then
      Me._AllChartTypes(eQualityControlChart.Temperature).Visibility = Visibility.Collapsed
      Me._AllChartTypes(eQualityControlChart.DifferentialSegregation).Visibility = Visibility.Collapsed
      Me._AllChartTypes(eQualityControlChart.TSI).Visibility = Visibility.Collapsed
    Else


      Dim tempSpec As DataSpecTemperature = Nothing
      Me.AnalysisSettings.Specification.TryGetValue(eDataSource.TemperatureProbe, tempSpec)

      ' TSI is shown only when a temperature spec exists, its semivariogram is active and at least
      ' one result carries a transverse semivariogram. A missing spec passes the outer test but
      ' fails the inner one, so it still hides TSI.
      If tempSpec Is Nothing OrElse tempSpec.Semivariogram.IsActive Then
        If chartTSIResults.Any(Function(item) item.TransverseSemivariogram IsNot Nothing) AndAlso tempSpec IsNot Nothing Then
          Me._AllChartTypes(eQualityControlChart.TSI).Visibility = Visibility.Visible
        Else
          Me._AllChartTypes(eQualityControlChart.TSI).Visibility = Visibility.Collapsed
        End If
      Else
        Me._AllChartTypes(eQualityControlChart.TSI).Visibility = Visibility.Collapsed
      End If

      If chartTSIResults.Any(Function(item) item.Differentials IsNot Nothing) Then
        Me._AllChartTypes(eQualityControlChart.DifferentialSegregation).Visibility = Visibility.Visible
      Else
        Me._AllChartTypes(eQualityControlChart.DifferentialSegregation).Visibility = Visibility.Collapsed
      End If

      ' Temperature is shown whenever temperature-probe results exist.
      Me._AllChartTypes(eQualityControlChart.Temperature).Visibility = Visibility.Visible
    End If


    'Speed Chart
    If Not Me.Results.TryGetAnalysis(eCoverageType.Large, eDataSource.Machine, chartSpeedResults) Then
      Me.Results.TryGetAnalysis(eCoverageType.Sublot, eDataSource.Machine, chartSpeedResults)
    End If

    If chartSpeedResults Is Nothing Then
      Me._AllChartTypes(eQualityControlChart.Speed).Visibility = Visibility.Collapsed
    Else
      Me._AllChartTypes(eQualityControlChart.Speed).Visibility = Visibility.Visible
    End If

    'DETERMINE RESULTS
    ' A hidden chart cannot stay selected. Updating is still True, so these changes do not
    ' reach the handler.
    For Each chartType In Me._AllChartTypes
      If chartType.Visibility <> Visibility.Visible AndAlso chartType.Checked Then
        chartType.Checked = False
      End If
    Next
    ' Checked kinds are honoured in the order TSI, Differential, Temperature, Speed. If none is
    ' checked, temperature results win and the first visible of TSI or Differential is checked,
    ' otherwise Temperature; Speed is checked only when solely machine results exist. Example:
    ' machine results only leaves chartTSIResults Nothing, so Speed is checked and drawn.
    If Me._AllChartTypes(eQualityControlChart.TSI).Checked = True AndAlso chartTSIResults IsNot Nothing Then
      chartResults = chartTSIResults
    ElseIf Me._AllChartTypes(eQualityControlChart.DifferentialSegregation).Checked = True AndAlso chartTSIResults IsNot Nothing Then
      chartResults = chartTSIResults
    ElseIf Me._AllChartTypes(eQualityControlChart.Temperature).Checked = True AndAlso chartTSIResults IsNot Nothing Then
      chartResults = chartTSIResults
    ElseIf Me._AllChartTypes(eQualityControlChart.Speed).Checked = True AndAlso chartSpeedResults IsNot Nothing Then
      chartResults = chartSpeedResults
    ElseIf chartTSIResults IsNot Nothing Then
      chartResults = chartTSIResults
      If Me._AllChartTypes(eQualityControlChart.TSI).Visibility = Visibility.Visible Then
        Me._AllChartTypes(eQualityControlChart.TSI).Checked = True
      ElseIf Me._AllChartTypes(eQualityControlChart.DifferentialSegregation).Visibility = Visibility.Visible Then
        Me._AllChartTypes(eQualityControlChart.DifferentialSegregation).Checked = True
      Else
        Me._AllChartTypes(eQualityControlChart.Temperature).Checked = True
      End If
    ElseIf chartSpeedResults IsNot Nothing Then
      chartResults = chartSpeedResults
      Me._AllChartTypes(eQualityControlChart.Speed).Checked = True
    End If

    'DRAW CHART
    If chartResults IsNot Nothing Then
      If Me._AllChartTypes(eQualityControlChart.TSI).Checked Then
        chartToSelect = eQualityControlChart.TSI
      ElseIf Me._AllChartTypes(eQualityControlChart.DifferentialSegregation).Checked Then
        chartToSelect = eQualityControlChart.DifferentialSegregation
      ElseIf Me._AllChartTypes(eQualityControlChart.Temperature).Checked Then
        chartToSelect = eQualityControlChart.Temperature
      ElseIf Me._AllChartTypes(eQualityControlChart.Speed).Checked Then
        chartToSelect = eQualityControlChart.Speed
      End If

      Dim newChartData As New C1.WPF.C1Chart.ChartData
      Dim newChartView As New C1.WPF.C1Chart.ChartView
      Dim chart As New Norrilia.Reports.QualityControlCharts(Me.AnalysisSettings, Me.Results)
      chart.DrawChart(chartToSelect, newChartView, newChartData)
      Me.ChartView = newChartView
      Me.ChartData = newChartData
      ' Must follow the two assignments above, because AddTracker reads the new ChartView and
      ' ChartData.
      Me.AddTracker()
    End If
    Me.Updating = False
  End Sub

  ''' <summary>
  ''' Resets to an empty view and hides and unchecks every kind. Updating is not set, so the
  ''' unchecks pass through the handler, which does not redraw when at most one was checked because
  ''' the checked count drops to zero.
  ''' </summary>
  Public Overrides Sub ClearData()
    Me.ChartData = Nothing
    Me.ChartView = New ChartView()
    Me.AnalysisSettings = Nothing

    For Each res In Me._AllChartTypes
      res.Checked = False
      res.Visibility = Visibility.Collapsed
    Next

  End Sub

  ''' <summary>
  ''' Builds a chart layer holding the tracker, which follows the mouse along the X data axis, plus
  ''' one bordered text marker per series bound to a new MarkerData entry.
  ''' </summary>
  Private Sub AddTracker()

    'Tracker panel
    Dim trackerLayer As New C1.WPF.C1Chart.ChartPanel()
    trackerLayer.Visibility = Visibility.Collapsed
    Me.Tracker = New C1.WPF.C1Chart.ChartPanelObject()
    Me.Tracker.HorizontalAlignment = HorizontalAlignment.Center
    Me.Tracker.VerticalAlignment = VerticalAlignment.Stretch
    Me.Tracker.Attach = ChartPanelAttach.DataX
    Me.Tracker.Action = ChartPanelAction.MouseMove
    Me.Tracker.DataPoint = New Point(-1, Double.NaN)
    Dim trackerBorder As New Border()
    trackerBorder.BorderThickness = New Thickness(1)
    trackerBorder.BorderBrush = Brushes.DarkGray
    Me.Tracker.Content = trackerBorder
    trackerLayer.Children.Add(Me.Tracker)
    AddHandler Me.Tracker.DataPointChanged, AddressOf Me.Tracker_DataPointChanged
    ' Cleared so the marker entries line up one-to-one with the series of the new ChartData.
    Me.MarkerData.Clear() 'Remove any old markers and start over

    'Marker texts
    For idx As Integer = 0 To Me.ChartData.Children.Count - 1

      Dim md As New ChartMarkerData
      md.Location = New Point(-1, -1)
      md.Text = String.Empty
      Me.MarkerData.Add(md)

      Dim dataMarker As New C1.WPF.C1Chart.ChartPanelObject()
      dataMarker.HorizontalAlignment = HorizontalAlignment.Center
      dataMarker.VerticalAlignment = VerticalAlignment.Bottom
      dataMarker.Attach = ChartPanelAttach.DataXY
      dataMarker.Action = ChartPanelAction.None
      dataMarker.Margin = New Thickness(0, 0, 0, 5)
      ' Each marker uses its own series' Y axis, so its DataXY position is scaled like that
      ' series.
      dataMarker.AxisY = Me.ChartData.Children(idx).AxisY

      ' Binding the marker's DataPoint to Location lets Tracker_DataPointChanged move the marker
      ' by changing only the data object.
      Dim markerBinding As New Data.Binding With {.Source = md, .Path = New PropertyPath(NameOf(ChartMarkerData.Location))}
      dataMarker.SetBinding(ChartPanelObject.DataPointProperty, markerBinding)

      Dim tbMarker As New TextBlock()
      tbMarker.Margin = New Thickness(2)
      markerBinding = New Data.Binding With {.Source = md, .Path = New PropertyPath(NameOf(ChartMarkerData.Text))}
      tbMarker.SetBinding(TextBlock.TextProperty, markerBinding)

      Dim markerBorder As New Border()
      markerBorder.Background = Brushes.White
      markerBorder.BorderThickness = New Thickness(1)
      markerBorder.BorderBrush = Brushes.Black
      markerBorder.Child = tbMarker

      dataMarker.Content = markerBorder
      trackerLayer.Children.Add(dataMarker)

    Next

    'Add the tracker
    Me.ChartView.Layers.Add(trackerLayer)
  End Sub

  ''' <summary>
  ''' Converts the tracker's data point to a screen point and, for each series, looks up the data
  ''' index nearest in X. A hit shows the value with two decimals in the current culture (1234.5
  ''' becomes "1,234.50" under an en-US culture) at the tracker's X and that value's Y; a miss
  ''' clears the text and parks the marker at (-1, -1).
  ''' </summary>
  Private Sub Tracker_DataPointChanged(sender As Object, e As EventArgs)
    Dim pt As Point = Me.ChartView.PointFromData(Me.Tracker.DataPoint)
    Dim distance As Double = 0
    For seriesIndex As Integer = 0 To Me.MarkerData.Count - 1
      Dim idx As Integer = Me.ChartView.DataIndexFromPoint(pt, seriesIndex, MeasureOption.X, distance)
      If idx <> -1 Then
        Dim v As Double = Me.ChartData.Children(seriesIndex).GetDataValue("Values", idx)
        Me.MarkerData(seriesIndex).Text = v.ToString("n2", Globalization.CultureInfo.CurrentCulture)
        Me.MarkerData(seriesIndex).Location = New Point(Me.Tracker.DataPoint.X, v)
      Else
        Me.MarkerData(seriesIndex).Text = String.Empty
        Me.MarkerData(seriesIndex).Location = New Point(-1, -1)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Decodes the stream as a bitmap image and places it on the system clipboard.
  ''' </summary>
  Friend Shared Sub SaveChartToClipboard(aoStream As Stream)
    Dim bitmap As New Media.Imaging.BitmapImage()
    bitmap.BeginInit()
    bitmap.StreamSource = aoStream
    bitmap.EndInit()
    System.Windows.Clipboard.SetImage(bitmap)
  End Sub
  ''' <summary>
  ''' Rewinds the stream and copies all of it into the file, replacing any existing file. Any
  ''' exception, such as a bad path, denied access or a stream that cannot seek, is caught and
  ''' returned as False.
  ''' </summary>
  Friend Shared Function SaveChartToFile(aoStream As Stream, asFile As String) As Boolean
    Try
      aoStream.Position = 0
      Using outFile = New FileStream(asFile, FileMode.Create, FileAccess.Write)
        aoStream.CopyTo(outFile)
      End Using
      Return True
    Catch
      Return False
    End Try
  End Function

End Class
