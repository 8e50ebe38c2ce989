Imports System.Convert
Imports System.Math
Imports LORDATIX
Imports Norrilia.Readers

Class TransverseSemivariogram

  Friend Shared Sub Analyze(ByVal aoView As Common.MachineDataView,
                             ByVal aSublotIndexes As ArraySegment(Of Integer),
                             ByVal aoResults As TransverseSvgResult)
    '*******************************
    '* 1. Get distance between passes
    '* 2. Determine lag
    '*******************************
    Dim lSd As Single
    Dim lfWidth As Single
    Dim liWidth2Per As Integer
    ' The lag step is the footprint width in feet, and every later distance is a multiple of it.
    Units.UnitConversion.ConvertScalar(aoView.FootprintMeters.Width, lfWidth, Units.eUnit.Meters, Units.eUnit.Feet)
    ' Number of lag bins. For example, 6.7 / 1.0 ft rounds to 7 and 6.7 / 2.0 ft rounds to 3. A
    ' zero width gives infinity, and ToInt32 throws OverflowException.
    liWidth2Per = ToInt32(6.7 / lfWidth)
    '*******************************
    '* 3. Perform analysis
    '*******************************
    Dim laPairs(liWidth2Per) As Integer
    Dim laSum(liWidth2Per) As Double
    Dim laSvg(liWidth2Per) As Double
    Dim laMarked(liWidth2Per) As Double
    '********************************
    '* Variables for perform analysis
    '********************************
    Dim liPasses() As Integer
    Dim liThickness() As Byte
    Dim liThickness2 As Integer
    Dim liMarked() As Single
    Dim liDistance As Integer
    Dim liCount As Integer
    Dim liMid As Integer
    Dim liEnd As Integer
    Dim i As Integer
    Dim j As Integer
    '*******************************
    '* Get required data
    '*******************************
    liPasses = aoView.RowIDs.GetValues(aSublotIndexes)
    liThickness = aoView.GetDataBytes(Readers.eDataSource.SensorIndex).GetValues(aSublotIndexes)
    liMarked = aoView.GetDataSingle(Readers.eDataSource.Temperature, aSublotIndexes, Units.eUnit.Fahrenheit)


    i = 0
    ' A pass is processed when a different row ID follows it or when the data ends.
    For j = 1 To liPasses.Length
      If (j < liPasses.Length AndAlso liPasses(j) = liPasses(i)) Then    '* We are still on the same pass so find the 
        '* end of this pass
        liEnd = j
      Else                                   '* We just transitioned to a new pass.  Now 
        '* time to grab the previous passes data.
        For liMid = i To liEnd - 1
          '***************************************
          '* Find each pair of points that we can 
          '* then use for the actual computation
          '***************************************
          For liCount = (liMid + 1) To liEnd
            ' The lag is counted in sensor-index steps, for example sensors 2 and 5 give lag 3.
            ' Pairs more than liWidth2Per steps apart are dropped.
            liThickness2 = liThickness(liCount) - liThickness(liMid)
            If (liThickness2 <= liWidth2Per) Then
              laPairs(liThickness2) += 1
              laSum(liThickness2) += ((liMarked(liCount) - liMarked(liMid)) ^ 2)
            End If
          Next
        Next
        '* Set i to the new beginning of a pass
        i = j
      End If
    Next
    For liDistance = 1 To liWidth2Per
      If (laPairs(liDistance) > 0) Then
        ' Semivariance is the sum of squared differences over twice the pair count. For example, a
        ' sum of 32 over 4 pairs gives 4.
        laSvg(liDistance) = laSum(liDistance) / (2 * laPairs(liDistance))
      End If
    Next
    '***********************************************
    '* Loop through each point and calculate to see
    '* if we have a hole.  If yes, set our flags.
    '***********************************************
    laMarked(liWidth2Per) = 0
    For liDistance = 1 To (liWidth2Per - 1)
      ' Slope between adjacent lags per foot. Only negative slopes are summed, and the total goes
      ' into the last slot.
      laMarked(liDistance) = (laSvg(liDistance + 1) - laSvg(liDistance)) / lfWidth
      If (laMarked(liDistance) < 0) Then
        laMarked(liWidth2Per) += laMarked(liDistance)
      End If
    Next
    '*******************************
    '* Set up and create our results
    '*******************************
    Dim laDist(liWidth2Per - 1) As Double
    For liEnd = 1 To liWidth2Per
      ' Lag distances in feet. A 1.0 ft width with 7 bins gives 1 through 7.
      laDist(liEnd - 1) = lfWidth * liEnd
    Next
    aoResults.LagDistances.SetValues(laDist, Units.eUnit.Feet)
    ' Starts at index 1 so slot 0 is excluded and the values line up with laDist.
    aoResults.SVGValues.SetValues(New ArraySegment(Of Double)(laSvg, 1, liWidth2Per))
    aoResults.Tsvi.SetValue(ToSingle((lfWidth / 0.82) * Abs(laMarked(liWidth2Per))))
    '*********************************************************
    '* Finally set standard deviation if we have valid data
    '*********************************************************
    If (Arrays.SampleStandardDeviation(liMarked, lSd)) Then
      aoResults.SampleStandardDeviation.SetValue(lSd, Units.eUnit.FahrenheitDelta)
    End If

  End Sub

End Class
