Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports System.IO
Imports LORDATIX
Imports LORDATIX.Extensions
Imports C1.WPF.C1Chart
Imports C1.WPF.C1Chart.Extended
Imports C1.Excel

''' <summary>
''' Contains extension methods for reporting.
''' </summary>
Public NotInheritable Class ReportUtils
  'Hides the default constructor.
  Private Sub New()
  End Sub

#Region "Formatting"

  ''' <summary>
  ''' Creates a number format info object.
  ''' </summary>
  ''' <param name="aiPrecision">The decimal digits represented by the format info object.</param>
  ''' <returns>The format info object.</returns>
  Public Shared Function CreateNumberFormatInfo(ByVal aiPrecision As Integer) As NumberFormatInfo
    ' A new CultureInfo is built from the current culture's name so the NumberFormatInfo can be
    ' changed. Setting NumberDecimalDigits directly on CurrentCulture.NumberFormat throws when
    ' that instance is read-only.
    Dim loFormatInfo As NumberFormatInfo

    'Always use the current culture to display number.
    loFormatInfo = New CultureInfo(CultureInfo.CurrentCulture.Name).NumberFormat

    'Sets the precision.
    loFormatInfo.NumberDecimalDigits = aiPrecision

    Return loFormatInfo
  End Function

#End Region

#Region "Save data to stream"

  ''' <summary>
  ''' Saves data from a data table to an Excel worksheet.
  ''' </summary>
  ''' <param name="aoTable">The data table holding data to be saved.</param>
  ''' <param name="aoSheet">The Excel worksheet to which the data will be saved.</param>
  Public Shared Sub SaveDataTableToExcel(ByVal aoTable As DataTable, ByVal aoSheet As XLSheet)
    Dim liRow As Integer

    ' An empty sheet starts at row 0. Otherwise the headings go one row past the end, leaving a
    ' blank row. With 5 rows (0 to 4), headings land on row 6 and row 5 stays empty.
    If (aoSheet.Rows.Count <> 0) Then
      liRow = aoSheet.Rows.Count + 1
    End If

    'Writes the column headings to the worksheet.
    With aoTable
      For liIndex As Integer = 0 To .Columns.Count - 1
        aoSheet(liRow, liIndex).Value = .Columns(liIndex).Caption
        If (.Columns(liIndex).DataType Is GetType(DateTime)) Then
          ' The style covers the whole column, including the heading cell, so the date format
          ' shows only on DateTime values.
          aoSheet.Columns(liIndex).Style = New XLStyle(aoSheet.Book)
          aoSheet.Columns(liIndex).Style.Format = "yyyy-MM-dd HH:mm"
        End If
      Next

      'Writes the data to the worksheet.
      liRow += 1
      For liCol As Integer = 0 To .Columns.Count - 1
        For liRowIndex As Integer = 0 To .Rows.Count - 1
          ' Null cells are written as empty strings rather than skipped, so every cell in the data
          ' block is set.
          If (.Rows(liRowIndex).IsNull(liCol)) Then
            aoSheet(liRow + liRowIndex, liCol).Value = String.Empty
          Else
            aoSheet(liRow + liRowIndex, liCol).Value = .Rows(liRowIndex)(liCol)
          End If
        Next
      Next
    End With
  End Sub

  ''' <summary>
  ''' Saves the data table to a text file.
  ''' </summary>
  ''' <param name="aoTable">The table holding data to be saved.</param>
  ''' <param name="aoTextWriter">The output stream to which the data will be saved.</param>
  <SuppressMessage("Microsoft.Globalization", "CA1307:SpecifyStringComparison", MessageId:="System.String.IndexOf(System.String)")>
  Public Shared Sub SaveDataTableToStream(ByVal aoTable As DataTable, ByVal aoTextWriter As TextWriter)
    Dim lsFormat As String

    With aoTable
      'Writes the column headings to the output stream.
      For liIndex As Integer = 0 To .Columns.Count - 1
        If (liIndex) <> 0 Then
          aoTextWriter.Write(ControlChars.Tab)
        End If
        aoTextWriter.Write(.Columns(liIndex).Caption)
      Next
      aoTextWriter.Write(vbNewLine)

      'Writes the data to the output stream.
      For Each loRow As DataRow In .Rows
        For liIndex As Integer = 0 To .Columns.Count - 1
          If liIndex > 0 Then
            aoTextWriter.Write(ControlChars.Tab)
          End If
          If (loRow.IsNull(liIndex)) Then
            aoTextWriter.Write(String.Empty)
          ElseIf (.Columns(liIndex).DataType Is GetType(DateTime)) Then
            ' ":" in a custom pattern is the culture's time separator, so this output can differ
            ' between cultures.
            aoTextWriter.Write(CType(loRow(liIndex), DateTime).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.CurrentCulture))
          Else
            ' A "format" extended property is used as a composite format, e.g. "N2" gives
            ' "{0:N2}". A missing property gives Nothing, which falls back to ToString().
            lsFormat = CStr(.Columns(liIndex).ExtendedProperties("format"))
            If String.IsNullOrEmpty(lsFormat) Then
              aoTextWriter.Write(loRow(liIndex).ToString())
            Else
              aoTextWriter.Write(String.Format(CultureInfo.CurrentCulture, "{0:" + lsFormat + "}", loRow.Item(liIndex)))
            End If
          End If
        Next
        aoTextWriter.Write(vbNewLine)
      Next
    End With
  End Sub

