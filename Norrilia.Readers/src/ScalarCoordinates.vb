''' <summary>
''' Pairs one easting and one northing value with the spatial reference system they are expressed
''' in.
''' </summary>
Public NotInheritable Class ScalarCoordinates
    Public Property SpatialReference As LORDATIX.GeoFramework.SpatialReferenceSystem
    Public ReadOnly Property Easting As LORDATIX.Properties.TGDouble
    Public ReadOnly Property Northing As LORDATIX.Properties.TGDouble
End Class
