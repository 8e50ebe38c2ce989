' Declares the interop layer for a native analysis library: sequential-layout structures whose
' fixed-size arrays mirror the native records, and entry points for point-in-circle and
' point-in-polygon searches, data statistics, regression, a pass curve, polynomial fitting,
' semivariograms and coverage. Structures with arrays have an Initialize method that allocates
' each array at exactly its SizeConst length, and callers run it before handing a structure to
' native code. Every entry point except the polynomial fit reports through an Int32 result and a
' FortranEvent. Coverage is the only one wrapped: CallCoverage logs failures and turns the result
' into a Boolean.
Option Explicit On
Option Infer On
Option Strict On

Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices

Friend NotInheritable Class NativeMethods
#Region "Constants"
  ''' <summary>
  ''' One constant sets both the marshalled histogram length and the ReDim bounds in Initialize, so
  ''' the two cannot drift apart.
  ''' </summary>
  Private Const ciHistogramMaxIntervals As Int32 = 200
#End Region

#Region "Enums"
  Friend Enum eFailureType As Int32
    AboveThreshold = 1
    BelowThreshold = 2
  End Enum
#End Region

#Region "Structures"
  <StructLayout(LayoutKind.Sequential)>
  Public Structure GenericDataStats
    Public AcceptancePerform As eLORDATIXYesNo
    Public AcceptancePassed As eLORDATIXYesNo
    Public Points As Int32
''' <summary>
''' The 15 slots match the 15 eBasicStats members in count, from Mean = 0 to SumOfWeights = 14.
''' </summary>
<MarshalAs(UnmanagedType.ByValArray, SizeConst:=15, ArraySubType:=UnmanagedType.R4)>
    Public Stats() As Single
    Public HistogramIntervals As Int32
<MarshalAs(UnmanagedType.ByValArray, SizeConst:=ciHistogramMaxIntervals, ArraySubType:=UnmanagedType.R4)>
    Public HistogramDiv() As Single

<MarshalAs(UnmanagedType.ByValArray, SizeConst:=ciHistogramMaxIntervals, ArraySubType:=UnmanagedType.R4)>
    Public HistogramFreq() As Single

<MarshalAs(UnmanagedType.ByValArray, SizeConst:=ciHistogramMaxIntervals, ArraySubType:=UnmanagedType.R4)>
    Public HistogramFreqCumulative() As Single

    Public AcceptanceTarget As Single
    Public AcceptancePercentRequired As Single
    Public AcceptancePercentActual As Single
<MarshalAs(UnmanagedType.ByValArray, SizeConst:=2, ArraySubType:=UnmanagedType.R4)>
    Public PercentileDiv() As Single

<MarshalAs(UnmanagedType.ByValArray, SizeConst:=2, ArraySubType:=UnmanagedType.R4)>
    Public PercentileFreq() As Single

    ''' <summary>
    ''' A new structure has Nothing arrays. ReDim takes an upper bound, so Stats(14) gives 15
    ''' elements to match SizeConst 15, and HistogramDiv(199) gives 200. The remaining scalars stay
    ''' zero.
    ''' </summary>
    Friend Sub Initialize()
      AcceptancePerform = eLORDATIXYesNo.Unknown
      ReDim Stats(14)
      ReDim HistogramDiv(ciHistogramMaxIntervals - 1)
      ReDim HistogramFreq(ciHistogramMaxIntervals - 1)
      ReDim HistogramFreqCumulative(ciHistogramMaxIntervals - 1)
      ReDim PercentileDiv(1)
      ReDim PercentileFreq(1)
    End Sub
  End Structure

  <StructLayout(LayoutKind.Sequential)>
  Public Structure PolynominalFitStats
    Public Degrees As Int32
<MarshalAs(UnmanagedType.ByValArray, SizeConst:=10, ArraySubType:=UnmanagedType.R4)>
    Public Coefficients() As Single

    Public R2 As Single

    Friend Sub Initialize()
      ReDim Coefficients(9)
    End Sub
  End Structure

  <StructLayout(LayoutKind.Sequential)>
  Public Structure IntervalLot
<MarshalAs(UnmanagedType.ByValArray, SizeConst:=4, ArraySubType:=UnmanagedType.R8)>
    Public Eastings() As Double

