Imports Telerik.Windows.Controls.Map

''' <summary>
''' The provider of a map's project-data tile layer: it shows the one tile source set in MapSource,
''' in Mercator for a known coordinate system and in EPSG:900913 otherwise (as ProviderBuilder does for
''' the base map).
''' </summary>
Public NotInheritable Class CustomTiledProvider
    Inherits TiledProvider

    Private ReadOnly mbIsKnownSRS As Boolean
    Private moMapSource As TiledMapSource

    Public Sub New(abIsKnownSRS As Boolean)
        mbIsKnownSRS = abIsKnownSRS
    End Sub

    Public Overrides ReadOnly Property SpatialReference As ISpatialReference
        Get
            If mbIsKnownSRS Then Return New MercatorProjection()
            Return New EPSG900913Projection()
        End Get
    End Property

    ''' <summary>The tile source shown; Nothing shows no data.</summary>
    Friend Property MapSource As TiledMapSource
        Get
            Return moMapSource
        End Get
        Set(value As TiledMapSource)
            MapSources.Clear()
            moMapSource = value
            If value IsNot Nothing Then MapSources.Add(value.UniqueId, value)
        End Set
    End Property

End Class
