Imports Telerik.Windows.Controls.Map
Imports Telerik.Windows

''' <summary>
''' Class for drawing Paver Stops that are displayed as push pins by default.
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class PaverStopClusterGenerator
    Inherits DefaultClusterGenerator


    ''' <summary>
    ''' Halves the clustering distance at every zoom level, so paver stop pins must be twice as
    ''' close as the default before they merge.
    ''' </summary>
    Public Sub New()
        For i As Integer = 0 To CloseDistance.Length - 1
            CloseDistance(i) = CloseDistance(i) * 0.5
        Next
    End Sub

    ''' <summary>
    ''' Determines whether a coordinate for a cluster and a map item lies inside the region of the cluster
    ''' </summary>
    ''' <param name="cluster">The cluster.</param>
    ''' <param name="info">The information of the map item.</param>
    ''' <param name="zoomLevel">The zoom level.</param>
    ''' <returns>True if the coordinate of the map item is inside the cluster region, false otherwise.</returns>
    Public Overrides Function IsItemInClusterRegion(ByVal cluster As ClusterData, ByVal info As MapObjectInfo,
                                                    ByVal zoomLevel As Integer) As Boolean
        ' Only PaverStopVM items are ever clustered. The zoomLevel > 0 guard keeps the
        ' CloseDistance index (zoomLevel - 1) from going negative.
        Dim result As Boolean = False
        If zoomLevel > 0 AndAlso TypeOf info.Item Is PaverStopVM Then
            Dim itemLocation As Location = Layer.GetLocationFromInfo(info)
            Dim longDiff As Double = Math.Abs(cluster.Location.Longitude - itemLocation.Longitude)
            Dim latDiff As Double = Math.Abs(cluster.Location.Latitude - itemLocation.Latitude)
            ' Each axis is tested separately in degrees, so the cluster region is a square rather
            ' than a circle.
            result = longDiff < CloseDistance(zoomLevel - 1) AndAlso latDiff < CloseDistance(zoomLevel - 1)
        End If

        Return result
    End Function
End Class

''' <summary>
''' Used for drawing polygons on the map.
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class PolygonVM
    Inherits ExtendedDataProvider

    Public Property Center As Location

    Public ReadOnly Property ID As String = ""
    Public ReadOnly Property Points As LocationCollection

    Public Property ShapeFill As MapShapeFill
        Get
            Return mShapeFill
        End Get
        Set
            If (mShapeFill IsNot Value) Then
                mShapeFill = Value
                OnPropertyChanged("ShapeFill")
            End If
        End Set
    End Property
    Private mShapeFill As MapShapeFill

    ''' <summary>
    ''' ID stays "" when this overload is used.
    ''' </summary>
    Public Sub New(aoPoints As LocationCollection)
        Points = aoPoints
    End Sub

    Public Sub New(aoPoints As LocationCollection, aiID As String)
        ID = aiID
        Points = aoPoints
    End Sub

    ''' <summary>
    ''' Arranges the shape only once it belongs to a layer that has a map control.
    ''' </summary>
    Protected Overrides Sub Arrange()
        If Layer IsNot Nothing AndAlso Layer.MapControl IsNot Nothing Then
            Layer.ArrangeItem(Me)
        End If
    End Sub

End Class

''' <summary>
''' Used for drawing polylines on the map.
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class PolylineVM
    Inherits ExtendedDataProvider

    Public Property Center As Location

    Public ReadOnly Property Points As LocationCollection

    Public Property ShapeFill As MapShapeFill
        Get
            Return mShapeFill
        End Get
        Set
            If (mShapeFill IsNot Value) Then
                mShapeFill = Value
                OnPropertyChanged("ShapeFill")
            End If
        End Set
    End Property
    Private mShapeFill As MapShapeFill

    Public Sub New(aoPoints As LocationCollection)
        Points = aoPoints
    End Sub

    ''' <summary>
    ''' Arranges the shape only once it belongs to a layer that has a map control.
    ''' </summary>
    Protected Overrides Sub Arrange()
        If Layer IsNot Nothing AndAlso Layer.MapControl IsNot Nothing Then
            Layer.ArrangeItem(Me)
        End If
    End Sub
End Class
