''' <summary>
''' Groups arrays of easting and northing values with the spatial reference system they are
''' expressed in.
''' </summary>
Public NotInheritable Class ArrayCoordinates
    Public Property SpatialReference As LORDATIX.GeoFramework.SpatialReferenceSystem
    Public ReadOnly Property Easting As LORDATIX.Properties.TGDoubleArray
    Public ReadOnly Property Northing As LORDATIX.Properties.TGDoubleArray
End Class
