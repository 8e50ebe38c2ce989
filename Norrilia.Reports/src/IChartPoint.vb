''' <summary>
''' Defines read-only X and Y Double coordinates that implementing types must expose.
''' </summary>
Public Interface IChartPoint
    ReadOnly Property X As Double
    ReadOnly Property Y As Double
End Interface
