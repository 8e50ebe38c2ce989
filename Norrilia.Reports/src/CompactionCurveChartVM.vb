' Turns a HistoricalCurve and its per-pass change values into the read-only series and axis
' settings of a compaction curve chart. All the work happens in the constructors, and the short
' one forwards to the full one with infinite axis and elapsed-time limits. The full constructor
' takes the X range from the last pass count and builds axis titles from the data source and
' units. It then fills four point collections: colour-coded means, the fitted curve, change values
' and elapsed minutes. Nothing can change afterwards, since every property is read-only with no
' setter.
Imports System.Collections.ObjectModel
Imports System.Windows

Imports LORDATIX.Properties

Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.Languages

Public NotInheritable Class CompactionCurveChartVM

#Region " Fields "

    Private _Visibility As Windows.Visibility
    Private _XAxisMax As Double
    Private _YAxisMin As Double
    Private _YAxisMax As Double
    Private _YAxisTitle As String = String.Empty
    Private _ChangeYAxisTitle As String = String.Empty
    Private _Points As ReadOnlyCollection(Of StyledChartPoint)
    Private _FittedPoints As ReadOnlyCollection(Of ChartPoint)
    Private _ChangePoints As ReadOnlyCollection(Of ChartPoint)
    Private _ElapsedPoints As ReadOnlyCollection(Of ChartPoint)
    Private _ElapsedYMax As Double

#End Region

#Region " Properties "

    Public ReadOnly Property Visibility As Windows.Visibility
        Get
            Return _Visibility
        End Get
    End Property

    Public ReadOnly Property XAxisMax() As Double
        Get
            Return _XAxisMax
        End Get
    End Property

    Public ReadOnly Property YAxisMin() As Double
        Get
            Return _YAxisMin
        End Get
    End Property

    Public ReadOnly Property YAxisMax() As Double
        Get
            Return _YAxisMax
        End Get
    End Property

    Public ReadOnly Property YAxisTitle() As String
        Get
            Return _YAxisTitle
        End Get
    End Property

    Public ReadOnly Property ChangeYAxisTitle() As String
        Get
            Return _ChangeYAxisTitle
        End Get
    End Property

    Public ReadOnly Property Points As ReadOnlyCollection(Of StyledChartPoint)
        Get
            Return _Points
        End Get
    End Property

    Public ReadOnly Property FittedPoints As ReadOnlyCollection(Of ChartPoint)
        Get
            Return _FittedPoints
        End Get
    End Property

    Public ReadOnly Property ChangePoints As ReadOnlyCollection(Of ChartPoint)
        Get
            Return _ChangePoints
        End Get
    End Property

    Public ReadOnly Property ElapsedPoints As ReadOnlyCollection(Of ChartPoint)
        Get
            Return _ElapsedPoints
        End Get
    End Property

    Public ReadOnly Property ElapsedYMax As Double
        Get
            Return _ElapsedYMax
        End Get
    End Property

#End Region

#Region " Constructors "

    Public Sub New(ByVal aoCurve As Common.HistoricalCurve, ByVal aoChangePoints As LORDATIX.Properties.TGSingleArray)
        Me.New(aoCurve, aoChangePoints, Double.NegativeInfinity, Double.PositiveInfinity, Double.PositiveInfinity)
    End Sub

    Public Sub New(ByVal aoCurve As HistoricalCurve, ByVal aoChangePoints As LORDATIX.Properties.TGSingleArray, ByVal afYAxisMin As Double, ByVal afYAxisMax As Double, ByVal afElapsedYMax As Double)
        ' A missing or empty curve only collapses the view and returns, so every other field keeps
        ' its default: the collections stay Nothing and the titles stay empty.
        If (aoCurve Is Nothing) OrElse (aoCurve.NumPasses = 0) Then
            _Visibility = Windows.Visibility.Collapsed
            Return
        End If

        _Visibility = Windows.Visibility.Visible

        ' Leaves one unit beyond the final pass, e.g. pass counts 1 to 6 give an X axis maximum of
        ' 7.
        Me._XAxisMax = aoCurve.PassCount.LastValue + 1
        Me._YAxisMin = afYAxisMin
        Me._YAxisMax = afYAxisMax
        Me._ElapsedYMax = afElapsedYMax

        Me._YAxisTitle = DataSourceType.ToString(aoCurve.DataSource.GetValue())
        If aoCurve.MeanValue.NumericInfo.HasUnits Then
            ' Units go on a second line of the title, written as the unit symbol only.
            Me._YAxisTitle = Me.YAxisTitle & vbNewLine & aoCurve.MeanValue.NumericInfo.Unit.ToString(LORDATIX.Units.UnitFormat.Symbol)
        End If
        Me._ChangeYAxisTitle = DataSourceType.ToString(aoCurve.DataSource.GetValue()) & " Change (%)"

        ' Capacity equals NumPasses, so the loop below runs once per pass; aoChangePoints must
        ' hold at least NumPasses values because it is read by the same index.
        Dim loStyledPoints As New List(Of StyledChartPoint)(aoCurve.NumPasses)
        For liIdx As Integer = 0 To loStyledPoints.Capacity - 1
            Dim loColor As Windows.Media.Brush
            ' Each mean point is coloured by its change value, red below 5 and green at 5 or more,
            ' e.g. 4.9 is red and 5 is green.
            If aoChangePoints.GetValue(liIdx) < 5 Then
                loColor = System.Windows.Media.Brushes.Red
            Else
                loColor = System.Windows.Media.Brushes.Green
            End If

            loStyledPoints.Add(New StyledChartPoint(aoCurve.PassCount.GetValue(liIdx), aoCurve.MeanValue.GetValue(liIdx), loColor))
        Next
        Me._Points = New ReadOnlyCollection(Of StyledChartPoint)(loStyledPoints)

        ' The fitted curve has its own length, independent of NumPasses, and reads FittedPassCount
        ' and FittedValue in step by index.
        Dim loPoints As New List(Of ChartPoint)(aoCurve.FittedPassCount.Length)
        For liIdx As Integer = 0 To loPoints.Capacity - 1
            loPoints.Add(New ChartPoint(aoCurve.FittedPassCount.GetValue(liIdx), aoCurve.FittedValue.GetValue(liIdx)))
        Next
        Me._FittedPoints = New ReadOnlyCollection(Of ChartPoint)(loPoints)

        loPoints = New List(Of ChartPoint)(aoCurve.NumPasses)
        For liIdx As Integer = 0 To loPoints.Capacity - 1
            loPoints.Add(New ChartPoint(aoCurve.PassCount.GetValue(liIdx), aoChangePoints.GetValue(liIdx)))
        Next
        Me._ChangePoints = New ReadOnlyCollection(Of ChartPoint)(loPoints)

        ' Elapsed minutes are framed by zero points at X 0 and at XAxisMax, e.g. passes 1, 2, 3
        ' with 4, 9, 15 minutes give (0,0), (1,4), (2,9), (3,15), (4,0).
        loPoints = New List(Of ChartPoint)(aoCurve.NumPasses + 1)
        loPoints.Add(New ChartPoint(0, 0))
        For liIdx As Integer = 0 To aoCurve.NumPasses - 1
            loPoints.Add(New ChartPoint(aoCurve.PassCount.GetValue(liIdx), aoCurve.ElapsedMinutes.GetValue(liIdx)))
        Next
        loPoints.Add(New ChartPoint(Me.XAxisMax, 0))
        Me._ElapsedPoints = New ReadOnlyCollection(Of ChartPoint)(loPoints)
    End Sub

#End Region

End Class
