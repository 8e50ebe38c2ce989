''' <summary>
''' Parallel per-point arrays; Length is set separately from the arrays.
''' </summary>
Public NotInheritable Class TileMap

  Public Property X As Single()
  Public Property Y As Single()
  Public Property Heading As Single()
  Public Property Color As Drawing.Color()
  Public Property Length As Integer
End Class