<MarshalAs(UnmanagedType.ByValArray, SizeConst:=4, ArraySubType:=UnmanagedType.R8)>
    Public Northings() As Double

    Public Area As Double

    ''' <summary>
    ''' ReDim(3) yields four doubles each, matching SizeConst 4.
    ''' </summary>
    Friend Sub Initialize()
      ReDim Eastings(3)
      ReDim Northings(3)
    End Sub
  End Structure

  <StructLayout(LayoutKind.Sequential)>
  Public Structure AreaFilter
    Public IsExclusion As eLORDATIXYesNo
    Public NumberOfVertices As Int32

''' <summary>
''' X and Y always marshal 10,000 doubles each, so every AreaFilter carries 160,000 bytes of
''' coordinates whatever NumberOfVertices holds.
''' </summary>
<MarshalAs(UnmanagedType.ByValArray, SizeConst:=10000, ArraySubType:=UnmanagedType.R8)>
    Public X() As Double

<MarshalAs(UnmanagedType.ByValArray, SizeConst:=10000, ArraySubType:=UnmanagedType.R8)>
    Public Y() As Double

    Friend Sub Initialize()
      ReDim X(9999)
      ReDim Y(9999)
    End Sub
  End Structure

  <StructLayout(LayoutKind.Sequential)>
  Public Structure PassesBinInfo
    Public LowerBound As Int32
    Public UpperBound As Int32
  End Structure
#End Region

#Region "Constructor"
  ''' <summary>
  ''' Private and empty: the class only exposes shared members and nested types.
  ''' </summary>
  Private Sub New()
  End Sub
#End Region

