''' <summary>
''' Holds one group's results: counts and percentages per category, sublot figures, and price
''' adjustments. Callers set the inputs, then call CalculateAdjustments to derive the per-length,
''' maximum and percent-of-maximum values.
''' </summary>
Friend Class FilterGroupSpecStats
    Public Property Name As String

    Public ReadOnly Property CategoryCounts As List(Of Integer)

    Public ReadOnly Property CategoryPercents As List(Of Single)

    Public Property SublotCount As Integer

    Public Property SublotLength As Single

    Public Property PricingLaneLength As Single

    Public Property PriceAdjustmentPerLength As Double

    Public Property PriceAdjustment As Double

    Public Property MaxPriceAdjustmentPossible As Double

    Public Property PercentOfMaxAdjustment As Double

    ''' <summary>
    ''' Both lists start with aCategoryCount zeros, so callers can set any category by index.
    ''' </summary>
    Public Sub New(aCategoryCount As Integer)

        _CategoryCounts = New List(Of Integer)(aCategoryCount)
        _CategoryPercents = New List(Of Single)(aCategoryCount)

        For i As Integer = 1 To aCategoryCount
            CategoryCounts.Add(0)
            CategoryPercents.Add(0)
        Next

    End Sub

    ''' <summary>
    ''' A zero lane length zeroes all three outputs. Example: adjustment 300, lane length 150,
    ''' maxSublotAdjustment 500, 3 sublots gives 2 per length, a maximum of 1500 and 20 percent. A
    ''' negative adjustment is clamped to 0 percent.
    ''' </summary>
    Friend Sub CalculateAdjustments(maxSublotAdjustment As Double)

        If Me.PricingLaneLength = 0 Then
            _PriceAdjustmentPerLength = 0
            _MaxPriceAdjustmentPossible = 0
            _PercentOfMaxAdjustment = 0
        Else
            _PriceAdjustmentPerLength = Me.PriceAdjustment / Me.PricingLaneLength
            _MaxPriceAdjustmentPossible = maxSublotAdjustment * Me.SublotCount
            If Me.MaxPriceAdjustmentPossible = 0 Then
                _PercentOfMaxAdjustment = 0
            Else
                _PercentOfMaxAdjustment = Math.Max(0, 100 * (Me.PriceAdjustment / Me.MaxPriceAdjustmentPossible))
            End If
        End If

    End Sub
End Class
