''' <summary>
''' Groups the paver stop results for a thermal profile with a settable spatial reference and a
''' read-only integer index array. The stop list starts empty in the constructor, and callers add to
''' it through the returned IList. SetUnitSystem passes the same unit information to every stop in
''' turn, which moves each stop's Distance to the location unit.
''' </summary>
Public NotInheritable Class ThermalProfileResults
  Private _PaverStops As IList(Of PaverStopResult)
  Private _SpatialReference As LORDATIX.GeoFramework.SpatialReferenceSystem
  Private _Index As New LORDATIX.Properties.ReadOnlyArrayProperty(Of Int32)()

#Region "Public Properties"
  Public ReadOnly Property PaverStops As IList(Of PaverStopResult)
    Get
      Return _PaverStops
    End Get
  End Property

  Public Property SpatialReference As LORDATIX.GeoFramework.SpatialReferenceSystem
    Get
      Return _SpatialReference
    End Get
    Set(value As LORDATIX.GeoFramework.SpatialReferenceSystem)
      _SpatialReference = value
    End Set
  End Property

  Public ReadOnly Property Index As LORDATIX.Properties.ReadOnlyArrayProperty(Of Int32)
    Get
      Return _Index
    End Get
  End Property
#End Region

#Region "Constructors"
  Friend Sub New()
    _PaverStops = New List(Of PaverStopResult)()
  End Sub
#End Region

#Region "Friend Methods"
  Friend Sub SetUnitSystem(aoUnits As UnitInformation)
    For Each latestTemp In Me.PaverStops
      latestTemp.SetUnitSystem(aoUnits)
    Next
  End Sub
#End Region

End Class
