' Picks the data template that draws each object placed on a map layer, and defines two small
' holders for a bitmap shown at a map location. The selector's template properties are assigned
' from outside, and SelectTemplate matches the item's exact runtime type against a fixed list of
' view models. Spot test items are further split by their shape.
Imports Telerik.Windows.Controls.Map
Imports System.Windows
Imports System.Windows.Controls
Imports Norrilia.Common

Public NotInheritable Class MapImage
  Public Property Image As System.Windows.Media.Imaging.BitmapImage
  Public Property Location As Telerik.Windows.Controls.Map.Location
  ''' <summary>
  ''' By default the image is centered horizontally and aligned to the top.
  ''' </summary>
  Public Property HorizontalAlignment As System.Windows.HorizontalAlignment = Windows.HorizontalAlignment.Center
  Public Property VerticalAlignment As System.Windows.VerticalAlignment = Windows.VerticalAlignment.Top

End Class

Public NotInheritable Class MapImageVM
  Public Property Image As System.Windows.Media.Imaging.BitmapImage
  Public Property Location As Telerik.Windows.Controls.Map.Location
  ''' <summary>
  ''' Here placement is given as a Thickness offset instead of alignment values.
  ''' </summary>
  Public Property Offset As System.Windows.Thickness

End Class

''' <summary>
''' Определяет шаблон элемента слоя векторных объектов.
''' </summary>
Public NotInheritable Class VisualizationLayerTemplateSelector
  Inherits DataTemplateSelector

#Region "State"

  Public Property PaverStopTemplate As DataTemplate

  Public Property MapImageTemplate As DataTemplate
  ''' <summary>
  ''' Полигон.
  ''' </summary>
  Public Property PolygonTemplate As DataTemplate

  ''' <summary>
  ''' Полилиния.
  ''' </summary>
  Public Property PolylineTemplate As DataTemplate

  ''' <summary>
  ''' Контрольная точка (круг).
  ''' </summary>
  Public Property SpotTestCircleTemplate As DataTemplate

  ''' <summary>
  ''' Контрольная точка (квадрат).
  ''' </summary>
  Public Property SpotTestSquareTemplate As DataTemplate

  ''' <summary>
  ''' Станция.
  ''' </summary>
  Public Property MapPointTemplate As DataTemplate

  ''' <summary>
  ''' Маркер региона.
  ''' </summary>
  Public Property RegionMarkerTemplate As DataTemplate

  Public Property StationTemplate As DataTemplate

#End Region ' State

#Region "Methods"

  ''' <summary>
  ''' Возвращает шаблон векторного объекта.
  ''' </summary>
  ''' <param name="item">Выводимый объект.</param>
  ''' <param name="container">Отображаемый визуальный элемент.</param>
  ''' <returns>Шаблон данных.</returns>
  Public Overrides Function SelectTemplate(ByVal item As Object, ByVal container As DependencyObject) As DataTemplate

    ' With a null item or a container that is not a FrameworkElement, no type check is made and
    ' the method falls through to Nothing.
    If TypeOf container Is FrameworkElement AndAlso item IsNot Nothing Then
      Dim lo = item.GetType()

      ' Types are compared with Is on Type objects, so only the exact class matches; a class
      ' derived from any listed type gets no template.
      If lo Is GetType(PaverStopVM) Then
        Return PaverStopTemplate
      ElseIf lo Is GetType(MapImage) Then
        Return MapImageTemplate
      ElseIf lo Is GetType(PolygonVM) Then
        Return PolygonTemplate
      ElseIf lo Is GetType(PolylineVM) Then
        Return PolylineTemplate
      ElseIf lo Is GetType(SpotTestMapVM) Then
        ' The cast cannot fail, since the exact type was just checked.
        Dim loSpotTest = CType(item, SpotTestMapVM)

        ' Any shape other than Circle or Square also gets the circle template.
        If loSpotTest.Shape = SpotTestShape.Circle Then
          Return SpotTestCircleTemplate
        ElseIf loSpotTest.Shape = SpotTestShape.Square Then
          Return SpotTestSquareTemplate
        Else
          Return SpotTestCircleTemplate
        End If
      ElseIf lo Is GetType(MapPoint) Then
        ' If the matching template property was never assigned, the returned value is Nothing,
        ' just as for an unlisted type.
        Return MapPointTemplate
      ElseIf lo Is GetType(RegionMarkerVM) Then
        Return RegionMarkerTemplate
      ElseIf lo Is GetType(StationVM) Then
        Return StationTemplate
      End If

    End If

    ' Reached for every type not listed above.
    Return Nothing

  End Function

#End Region ' Methods

End Class
