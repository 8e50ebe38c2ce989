' Holds the two compaction-curve charts, ICMV and temperature, and writes a curve's points as
' tab-separated text to the clipboard or a file. UpdateData picks the sublot results and builds a
' chart for each curve that has passes. It then sets the matching grid column to a star width, or
' to zero so an empty curve takes no space. The shared writers are called by the view's toolbar
' handlers.
Option Explicit On
Option Strict On
Imports System.IO
Imports System.Windows
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.Reports

Public NotInheritable Class AnalysisCompactionCurvesVM
  Inherits ContentVM

#Region " Structure Variables "

  ''' <summary>
  ''' Zero hides the ICMV column; 1* splits the width evenly with Column2Width when both are star.
  ''' </summary>
  Private mColumn1Width As GridLength
  Private mColumn2Width As GridLength
  Private mIcmvCurve As CompactionCurveChartVM
  Private mTemperatureCurve As CompactionCurveChartVM

#End Region

#Region " Structure Properties "

  Public Property Column1Width As GridLength
    Get
      Return mColumn1Width
    End Get
    Set(value As GridLength)
      [Set](mColumn1Width, value, "Column1Width")
    End Set
  End Property

  Public Property Column2Width As GridLength
    Get
      Return mColumn2Width
    End Get
    Set(value As GridLength)
      [Set](mColumn2Width, value, "Column2Width")
    End Set
  End Property

  Public Property IcmvCurve As CompactionCurveChartVM
    Get
      Return mIcmvCurve
    End Get
    Private Set(value As CompactionCurveChartVM)
      [Set](mIcmvCurve, value, "IcmvCurve")
    End Set
  End Property

  Public Property TemperatureCurve As CompactionCurveChartVM
    Get
      Return mTemperatureCurve
    End Get
    Private Set(value As CompactionCurveChartVM)
      [Set](mTemperatureCurve, value, "TemperatureCurve")
    End Set
  End Property

#End Region

#Region " Methods "

#Region " Overridable Methods "

  ''' <summary>
  ''' Drops both charts but leaves the column widths as they were.
  ''' </summary>
  Public Overrides Sub ClearData()
    IcmvCurve = Nothing
    TemperatureCurve = Nothing

  End Sub

#End Region

