' View model for a single spot-test chart that holds the raw points, a series averaged per X
' value, the Y axis title and its number format. Update replaces both point series and the title
' together. UpdateYAxisFormat picks decimal places from the axis step on its own. Every setter is
' private and goes through the base Set with the property name, so outside code changes state only
' through these two methods. SublotDrs is a separate read-only snapshot built from one sublot's
' differential results and a spec lookup.
Imports LORDATIX
Imports System.Collections.ObjectModel

Public NotInheritable Class SpotTestChartVM
    Inherits ObservableObject


#Region "Fields"

    Private mYAxisTitle As String = String.Empty
    ''' <summary>
    ''' Shows whole numbers until UpdateYAxisFormat is called.
    ''' </summary>
    Private mYAxisFormat As String = "n0"

    Private mPoints As ReadOnlyCollection(Of IChartPoint)
    Private mFittedPoints As ReadOnlyCollection(Of ChartPoint)

#End Region

#Region "Properties"

    Public Property YAxisTitle As String
        Get
            Return mYAxisTitle
        End Get
        Private Set(value As String)
            MyBase.Set(Of String)(mYAxisTitle, value, "YAxisTitle")
        End Set
    End Property

    Public Property YAxisFormat As String
        Get
            Return mYAxisFormat
        End Get
        Private Set(value As String)
            MyBase.Set(Of String)(mYAxisFormat, value, "YAxisFormat")
        End Set
    End Property

    Public Property Points As ReadOnlyCollection(Of IChartPoint)
        Get
            Return mPoints
        End Get
        Private Set(value As ReadOnlyCollection(Of IChartPoint))
            MyBase.Set(Of ReadOnlyCollection(Of IChartPoint))(mPoints, value, "Points")
        End Set
    End Property

    Public Property FittedPoints As ReadOnlyCollection(Of ChartPoint)
        Get
            Return mFittedPoints
        End Get
        Private Set(value As ReadOnlyCollection(Of ChartPoint))
            MyBase.Set(Of ReadOnlyCollection(Of ChartPoint))(mFittedPoints, value, "FittedPoints")
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Null or empty input leaves both series empty rather than Nothing. For each integer X from 1
    ''' to 20 in ascending order, the Y values of points with exactly that X are averaged. For
    ''' example, (1,2), (1,4) and (3,5) give fitted points (1,3) and (3,5). Points with X outside 1
    ''' to 20 appear in Points but not in FittedPoints.
    ''' </summary>
    Public Sub Update(aTestName As String, aoChartPoints As IList(Of IChartPoint))
        Dim loFittedPointCollection As List(Of ChartPoint)
        If (aoChartPoints Is Nothing) OrElse (aoChartPoints.Count = 0) Then
            Points = New ReadOnlyCollection(Of IChartPoint)(New List(Of IChartPoint)(0))
            loFittedPointCollection = New List(Of ChartPoint)(0)
        Else
            ' ReadOnlyCollection wraps the caller's list without copying it, so later edits to
            ' that list show through Points.
            Points = New ReadOnlyCollection(Of IChartPoint)(aoChartPoints)

            ' The capacity follows the input count, but at most 20 fitted points can be added.
            loFittedPointCollection = New List(Of ChartPoint)(aoChartPoints.Count)
            For liX As Integer = 1 To 20
                Dim loFVs As New List(Of Double)
                For Each loPoint As IChartPoint In aoChartPoints
                    If loPoint.X = liX Then
                        loFVs.Add(loPoint.Y)
                    End If
                Next
                If loFVs.Count > 0 Then
                    loFittedPointCollection.Add(New ChartPoint(liX, loFVs.Average))
                    loFVs.Clear()
                End If
            Next
        End If
        FittedPoints = New ReadOnlyCollection(Of ChartPoint)(loFittedPointCollection)

        YAxisTitle = aTestName
    End Sub

    ''' <summary>
    ''' The first matching case wins, so the smaller thresholds must come first. For example, a step
    ''' of 0.05 misses the first three cases and matches below 0.1, giving "n2". Zero or negative
    ''' steps get "n5", and steps of 1 or more get "n0".
    ''' </summary>
    Public Sub UpdateYAxisFormat(afMajorStep As Double)
        Select Case afMajorStep
            Case Is < 0.0001 : YAxisFormat = "n5"
            Case Is < 0.001 : YAxisFormat = "n4"
            Case Is < 0.01 : YAxisFormat = "n3"
            Case Is < 0.1 : YAxisFormat = "n2"
            Case Is < 1.0 : YAxisFormat = "n1"
            Case Else : YAxisFormat = "n0"
        End Select
    End Sub

#End Region

End Class

Public NotInheritable Class SublotDrs
    Public ReadOnly Property FilterGroupName As String = ""
    Public ReadOnly Property OperationFilterName As String = ""
    Public ReadOnly Property StartDistance As Single
    Public ReadOnly Property SublotLength As Single
    Public ReadOnly Property Drs As Single
    Public ReadOnly Property DrsCategory As String = ""
    Public ReadOnly Property PriceAdjustment As Double

    Public Sub New(asGroupName As String, asOperationName As String, aoSublot As Common.DifferentialResults, aoSpec As Common.SpecThresholdCollection)
        _FilterGroupName = asGroupName
        _OperationFilterName = asOperationName
        _StartDistance = aoSublot.StartDistance.GetValue()
        _SublotLength = aoSublot.Length.GetValue()
        _Drs = aoSublot.DifferentialValue.GetValue()
        ' If ItemByKey returns Nothing, the null-conditional skips Name.GetValue and DrsCategory
        ' becomes Nothing, replacing its "" default.
        _DrsCategory = aoSpec.ItemByKey(aoSublot.CategoryKey.GetValue())?.Name.GetValue()
        _PriceAdjustment = aoSublot.PriceAdjustment
    End Sub
End Class
