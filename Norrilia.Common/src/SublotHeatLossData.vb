'Container class to store heat loss data from the reader
Friend Class SublotHeatLossData

  Public ReadOnly Locations As List(Of CircleFilter)
  Public ReadOnly Data As List(Of HeatLossCurveData)

  ''' <summary>
  ''' Both lists start empty with the same preallocated capacity. ReadOnly fixes the list instances,
  ''' not their contents.
  ''' </summary>
  Public Sub New(capacity As Int32)
    Me.Locations = New List(Of CircleFilter)(capacity)
    Me.Data = New List(Of HeatLossCurveData)(capacity)
  End Sub

End Class