#Region " Public Methods "

  Public Overloads Sub UpdateData(aoMachine As MachineProject, aoAnalysisResults As AnalysisResultsCollection)
    If aoMachine Is Nothing Then Throw New ArgumentNullException("aoMachine")
    If aoAnalysisResults Is Nothing Then Throw New ArgumentNullException("aoAnalysisResults")

    Dim loIcmvResults As AnalysisResults = Nothing
    ' Takes the first ICMV source, in IcmvSources order, that has sublot results.
    For Each leDataType As eDataSource In DataSourceType.IcmvSources
      If aoAnalysisResults.TryGetValue(eCoverageType.Sublot, leDataType, loIcmvResults) Then Exit For
    Next

    ' The ranges are passed as Nothing, so the charts are built with the constructors that take no
    ' range arguments.
    Call UpdateData(aoMachine, loIcmvResults, Nothing, aoAnalysisResults.GetItem(eCoverageType.Sublot, eDataSource.Temperature), Nothing, Nothing)

  End Sub

  Public Overloads Sub UpdateData(aoMachine As MachineProject, aoIcmvResults As AnalysisResults, aoIcmvRange As Tuple(Of Double, Double), aoTemperatureResults As AnalysisResults, aoTemperatureRange As Tuple(Of Double, Double), aoElapsedRange As Tuple(Of Double, Double))
    If aoMachine Is Nothing Then Throw New ArgumentNullException("aoMachine")

    Dim loChart As CompactionCurveChartVM

    ' An ICMV curve with no passes still gets a chart object built from Nothing, whereas an empty
    ' temperature curve below sets the chart to Nothing.
    If aoIcmvResults Is Nothing OrElse aoIcmvResults.HistoricalCurve.NumPasses = 0 Then
      loChart = New CompactionCurveChartVM(Nothing, Nothing, 0, 0, 0)
      Me.Column1Width = New GridLength(0)

    Else
      If aoIcmvRange Is Nothing Then
        ' ICMV charts plot the percent change of the historical curve values.
        loChart = New CompactionCurveChartVM(aoIcmvResults.HistoricalCurve, aoIcmvResults.HistoricalCurve.ValuePercentChange)
      Else
        loChart = New CompactionCurveChartVM(aoIcmvResults.HistoricalCurve, aoIcmvResults.HistoricalCurve.ValuePercentChange, aoIcmvRange.Item1, aoIcmvRange.Item2, Double.PositiveInfinity)
      End If

      ' Example: when both curves have passes, each column is 1* and gets half the width; with
      ' only temperature passes, the ICMV column is zero and temperature takes all of it.
      Me.Column1Width = New GridLength(1, GridUnitType.Star)

    End If

    Me.IcmvCurve = loChart

    If aoTemperatureResults Is Nothing OrElse aoTemperatureResults.HistoricalCurve.NumPasses = 0 Then
      loChart = Nothing
      Me.Column2Width = New GridLength(0)

    Else
      If aoTemperatureRange Is Nothing Then
        ' Temperature charts plot the absolute value change rather than the percent change.
        loChart = New CompactionCurveChartVM(aoTemperatureResults.HistoricalCurve, aoTemperatureResults.HistoricalCurve.ValueChange)
      Else
        ' When a temperature range is given, aoElapsedRange must be supplied too, because its
        ' Item2 is read here.
        loChart = New CompactionCurveChartVM(aoTemperatureResults.HistoricalCurve, aoTemperatureResults.HistoricalCurve.ValueChange, aoTemperatureRange.Item1, aoTemperatureRange.Item2, aoElapsedRange.Item2)
      End If

      Me.Column2Width = New GridLength(1, GridUnitType.Star)

    End If

    Me.TemperatureCurve = loChart

  End Sub

#End Region

#Region " Private Methods "

  ''' <summary>
  ''' Any exception while formatting or setting the clipboard is caught and discarded, so a failed
  ''' copy shows no message.
  ''' </summary>
  Friend Shared Sub WriteDataToClipboard(aoCurve As CompactionCurveChartVM)

    Try
      Using loWriter As New StringWriter
        Call WriteDataToTextWriter(aoCurve, loWriter)
        Clipboard.SetText(loWriter.ToString)
      End Using

    Catch ex As Exception
    End Try

  End Sub

  ''' <summary>
  ''' The file is overwritten if it exists. Errors such as an unwritable path are shown to the user.
  ''' </summary>
  Friend Shared Sub WriteDataToFile(aoCurve As CompactionCurveChartVM, asFile As String)

    Try
      Using loWriter As New StreamWriter(asFile)
        Call WriteDataToTextWriter(aoCurve, loWriter)
      End Using

    Catch ex As Exception
      MessageBox.Show(ex.Message, String.Empty, MessageBoxButton.OK, MessageBoxImage.Error)
    End Try

  End Sub

  ''' <summary>
  ''' Writes a header of the localized pass label and the Y axis title, then one line per point with
  ''' X and Y separated by a tab.
  ''' </summary>
  Private Shared Sub WriteDataToTextWriter(aoCurve As CompactionCurveChartVM, aoWriter As TextWriter)

    aoWriter.Write(Languages.Strings.Pass)
    aoWriter.Write(ControlChars.Tab)
    ' Line breaks in the axis title become spaces so the header stays on a single line.
    aoWriter.Write(aoCurve.YAxisTitle.Replace(ControlChars.CrLf, " "))
    aoWriter.WriteLine()

    For Each loPoint As StyledChartPoint In aoCurve.Points
      aoWriter.Write(loPoint.X)
      aoWriter.Write(ControlChars.Tab)
      aoWriter.Write(loPoint.Y)
      aoWriter.WriteLine()
    Next

  End Sub

#End Region

#End Region

End Class