#End Region

#Region "Processing data "

  ''' <summary>
  ''' Calculates the coordination with max/min expanding to 10.
  ''' </summary>
  ''' <param name="afMin">The min value.</param>
  ''' <param name="afMax">The max value.</param>
  ''' <returns>The new max and min value for graph drawing.</returns>
  Public Shared Function ExpandRange(ByVal afMin As Double, ByVal afMax As Double) As Tuple(Of Double, Double)
    Dim lfTopRange As Double = afMax
    Dim lfBottomRange As Double = afMin

    'Calculate the top of graph range.
    If afMax.IsValid AndAlso (afMax > 10 OrElse afMax < -10) Then
      ' Values beyond ±10 move outward to a multiple of 10. Max 23 gives 30 and min -23 gives -30.
      ' Other valid values round outward to whole numbers, e.g. max 7.2 gives 8. Values that fail
      ' IsValid are returned unchanged.
      lfTopRange = (Math.Ceiling(afMax / 10) * 10)
    ElseIf afMax.IsValid AndAlso (afMax < 10 OrElse afMax > -10) Then
      lfTopRange = (Math.Ceiling(afMax))
    End If

    'Calculate the bottom of graph range.
    If afMin.IsValid AndAlso (afMin > 10 OrElse afMin < -10) Then
      lfBottomRange = (Math.Floor(afMin / 10) * 10)
    ElseIf afMin.IsValid AndAlso (afMin < 10 OrElse afMin > -10) Then
      lfBottomRange = (Math.Floor(afMin))
    End If

    Return New Tuple(Of Double, Double)(lfBottomRange, lfTopRange)
  End Function

#End Region