#Region "Dll Imports"
#Region "call_pointsincircle"
  ''' <summary>
  ''' aiPointIndexes is allocated by the caller and written by native code; how many entries were
  ''' found comes back separately in aiPointsFound.
  ''' </summary>
  <DllImport("TGF_IC.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
  Public Shared Function find_points_in_circle(<[In]> aiInputLength As Int32, <[In]> afRadius As Double, <[In]> afCenterPoint() As Double, <[In]> afEasting() As Double, <[In]> afNorthing() As Double, <Out> ByRef aiPointsFound As Int32, <[In], Out> aiPointIndexes() As Int32, <Out> ByRef aoFortranEvent As FortranEvent) As Int32
  End Function
#End Region

#Region "call_pointsinpolygon"
  <DllImport("TGF_IC.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
  Public Shared Function find_points_in_polygon(<[In]> aiPolygonVertexLength As Int32, <[In]> aiInputLength As Int32, <[In]> afPolygonVertexXValues() As Double, <[In]> afPolygonVertexYValues() As Double, <[In]> afInputXValues() As Double, <[In]> afInputYValues() As Double, <Out> ByRef aiPointsFound As Int32, <[In], Out> aiPointIndexes() As Int32, <Out> ByRef aoFortranEvent As FortranEvent) As Int32
  End Function
#End Region

#Region "call_statistics"
  ''' <summary>
  ''' aoPointStats is passed both ways, so it must already have had Initialize called; otherwise its
  ''' arrays are Nothing going in.
  ''' </summary>
  <DllImport("TGF_IC.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
  Public Shared Function ICdata_stats(<[In]> aiIsPassCounts As eLORDATIXYesNo, <[In]> aiIsDeflection As eLORDATIXYesNo, <[In]> aiPointCount As Int32, <[In]> aoPointData() As GenericICDataRecord, <[In], Out> ByRef aoPointStats As GenericDataStats, <Out> ByRef aoFortranEvent As FortranEvent) As Int32
  End Function
#End Region

#Region "call_IC_p_calc_stats"
  ''' <summary>
  ''' Each element of aoTestStats is a GenericDataStats and needs its own Initialize before the
  ''' call.
  ''' </summary>
  <DllImport("TGF_IC.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
  Public Shared Function IC_PointsData_stats(<[In]> aiPointCount As Int32, <[In]> aiTestCount As Int32, <[In]> afRadius As Double, <[In]> aoPointData() As GenericICDataRecord, <[In]> aoTestData() As GenericICDataRecord, <[In], Out> aoTestStats() As GenericDataStats, <Out> ByRef aoLinearRegressionStats As LinearRegressionStats, <Out> ByRef aiNumValidFitted As Int32, <Out> aiValidFittedIndexes() As Int32, <Out> afFitICValues() As Double, <Out> ByRef aoFortranEvent As FortranEvent) As Int32
  End Function
#End Region

#Region "scalapass"
  <DllImport("TGF_IC.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
  Public Shared Function IC_compact_curve_b(<[In]> aiHighestPass As Int32, <[In]> MinPointsRequired As Int32, <[In]> aiPointCount As Int32, <[In]> aoPointData() As GenericICDataRecord, <Out> ByRef aiActualMaxPass As Int32, <Out> afPassMeanICData() As Double, <Out> afPassFittedPasses() As Double, <Out> afPassFittedData() As Double, <Out> ByRef aoPolynominalFitStats As PolynominalFitStats, <Out> ByRef aoFortranEvent As FortranEvent) As Int32
  End Function
#End Region

#Region "call_polycurfit"
  ''' <summary>
  ''' No FortranEvent here, so the Int32 return value is the only failure signal.
  ''' </summary>
  <DllImport("TGF_IC.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
  Friend Shared Function call_polycurvefit(<[In]> i_numpoints As Int32, <[In]> i_polydeg_fixed As Int32, <[In]> d_inxval() As Single, <[In]> d_inyval() As Single, <Out> d_outxval() As Single, <Out> d_outyval() As Single) As Int32

  End Function
#End Region

#Region "call_semivariogram"
  <DllImport("TGF_IC.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
  Public Shared Function IC_semivariogram(<[In]> PointCount As Int32, <[In]> PointData() As GenericICDataRecord, <[In]> ByRef GamvSettings As GamvSettings, <Out> LagDistances() As Double, <Out> SemiVgmValues() As Double, <Out> FittedCoefficients() As Double, <Out> FittedLagDistances() As Double, <Out> FittedVgmValues() As Double, <Out> ByRef ModelParameters As GamvModelParameters, <Out> ByRef FortranEvent As FortranEvent) As Int32

  End Function
#End Region

#Region "call_coverage"
  ''' <summary>
  ''' Private, so coverage can only be reached through CallCoverage below.
  ''' </summary>
  <DllImport("TGF_IC.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
  Private Shared Function IC_coverage(<[In]> MeshSize() As Single, <[In]> NumPointsData As Int32, <[In]> NumBins As Int32, <[In]> NumAreaFilters As Int32, <[In]> Bins() As PassesBinInfo, <[In]> PointData() As GenericICDataRecord, <[In]> AreaFilters() As AreaFilter, <Out> CoverageResults() As CoverageResults, <Out> ByRef FortranEvent As FortranEvent) As Int32

  End Function

  ''' <summary>
  ''' Returns True only when the native call returns 1. Any other return value is logged with the
  ''' FortranEvent. An exception from the call is swallowed by the empty Catch, leaving liResult at
  ''' 0, so the result is False and nothing is logged. Results are written into the CoverageResults
  ''' array the caller passes in.
  ''' </summary>
  Friend Shared Function CallCoverage(MeshSize() As Single, NumPointsData As Int32, NumBins As Int32, NumAreaFilters As Int32, Bins() As PassesBinInfo, PointData() As GenericICDataRecord, AreaFilters() As AreaFilter, CoverageResults() As CoverageResults) As Boolean
    Dim liResult As Int32
    ' Created before the call so the logger always receives an instance, even when native code
    ' fills in nothing.
    Dim FortranEvent As New FortranEvent
    Try
      liResult = IC_coverage(MeshSize, NumPointsData, NumBins, NumAreaFilters, Bins, PointData, AreaFilters, CoverageResults, FortranEvent)
      If liResult <> 1 Then Instrumentation.LogError(FortranEvent, GetType(NativeMethods))
    Catch
    End Try
    Return liResult = 1
  End Function
#End Region

#End Region

#Region "Structures"
  <StructLayout(LayoutKind.Sequential)>
  Public Structure LinearRegressionStats
    Public x_intercept As Single
    Public x_coeff As Single
    Public x_r2 As Single
  End Structure

  <StructLayout(LayoutKind.Sequential)>
  Public Structure GenericICDataRecord
    Public X As Double
    Public Y As Double
    Public Value As Double
    Public PassNo As Int32
    ''' <summary>
    ''' Never assigned, so it stays zero; it brings the record from 28 to 32 bytes (three doubles of
    ''' 8 bytes plus two Int32s), keeping each array element a multiple of 8 bytes long.
    ''' </summary>
    Private ReadOnly Padding As Int32
  End Structure

  <StructLayout(LayoutKind.Sequential)>
  Public Structure GamvSettings
    Public LagCount As Int32
    Public LagSeparationDistance As Single
    Public AzimuthAngle As Single
    Public AngleTolerance As Single
    Public HorizontalBandwidth As Single
    Public UseStandardizedSills As eLORDATIXYesNo
  End Structure

  <StructLayout(LayoutKind.Sequential)>
  Public Structure GamvModelParameters
    Public Range As Single
    Public Variance As Single
    Public VerticalScale As Single
    Public SamplingError As Single
  End Structure

  <StructLayout(LayoutKind.Sequential)>
  Public Structure CoverageResults
    Public Percentage As Single
    Public AreaCovered As Single
    Public RequiredArea As Single
  End Structure

  Public Enum eBasicStats
    Mean
    Variance
    StandardDeviation
    Skewness
    KurtosisExcess
    MinValues
    MaxValues
    Ranges
    CoefficientOfVariation
    Counts
    MeanLowerConfidenceLimits
    MeanHigherConfidenceLimits
    VarianceLowerConfidenceLimits
    VarianceHigherConfidenceLimits
    SumOfWeights
  End Enum
#End Region
End Class
