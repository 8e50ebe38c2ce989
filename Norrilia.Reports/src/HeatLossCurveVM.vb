' Turns a heat loss curve into chart data. The fitted and the actual temperature-over-elapsed-time
' series each become a read-only point list, and the axis limits are set to cover both series. The
' Y axis title is the mat temperature label followed by the unit of the actual temperatures. For a
' Nothing curve, or for an empty series, the matching properties keep their defaults: Nothing
' lists, zero limits and an empty title.
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Readers

Public NotInheritable Class HeatLossCurveVM
    Inherits ContentVM

    Public ReadOnly Property XAxisMax As Double
    Public ReadOnly Property YAxisMin As Double
    Public ReadOnly Property YAxisMax As Double
    Public ReadOnly Property YAxisTitle As String = String.Empty
    Public ReadOnly Property FittedPoints As System.Collections.ObjectModel.ReadOnlyCollection(Of ChartPoint)
    Public ReadOnly Property ActualPoints As System.Collections.ObjectModel.ReadOnlyCollection(Of ChartPoint)

    Public Sub New(ByVal aoCurve As HeatLossCurve)
        MyBase.New()
        If aoCurve Is Nothing = False Then
            _YAxisTitle = DataSourceType.ToString(eDataSource.MatTemperature) & aoCurve.ActualTemperature.Unit.ToString(UnitFormat.Short)
            Dim laTemperatures() As Single
            Dim laElapsedTimes() As Single
            Dim loPoints As List(Of ChartPoint)
            ' Points pair elapsed time i with temperature i, so each temperature array must be at
            ' least as long as its elapsed-time array.
            If aoCurve.FittedElapsedTime.Length > 0 Then
                laTemperatures = aoCurve.FittedTemperature.GetValues
                laElapsedTimes = aoCurve.FittedElapsedTime.GetValues
                loPoints = New List(Of ChartPoint)(laElapsedTimes.Length)
                For i As Integer = 0 To laElapsedTimes.Length - 1
                    loPoints.Add(New ChartPoint(laElapsedTimes(i), laTemperatures(i)))
                Next
                _FittedPoints = New System.Collections.ObjectModel.ReadOnlyCollection(Of ChartPoint)(loPoints)
                _XAxisMax = laElapsedTimes.Max
                _YAxisMin = laTemperatures.Min
                _YAxisMax = laTemperatures.Max
            End If
            If aoCurve.ActualElapsedTime.Length > 0 Then
                laTemperatures = aoCurve.ActualTemperature.GetValues
                laElapsedTimes = aoCurve.ActualElapsedTime.GetValues
                loPoints = New List(Of ChartPoint)(laElapsedTimes.Length)
                For i As Integer = 0 To laElapsedTimes.Length - 1
                    loPoints.Add(New ChartPoint(laElapsedTimes(i), laTemperatures(i)))
                Next
                _ActualPoints = New System.Collections.ObjectModel.ReadOnlyCollection(Of ChartPoint)(loPoints)
                _XAxisMax = Math.Max(XAxisMax, laElapsedTimes.Max)
                ' The actual series widens the ranges found for the fitted one. With no fitted
                ' points the minimum is taken directly, because comparing with the default of 0
                ' would pin it at 0: actual temperatures from 120 to 150 give a Y range of 120 to
                ' 150, not 0 to 150.
                If _FittedPoints Is Nothing Then
                    _YAxisMin = laTemperatures.Min
                Else
                    _YAxisMin = Math.Min(YAxisMin, laTemperatures.Min)
                End If
                _YAxisMax = Math.Max(YAxisMax, laTemperatures.Max)
            End If
        End If
    End Sub
End Class