#Region "Conversion"

  ''' <summary>
  ''' Saves the specified chart as an image.
  ''' </summary>
  ''' <param name="aoChart">The C1Chart to be captured.</param>
  ''' <returns>The image.</returns>
  <SuppressMessage("Microsoft.Design", "CA1059:MembersShouldNotExposeCertainConcreteTypes")>
  Public Shared Function SaveToImage(ByVal aoChart As C1Chart) As Drawing.Bitmap
    If aoChart Is Nothing Then
      Throw New ArgumentNullException("aoChart")
    End If

    Using loStream As New MemoryStream()
      Export.SaveImage(aoChart, loStream, ImageFormat.Png)
      ' The stream is rewound so the Bitmap reads the PNG from its first byte.
      loStream.Position = 0L
      Using loImage As New Drawing.Bitmap(loStream)
        Return New Drawing.Bitmap(loImage)
      End Using
    End Using
  End Function

#End Region

#Region "Station calculations"

  ''' <summary>
  ''' Extenstion on converting a station string into a station value.
  ''' </summary>
  ''' <param name="asStation">The input string to be converted from.</param>
  ''' <param name="aiInterval">The interval size of the project which will be used for calculations.</param>
  ''' <returns>The station value holding the converted value.</returns>
  Public Shared Function FromStationString(ByVal asStation As String, ByVal aiInterval As Integer) As Single
    Dim lfStation As Single = Single.NaN

    If Not String.IsNullOrWhiteSpace(asStation) Then
      'Splits the string so we can determine what station calculations are needed.
      Dim laStrings As String() = asStation.Split("+"c)

      ' Parse failures and overflow are caught and give NaN. So do strings with more than one "+"
      ' and null or blank input.
      Try
        If (laStrings.Length = 1) Then
          'We either have sEntryIncrement, or sFraction.
          If (asStation.IndexOf(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, StringComparison.Ordinal) = -1) Then
            'Assume we are only using IncrementNumber
            lfStation = (Single.Parse(asStation, CultureInfo.CurrentCulture) * aiInterval)
          Else
            'Assume its fractional value.
            lfStation = Single.Parse(asStation, CultureInfo.CurrentCulture)
            If (Math.Floor(lfStation) < aiInterval) Then
              'Calculates the station.
              lfStation *= aiInterval
            Else
              'Since it's not possible to have the fractional value larger then interval.
              lfStation = Single.NaN
            End If
          End If
        ElseIf laStrings.Length = 2 Then
          'We have both sEntryIncrement and sFraction.
          Dim liNumber As Integer = Integer.Parse(laStrings(0), CultureInfo.CurrentCulture)
          ' Integer.Parse rejects a decimal increment such as "12.5+3", which gives NaN.
          Dim lfFraction As Single = Single.Parse(laStrings(1), CultureInfo.CurrentCulture)

          ' With interval 100, "12+34.5" gives 1234.5. If the fraction reaches the interval, the
          ' result stays NaN.
          If (Math.Floor(lfFraction) < aiInterval) Then
            lfStation = (liNumber * aiInterval) + lfFraction
          End If
        End If
      Catch ex As Exception
        'Don't need to do anything but assign the station to be an invalid value.
        lfStation = Single.NaN
      End Try
    End If

    Return lfStation
  End Function

  ''' <summary>
  ''' Extension on converting to station string.
  ''' </summary>
  ''' <param name="afStation">The station value to be converted.</param>
  ''' <param name="aiInterval">The sample interval size. Converted to be integer.</param>
  ''' <returns>The station string.</returns>
  Public Shared Function ToStationString(ByVal afStation As Double, ByVal aiInterval As Single) As String
    ' Convert.ToInt32 rounds half to even, so 2.5 becomes 2. Any interval below 0.5 becomes 0 and
    ' throws.
    Return ToStationString(afStation, Convert.ToInt32(aiInterval))
  End Function

  ''' <summary>
  ''' Extenstion on converting to station string.
  ''' </summary>
  ''' <param name="afStation">The station value to be converted.</param>
  ''' <param name="aiInterval">The sample interval size.</param>
  ''' <returns>The station string.</returns>
  Public Shared Function ToStationString(ByVal afStation As Double, ByVal aiInterval As Integer) As String
    If aiInterval = 0 Then Throw New ArgumentException("Interval cannot be 0.")

    ' Rounding comes first so the fraction and the count share the same two decimals. With
    ' 1234.567 and interval 100: 1234.57, fraction 34.57, count 12, giving "12+34.57".
    Dim lfStation As Double = Math.Round(afStation, 2)
    Dim lfFraction As Double = lfStation Mod aiInterval
    Dim liNumber As Double = (lfStation - lfFraction) / aiInterval

    Return String.Format(CultureInfo.CurrentCulture, "{0:0}+{1:00.00}", liNumber, lfFraction)
  End Function

#End Region

End Class
