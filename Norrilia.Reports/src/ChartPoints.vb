' Defines immutable point records and a scatter series used as chart data. ChartPoint and
' ChartPointWithTooltip each store their own X and Y and both satisfy IChartPoint.
' StyledChartPoint reuses ChartPoint and adds a brush, while ChartCategoryPoint pairs a text X
' with a numeric Y and implements no interface. ChartScatterSeries groups ChartPoint values under
' a label and a solid brush. Every value is set once in a constructor and exposed only through
' read-only properties.
Imports System.Collections.ObjectModel

Public Class ChartPoint
    Implements IChartPoint

    Private _X As Double
    Private _Y As Double

    Public ReadOnly Property X As Double Implements IChartPoint.X
        Get
            Return _X
        End Get
    End Property

    Public ReadOnly Property Y As Double Implements IChartPoint.Y
        Get
            Return _Y
        End Get
    End Property

    Public Sub New(ByVal afX As Double, ByVal afY As Double)
        _X = afX
        _Y = afY
    End Sub

End Class

Public Class StyledChartPoint
    Inherits ChartPoint

    Private _Color As System.Windows.Media.Brush

    Public ReadOnly Property Color As System.Windows.Media.Brush
        Get
            Return _Color
        End Get
    End Property

    Public Sub New(ByVal afX As Double, ByVal afY As Double, ByVal aoColor As System.Windows.Media.Brush)
        MyBase.New(afX, afY)
        _Color = aoColor
    End Sub

End Class

''' <summary>
''' Implements IChartPoint on its own instead of inheriting ChartPoint, so it cannot go into
''' collections typed as ChartPoint, such as ChartScatterSeries.Data.
''' </summary>
Public Class ChartPointWithTooltip
    Implements IChartPoint

    Private _Tooltip As String
    Private _X As Double
    Private _Y As Double

    Public ReadOnly Property Tooltip As String
        Get
            Return _Tooltip
        End Get
    End Property

    Public ReadOnly Property X As Double Implements IChartPoint.X
        Get
            Return _X
        End Get
    End Property

    Public ReadOnly Property Y As Double Implements IChartPoint.Y
        Get
            Return _Y
        End Get
    End Property

    Public Sub New(ByVal afX As Double, ByVal afY As Double, ByVal asTooltip As String)
        _X = afX
        _Y = afY
        _Tooltip = asTooltip
    End Sub

End Class

''' <summary>
''' X is a String here, so this type does not implement IChartPoint and cannot mix with the numeric
''' point types.
''' </summary>
Public Class ChartCategoryPoint

    Private _X As String
    Private _Y As Double

    Public ReadOnly Property X As String
        Get
            Return _X
        End Get
    End Property

    Public ReadOnly Property Y As Double
        Get
            Return _Y
        End Get
    End Property

    Public Sub New(ByVal aX As String, ByVal aY As Double)
        _X = aX
        _Y = aY
    End Sub

End Class

Public NotInheritable Class ChartScatterSeries

    Private _Label As String = ""
    Private _Brush As System.Windows.Media.SolidColorBrush
    Private _Data As ReadOnlyCollection(Of ChartPoint)

    Public ReadOnly Property Label As String
        Get
            Return _Label
        End Get
    End Property

    Public ReadOnly Property Brush As System.Windows.Media.SolidColorBrush
        Get
            Return _Brush
        End Get
    End Property

    Public ReadOnly Property Data As ReadOnlyCollection(Of ChartPoint)
        Get
            Return _Data
        End Get
    End Property

    Public Sub New(ByVal aLabel As String, ByVal aColor As System.Windows.Media.Color, ByVal aData As IList(Of ChartPoint))
        _Label = aLabel
        ' The brush is built from the colour here, so callers pass a Color and read back a
        ' SolidColorBrush.
        _Brush = New System.Windows.Media.SolidColorBrush(aColor)
        ' ReadOnlyCollection wraps aData without copying it, so later changes to the caller's list
        ' show through Data, and a null list throws ArgumentNullException.
        _Data = New ReadOnlyCollection(Of ChartPoint)(aData)
    End Sub

End Class
