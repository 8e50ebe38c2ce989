' Turns arrays of native data records into summary statistics, histograms, percentile
' differentials, acceptance percentages and spot-test correlations for derived analyzers, which
' implement Analyze and call these protected helpers. The helpers read InputDataInfo for units and
' CancelToken for cancellation, so a derived class must set both before calling them. RunStats and
' RunCorrelation hand the records to native stats routines and copy fixed slots of the returned
' Stats arrays into result objects. Native failures are reported through a FortranEvent.
' CleanFilterResults prunes filter matches whose values are NaN.
Imports Norrilia.Readers
Imports LORDATIX.GeoFramework.Algorithms
Imports Microsoft.Extensions.Logging


Friend MustInherit Class MachineAnalyzer

  Protected Property InputDataInfo As LORDATIX.Properties.TGSingle
  Protected Property StatusInfo As StatusUpdater
  Protected Property CancelToken As System.Threading.CancellationToken
  ''' <summary>
  ''' Created once per instance; when Instrumentation.LoggerFactory is Nothing the null-conditional
  ''' leaves Logger as Nothing.
  ''' </summary>
  Protected ReadOnly Property Logger As ILogger(Of MachineAnalyzer) = Instrumentation.LoggerFactory?.CreateLogger(Of MachineAnalyzer)


  ''' <summary>
  ''' The helpers below test the CancelToken property, not this parameter, so an implementation
  ''' whose helpers should stop early must make the property carry the same token.
  ''' </summary>
  Friend MustOverride Sub Analyze(ByVal aoCombinedGroup As CombinedFilterGroup,
                                  ByVal aoResults As MachineAnalysis,
                                  ByVal aoCancelToken As System.Threading.CancellationToken)

  '''<summary>Runs statistics on all the data in the combined group and updates the ThisAnalysis object.</summary>
  Protected Function RunStats(ByVal aoResults As AnalysisResults,
                              ByVal aoData() As NativeMethods.GenericICDataRecord,
                              ByVal aoDifferentialSpec As SpecThresholdCollection,
                              ByVal aoDrsPricing As SpecPricingCollection) As Boolean
    Dim loStats As NativeMethods.GenericDataStats
    Dim liStatReturn As Integer
    Dim loEvt As FortranEvent

    ' Returns False before touching aoResults when cancellation has already been requested.
    If Me.CancelToken.IsCancellationRequested Then Return False
    loStats = New NativeMethods.GenericDataStats
    loStats.Initialize()

    ' The two percentile slots ask the native routine for the values at the 1.0 and 98.5
    ' percentiles. Differentials is created only when a spec is supplied.
    If aoDifferentialSpec IsNot Nothing Then
      loStats.PercentileDiv(0) = 1.0
      loStats.PercentileDiv(1) = 98.5
      aoResults.Differentials = New DifferentialResults()
    End If
    ' The null-conditional skips unit setup when Differentials is Nothing.
    aoResults.Differentials?.InitializeUnits(Me.InputDataInfo.NumericInfo)


    ' With fewer than three records the native call is skipped. The result is a one-bin histogram
    ' and zeroed statistics, and True is returned. Variance and the differential values are not
    ' written on this path.
    If aoData.Length < 3 Then
      aoResults.Histograms = New HistogramResults(1, aoResults.Measurement, Me.InputDataInfo.NumericInfo)
      aoResults.Histograms.MiddleBounds.SetValue(0.0F, 0)
      aoResults.Histograms.Statistic.SetValue(0.0F, 0)
      aoResults.Statistics.CoefficientOfVariation.SetValue(0.0F)
      aoResults.Statistics.Mean.SetValue(0.0F)
      aoResults.Statistics.Min.SetValue(0.0F)
      aoResults.Statistics.Max.SetValue(0.0F)
      aoResults.Statistics.SampleSize.SetValue(0.0F)
      aoResults.Statistics.StandardDeviation.SetValue(0.0F)
      Return True
    End If

    ' The first flag is Yes only for Yield measurements; the second is always No.
    liStatReturn = NativeMethods.ICdata_stats(If(aoResults.Measurement = eDataSource.Yield, eLORDATIXYesNo.Yes, eLORDATIXYesNo.No),
                                              eLORDATIXYesNo.No,
                                              aoData.Length, aoData, loStats, loEvt)

    ' Only a return of 1 counts as success. Any other value logs the event and falls out of the
    ' function, returning the default False.
    If liStatReturn = 1 Then
      aoResults.Histograms = New HistogramResults(loStats.HistogramIntervals, aoResults.Measurement, Me.InputDataInfo.NumericInfo)

      For liInterval As Integer = 0 To loStats.HistogramIntervals - 1
        aoResults.Histograms.MiddleBounds.SetValue(loStats.HistogramDiv(liInterval), liInterval)
        aoResults.Histograms.Statistic.SetValue(loStats.HistogramFreq(liInterval), liInterval)

        ' Cumulative frequencies are clamped so no bin reports above 100, e.g. 100.02 is stored as
        ' 100.
        If (loStats.HistogramFreqCumulative(liInterval) > 100.0F) Then
          aoResults.Histograms.Cumulative.SetValue(100.0F, liInterval)
        Else
          aoResults.Histograms.Cumulative.SetValue(loStats.HistogramFreqCumulative(liInterval), liInterval)
        End If
      Next
      ' Stats slots are read by fixed index: 0 mean, 1 variance, 2 standard deviation, 5 min, 6
      ' max, 8 coefficient of variation (a fraction, so 0.05 becomes 5), 9 sample size.
      aoResults.Statistics.CoefficientOfVariation.SetValue(100 * loStats.Stats(8))

      If aoResults.Measurement = eDataSource.Yield Then
        ' For Yield, CInt rounds to the nearest even integer on .5, so 12.5 becomes 12 and 13.5
        ' becomes 14.
        aoResults.Statistics.Mean.SetValue(CInt(loStats.Stats(0)))
        aoResults.Statistics.Min.SetValue(CInt(loStats.Stats(5)))
        aoResults.Statistics.Max.SetValue(CInt(loStats.Stats(6)))
      Else
        aoResults.Statistics.Mean.SetValue(loStats.Stats(0))
        aoResults.Statistics.Min.SetValue(loStats.Stats(5))
        aoResults.Statistics.Max.SetValue(loStats.Stats(6))
      End If
      aoResults.Statistics.SampleSize.SetValue(loStats.Stats(9))
      aoResults.Statistics.StandardDeviation.SetValue(loStats.Stats(2))
      aoResults.Statistics.Variance.SetValue(loStats.Stats(1))

      If aoDifferentialSpec IsNot Nothing Then
        aoResults.Differentials.MinValue.SetValue(loStats.PercentileFreq(0))
        aoResults.Differentials.MaxValue.SetValue(loStats.PercentileFreq(1))
        ' The differential is the 98.5-percentile value minus the 1.0-percentile value, rounded to
        ' one decimal away from zero, e.g. 12.0 - 3.75 = 8.25, stored as 8.3.
        Dim lfvalue As Single = loStats.PercentileFreq(1) - loStats.PercentileFreq(0)
        lfvalue = Math.Round(lfvalue, 1, MidpointRounding.AwayFromZero)
        aoResults.Differentials.DifferentialValue.SetValue(lfvalue)

        If aoDifferentialSpec.IsEnabled.GetValue Then
          Dim loThreshold As SpecThreshold
          ' Categorization uses the differential's own unit; when no threshold matches,
          ' CategoryKey is left unset.
          loThreshold = aoDifferentialSpec.Categorize(lfvalue, aoResults.Differentials.DifferentialValue.NumericInfo.Unit.ID)
          If loThreshold IsNot Nothing Then
            aoResults.Differentials.CategoryKey.SetValue(loThreshold.Key)
          End If
        End If
        ' When aoDrsPricing is Nothing the condition yields Nothing, which If treats as False, so
        ' no price adjustment is computed.
        If aoDrsPricing?.IsEnabled.GetValue Then
          aoResults.Differentials.PriceAdjustment = aoDrsPricing.CalculatePriceAdjustment(lfvalue, aoResults.Differentials.DifferentialValue.NumericInfo.Unit.ID)
        End If
      End If
      Return True
    Else
      Instrumentation.LogError(loEvt, Me.Logger)
    End If
  End Function

  ''' <summary>
  ''' Counts the records that fall inside the target's min/max comparisons and stores that share as
  ''' a percentage. It also records whether the share meets the target percentage.
  ''' </summary>
  Protected Sub RunAcceptance(ByVal aoData() As NativeMethods.GenericICDataRecord,
                              ByVal aoStats As Statistics,
                              ByVal aoTarget As SpecTargetRangePercent)
    Dim lfPercentage As Single
    Dim ldFltMaxValue As Double
    Dim ldFltMinValue As Double
    Dim liCount As Integer

    ' A missing or inactive target leaves aoStats untouched, including IncludeAcceptance.
    If aoTarget Is Nothing OrElse Not aoTarget.IsActive Then Return

    ' Bounds are read in the input data's unit when it has one, so they compare directly against
    ' record values.
    If Me.InputDataInfo.NumericInfo.HasUnits Then
      ldFltMaxValue = aoTarget.MaxValue.GetValue(Me.InputDataInfo.NumericInfo.Unit.ID)
      ldFltMinValue = aoTarget.MinValue.GetValue(Me.InputDataInfo.NumericInfo.Unit.ID)
    Else
      ldFltMaxValue = aoTarget.MaxValue.GetValue
      ldFltMinValue = aoTarget.MinValue.GetValue
    End If

    ' Each supported pair of min and max comparisons has its own counting loop; None on both sides
    ' counts every record. A pair not listed here leaves liCount at 0, giving 0%.
    If aoTarget.MinComparison.GetValue = eComparison.None AndAlso
        aoTarget.MaxComparison.GetValue = eComparison.None Then
      liCount = aoData.Length

    ElseIf aoTarget.MinComparison.GetValue = eComparison.None AndAlso
        aoTarget.MaxComparison.GetValue = eComparison.LessThen Then
      For I = 0 To aoData.Length - 1
        If aoData(I).Value < ldFltMaxValue Then liCount += 1
      Next

    ElseIf aoTarget.MinComparison.GetValue = eComparison.None AndAlso
        aoTarget.MaxComparison.GetValue = eComparison.LessThanOrEqualTo Then
      For I = 0 To aoData.Length - 1
        If aoData(I).Value <= ldFltMaxValue Then liCount += 1
      Next

    ElseIf aoTarget.MinComparison.GetValue = eComparison.GreaterThan AndAlso
        aoTarget.MaxComparison.GetValue = eComparison.LessThen Then
      Dim lfValue As Double
      For I = 0 To aoData.Length - 1
        lfValue = aoData(I).Value
        If lfValue > ldFltMinValue AndAlso
            lfValue < ldFltMaxValue Then liCount += 1
      Next

    ElseIf aoTarget.MinComparison.GetValue = eComparison.GreaterThan AndAlso
        aoTarget.MaxComparison.GetValue = eComparison.LessThanOrEqualTo Then
      Dim lfValue As Double
      For I = 0 To aoData.Length - 1
        lfValue = aoData(I).Value
        If lfValue > ldFltMinValue AndAlso
            lfValue <= ldFltMaxValue Then liCount += 1
      Next

    ElseIf aoTarget.MinComparison.GetValue = eComparison.GreaterThan AndAlso
        aoTarget.MaxComparison.GetValue = eComparison.None Then
      For I = 0 To aoData.Length - 1
        If aoData(I).Value > ldFltMinValue Then liCount += 1
      Next

    ElseIf aoTarget.MinComparison.GetValue = eComparison.GreaterThanOrEqualTo AndAlso
        aoTarget.MaxComparison.GetValue = eComparison.LessThen Then
      Dim lfValue As Double
      For I = 0 To aoData.Length - 1
        lfValue = aoData(I).Value
        If lfValue >= ldFltMinValue AndAlso
            lfValue < ldFltMaxValue Then liCount += 1
      Next

    ElseIf aoTarget.MinComparison.GetValue = eComparison.GreaterThanOrEqualTo AndAlso
        aoTarget.MaxComparison.GetValue = eComparison.LessThanOrEqualTo Then
      Dim lfValue As Double
      For I = 0 To aoData.Length - 1
        lfValue = aoData(I).Value
        If lfValue >= ldFltMinValue AndAlso
            lfValue <= ldFltMaxValue Then liCount += 1
      Next

    ElseIf aoTarget.MinComparison.GetValue = eComparison.GreaterThanOrEqualTo AndAlso
        aoTarget.MaxComparison.GetValue = eComparison.None Then
      For I = 0 To aoData.Length - 1
        If aoData(I).Value >= ldFltMinValue Then liCount += 1
      Next

    End If

    ' An empty array yields 0% rather than dividing by zero. Otherwise, e.g., 45 of 60 records
    ' gives 75.0.
    If aoData.Length = 0 Then
      lfPercentage = 0.0F
    Else
      ' 100 * liCount is computed as an Integer before conversion to Double.
      lfPercentage = CSng((CDbl(100 * liCount)) / CDbl(aoData.Length))
    End If

    aoStats.AcceptancePercentage.SetValue(lfPercentage)
    ' A percentage equal to the target passes.
    aoStats.AcceptancePassed.SetValue(lfPercentage >= aoTarget.TargetPercentage.GetValue)
    aoStats.IncludeAcceptance.SetValue(True)
  End Sub

  ''' <summary>Runs correlation analysis on the data relative to the provided spot tests.</summary>
  Protected Function RunCorrelation(ByVal aoSpotTests As SpotTestCollection,
                                    ByVal aoSpotTestKeys As IList(Of String),
                                    ByVal aoResults As CorrelationResults,
                                    ByVal aoDataSRS As LORDATIX.GeoFramework.SpatialReferenceSystem,
                                    ByVal aoData() As NativeMethods.GenericICDataRecord,
                                    ByVal aoRadius As Single,
                                    ByVal aiMeasurement As eDataSource) As Boolean
    ' A pass override of 0 means each spot test keeps its own pass number.
    Return Me.RunCorrelation(aoSpotTests, aoSpotTestKeys, aoResults, aoDataSRS, aoData, aoRadius, aiMeasurement, 0)
  End Function

  ''' <summary>Runs correlation analysis on the data relative to the provided spot tests.</summary>
  Protected Function RunCorrelation(ByVal aoSpotTests As SpotTestCollection,
                                    ByVal aoSpotTestKeys As IList(Of String),
                                    ByVal aoResults As CorrelationResults,
                                    ByVal aoDataSRS As LORDATIX.GeoFramework.SpatialReferenceSystem,
                                    ByVal aoData() As NativeMethods.GenericICDataRecord,
                                    ByVal aoRadius As Single,
                                    ByVal aiMeasurement As eDataSource,
                                    ByVal aiPassCountOverride As Integer) As Boolean
    Dim llSuccess As Boolean
    Dim liSpotCount As Integer
    Dim liCorrResults As Integer
    Dim loLinStats As NativeMethods.LinearRegressionStats
    Dim loSpotData() As NativeMethods.GenericICDataRecord
    Dim loStats() As NativeMethods.GenericDataStats
    Dim liFittedValues() As Integer
    Dim ldValues() As Double
    Dim loEvt As FortranEvent

    ' Cancellation returns False before any arrays are built.
    If Me.CancelToken.IsCancellationRequested Then Return False
    liSpotCount = aoSpotTestKeys.Count
    ' All four arrays are sized to the key count and share its index order, which the fitted-value
    ' indices below rely on.
    ReDim loSpotData(liSpotCount - 1)
    ReDim loStats(liSpotCount - 1)
    ReDim liFittedValues(liSpotCount - 1)
    ReDim ldValues(liSpotCount - 1)

    For I As Integer = 0 To liSpotCount - 1
      Dim loSpot As SpotTest

      loSpot = aoSpotTests.Item(aoSpotTestKeys.Item(I))

      'Convert the X/Y for spotX's spatial reference to the data's spatial reference...
      Dim loXY As LORDATIX.GeoFramework.ScalarResult = Utils.ConvertLocation(loSpot.X.GetValue, loSpot.Y.GetValue,
                                                                        aoSpotTests.SpatialReference, aoDataSRS)

      ' When the location conversion fails, the slot keeps its default pass, value and
      ' coordinates, and is still passed to the native routine.
      If loXY.Result = LORDATIX.GeoFramework.eConversionResult.Success Then
        If aiPassCountOverride = 0 Then
          loSpotData(I).PassNo = loSpot.PassNumber.GetValue
        Else
          loSpotData(I).PassNo = aiPassCountOverride
        End If
        loSpotData(I).Value = loSpot.Value.GetValue
        loSpotData(I).X = loXY.X
        loSpotData(I).Y = loXY.Y
      End If
    Next

    ' An exception from the native call is treated like a non-1 return. In both cases loEvt is not
    ' logged here and False is returned.
    Try
      If NativeMethods.IC_PointsData_stats(aoData.Length, liSpotCount, aoRadius,
                                           aoData, loSpotData, loStats,
                                           loLinStats, liCorrResults, liFittedValues, ldValues, loEvt) = 1 Then
        llSuccess = True
      Else
        llSuccess = False
      End If
    Catch ex As Exception
      llSuccess = False
    End Try

    If llSuccess Then
      Dim lnValues() As Single = Nothing
      aoResults.FittedValues.NumericInfo.InitializeUnits(Me.InputDataInfo.NumericInfo)
      aoResults.Coefficient.SetValue(loLinStats.x_coeff)
      aoResults.Intercept.SetValue(loLinStats.x_intercept)
      ' x_r2 is divided by 100 before storing, e.g. 85 becomes 0.85.
      aoResults.RSquared.SetValue(loLinStats.x_r2 / 100)
      ' When no correlation results come back, lnValues stays Nothing and is what SetValues
      ' receives.
      If (liCorrResults <> 0) Then
        ReDim lnValues(liCorrResults - 1)
      End If

      ' liFittedValues holds 1-based spot indices. For example, an entry of 3 reads loStats(2) and
      ' ldValues(2) and keys TestStats by aoSpotTestKeys(2).
      For I As Integer = 0 To liCorrResults - 1
        Dim loStat As Statistics = New Statistics(aiMeasurement, Me.InputDataInfo.NumericInfo.Unit)

        With loStats(liFittedValues(I) - 1)
          lnValues(I) = CSng(ldValues(liFittedValues(I) - 1))
          loStat.CoefficientOfVariation.SetValue(100 * .Stats(8))
          loStat.Mean.SetValue(.Stats(0))
          loStat.Min.SetValue(.Stats(5))
          loStat.Max.SetValue(.Stats(6))
          loStat.SampleSize.SetValue(.Stats(9))
          loStat.StandardDeviation.SetValue(.Stats(2))
        End With

        aoResults.TestStats.Add(aoSpotTestKeys.Item(liFittedValues(I) - 1), loStat)
      Next
      aoResults.FittedValues.SetValues(lnValues)
    End If

    Return llSuccess
  End Function

  ''' <summary>Removes all values from the aoMatches collection which correlate to <i>NaN</i> data in the 
  ''' provided data array.</summary>
  ''' <param name="aoMatches">A collection of array indices which need to be cleared or unaffected based on the provided data.</param>
  ''' <param name="afArray">The data values from which to evaluate the truth.</param>
  ''' <remarks>Accepts no <i>NaN</i> data values.</remarks>
  Protected Shared Sub CleanFilterResults(ByVal aoMatches As LORDATIX.Collections.FixedList(Of Integer), ByVal afArray() As Single)
    'Disqualify any of the filter group's qualified measurements from our analysis IFF THEY ARE NaN.
    If afArray.Length > 0 Then
      ' The segment and its backing array are captured before Truncate(0) resets the list. The
      ' loop then re-adds only indices whose value is not NaN, keeping their original order. For
      ' example, matches {0,1,2} with afArray(1) = NaN become {0,2}. An empty afArray leaves the
      ' matches unchanged.
      Dim loMatchSegment As ArraySegment(Of Integer) = aoMatches.AsSegment
      Dim laMatchSegment() As Integer = loMatchSegment.Array
      aoMatches.Truncate(0)
      For I As Integer = loMatchSegment.Offset To loMatchSegment.Offset + loMatchSegment.Count - 1
        If Not Single.IsNaN(afArray(laMatchSegment(I))) Then aoMatches.UnsafeAdd(laMatchSegment(I))
      Next
    End If
  End Sub

End Class
