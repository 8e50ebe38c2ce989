' Builds temperature-versus-elapsed-time curves at one ground point and can fit a curve through
' them with a native routine. Create takes the first location at the compactor's highest pass
' count and finds its earliest reading there. It then chooses a start, either the latest earlier
' PMTP reading or that compactor reading. It turns each reading at the point into minutes since
' the start and converts the temperatures to the target unit. CreateFit merges several curves'
' actual points, sorts them by time and fits one curve into a target. Fitted arrays hold 100
' points and are set only when the native call returns 1.
Imports Norrilia.Readers
Imports LORDATIX
Imports LORDATIX.Units
Imports LORDATIX.Properties

Public NotInheritable Class HeatLossCurve

  Public Sub New()
  End Sub

  ''' <summary>
  ''' Elapsed times are minutes from the chosen start. The temperature arrays are set together with
  ''' their unit.
  ''' </summary>
  Public ReadOnly Property ActualElapsedTime As ReadOnlyNumericArray(Of Single) = New ReadOnlyNumericArray(Of Single)
  Public ReadOnly Property ActualTemperature As ReadOnlyNumericArray(Of Single) = New ReadOnlyNumericArray(Of Single)
  Public ReadOnly Property FittedElapsedTime As ReadOnlyNumericArray(Of Single) = New ReadOnlyNumericArray(Of Single)
  Public ReadOnly Property FittedTemperature As ReadOnlyNumericArray(Of Single) = New ReadOnlyNumericArray(Of Single)

  ''' <summary>
  ''' Concatenates every curve's actual points, using targetUnitChange as the running copy offset.
  ''' Curves of 3 and 4 points fill indexes 0–2 and 3–6. The first curve's temperature unit is
  ''' applied to all points, so the curves should share one unit.
  ''' </summary>
  Friend Shared Sub CreateFit(ByVal curves As IEnumerable(Of HeatLossCurve), ByVal targetCurve As HeatLossCurve)

    Dim overallDataLength As Integer = curves.Sum(Function(item) item.ActualElapsedTime.Length)
    ' When every curve is empty, or there are no curves, targetCurve is left unchanged, and
    ' curves.First is never reached on an empty sequence.
    If overallDataLength = 0 Then Exit Sub

    Dim targetUnitChange As Int32 = 0
    Dim xData(overallDataLength - 1) As Single
    Dim yData(overallDataLength - 1) As Single
    Dim yUnit As eUnit = curves.First.ActualTemperature.Unit.ID

    For Each item As HeatLossCurve In curves
      item.ActualElapsedTime.GetValues.CopyTo(xData, targetUnitChange)
      item.ActualTemperature.GetValues.CopyTo(yData, targetUnitChange)
      targetUnitChange += item.ActualElapsedTime.Length
    Next

    ' Sorting with yData as the items array keeps each temperature paired with its time.
    Array.Sort(Of Single, Single)(xData, yData)

    targetCurve.ActualElapsedTime.SetValues(xData)
    targetCurve.ActualTemperature.SetValues(yData, yUnit)

    Dim lNumRet As Integer

    ' Output buffers hold 100 points each, indexes 0 to 99.
    Dim fittedXData(99) As Single
    Dim fittedYData(99) As Single
    Try
      ' If the call throws, lNumRet stays 0 and no fitted values are set.
      lNumRet = NativeMethods.call_polycurvefit(overallDataLength, 2, xData, yData, fittedXData, fittedYData)
    Catch
    End Try

    If (lNumRet = 1) Then
      targetCurve.FittedElapsedTime.SetValues(fittedXData)
      targetCurve.FittedTemperature.SetValues(fittedYData, yUnit)
    End If

  End Sub

  ''' <summary>
  ''' Throws on a null dictionary. In every other early exit it returns an empty curve rather than
  ''' Nothing: no compactor data, PMTP required but not found, or no positive start time.
  ''' </summary>
  Public Shared Function Create(ByVal aoData As IReadOnlyDictionary(Of eMachineCategory, HeatLossCurveData),
                                ByVal aiTargetUnit As eUnit, ByVal abPerformFit As Boolean, ByVal abRequirePmtp As Boolean) As HeatLossCurve

    If aoData Is Nothing Then
      Throw New ArgumentNullException(NameOf(aoData))
    End If

    Dim dTargetTime As Int64
    Dim oInterpolationPoint As PointD
    Dim dTargetTemperature As Single = Single.NaN
    Dim fTmptemperature As Single
    Dim fMptemperature As Single = Single.NaN

    Dim poNorriliaData As HeatLossCurveData = Nothing
    Dim poPmtpData As HeatLossCurveData = Nothing

    Dim lPassStartTime As Int64 = Int64.MaxValue

    Dim loLossCurve As New HeatLossCurve

    If aoData.TryGetValue(eMachineCategory.Compactor, poNorriliaData) AndAlso poNorriliaData?.DataLength > 0 Then

      ' The first index at the highest pass count picks the point. For pass counts 1, 3, 2, 3 that
      ' is index 1, and the maximum always occurs somewhere, so a point is always found.
      Dim liPassMax As Integer = poNorriliaData.PassCount.Max
      For liIndex As Integer = 0 To poNorriliaData.DataLength - 1
        If poNorriliaData.PassCount(liIndex) = liPassMax Then
          oInterpolationPoint = New PointD(poNorriliaData.Easting(liIndex), poNorriliaData.Northing(liIndex))
          Exit For
        End If
      Next

      ' Among readings at exactly that easting and northing, keeps the earliest timestamp and its
      ' temperature as the compactor's pass start.
      For liIndex As Integer = 0 To poNorriliaData.DataLength - 1
        If oInterpolationPoint.X = poNorriliaData.Easting(liIndex) AndAlso oInterpolationPoint.Y = poNorriliaData.Northing(liIndex) Then
          If lPassStartTime > poNorriliaData.Timestamp(liIndex) Then
            lPassStartTime = poNorriliaData.Timestamp(liIndex)
            fTmptemperature = poNorriliaData.Temperatures(liIndex)
          End If
        End If
      Next
    Else
      Return loLossCurve
    End If

    'check if we have equal or at least close enough pmtp data for this pass
    If aoData.TryGetValue(eMachineCategory.Pmtp, poPmtpData) Then
      If poPmtpData?.DataLength > 0 Then

        Dim lWorkingPassStartTime As Int64 = Int64.MinValue

        ' Keeps the latest PMTP reading strictly before the compactor start that has a
        ' temperature. With a start of 100 and PMTP times 40, 90 and 120, it picks 90.
        For liIndex As Integer = 0 To poPmtpData.DataLength - 1
          If poPmtpData.Timestamp(liIndex) < lPassStartTime AndAlso
            poPmtpData.Timestamp(liIndex) > lWorkingPassStartTime AndAlso
            Not Single.IsNaN(poPmtpData.Temperatures(liIndex)) Then

            lWorkingPassStartTime = poPmtpData.Timestamp(liIndex)
            fMptemperature = poPmtpData.Temperatures(liIndex)

          End If
        Next liIndex

        ' The PMTP start is used only if a reading was found and converting its temperature to the
        ' compactor's unit reports success.
        If Not Single.IsNaN(fMptemperature) AndAlso Units.UnitConversion.ConvertScalar(fMptemperature, fMptemperature, poPmtpData.TemperatureUnit, poNorriliaData.TemperatureUnit) Then
          dTargetTime = lWorkingPassStartTime
          dTargetTemperature = fMptemperature
        End If
      End If
    End If

    ' A zero dTargetTime means PMTP gave no start. With abRequirePmtp the empty curve is returned;
    ' otherwise the compactor's earliest reading becomes the start.
    If dTargetTime = 0 Then
      If abRequirePmtp Then
        Return loLossCurve
      Else
        dTargetTime = lPassStartTime
        dTargetTemperature = fTmptemperature
      End If
    End If

    If dTargetTime <= 0 Then
      Return loLossCurve
    End If

    ' Every curve starts with the point (0, start temperature). When the start comes from the
    ' compactor, its own reading also gives elapsed time 0, so the curve begins with two points at
    ' 0.
    Dim oDataEntriesT As Generic.List(Of Single) = New Generic.List(Of Single)(1 + poNorriliaData.DataLength)
    Dim oDataEntriesC As Generic.List(Of Single) = New Generic.List(Of Single)(1 + poNorriliaData.DataLength)
    oDataEntriesT.Add(0)
    oDataEntriesC.Add(dTargetTemperature)

    'add edges elapsed time <-->temperature to the arrays.
    For liIndex As Integer = 0 To poNorriliaData.Timestamp.Length - 1
      If oInterpolationPoint.X = poNorriliaData.Easting(liIndex) AndAlso
         oInterpolationPoint.Y = poNorriliaData.Northing(liIndex) Then

        ' A tick is 100 ns, so TicksPerMillisecond * 60000 is one minute. Readings 100 minutes or
        ' more after the start are dropped, so 90 minutes is kept as 90.0 and 100 minutes is
        ' skipped.
        Dim lElapsedTime As Int64 = poNorriliaData.Timestamp(liIndex) - dTargetTime
        If (lElapsedTime >= TimeSpan.TicksPerMillisecond * 60000 * 100) Then
          Continue For
        End If

        oDataEntriesT.Add(CSng(lElapsedTime / (TimeSpan.TicksPerMillisecond * 60000)))
        oDataEntriesC.Add(poNorriliaData.Temperatures(liIndex))
      End If
    Next
    Dim lafElapsedTimes() As Single = oDataEntriesT.ToArray
    Dim lafTemperatures() As Single = oDataEntriesC.ToArray

    Dim fittedXData(99) As Single
    Dim fittedYData(99) As Single

    Try
      ' Nothing is set unless the conversion to aiTargetUnit succeeds. The fit runs only when
      ' abPerformFit is set, and its result is stored only when the native call returns 1.
      If UnitConversion.ConvertArray(lafTemperatures, poNorriliaData.TemperatureUnit, aiTargetUnit) Then
        loLossCurve.ActualElapsedTime.SetValues(lafElapsedTimes)
        loLossCurve.ActualTemperature.SetValues(lafTemperatures, aiTargetUnit)

        If (abPerformFit AndAlso NativeMethods.call_polycurvefit(oDataEntriesT.Count, 2, lafElapsedTimes, lafTemperatures, fittedXData, fittedYData) = 1) Then
          loLossCurve.FittedElapsedTime.SetValues(fittedXData)
          loLossCurve.FittedTemperature.SetValues(fittedYData, aiTargetUnit)
        End If
      End If
    Catch
    End Try

    Return loLossCurve

  End Function

End Class
