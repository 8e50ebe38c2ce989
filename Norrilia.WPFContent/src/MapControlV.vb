Imports System.Windows.Input

''' <summary>
''' Map options set from a hosting view's XAML. Zoomable (attached, default True): False makes the
''' element swallow the mouse wheel, so the maps inside it keep their zoom.
''' </summary>
Public NotInheritable Class MapControlV

    Private Sub New()
    End Sub

    Public Shared ReadOnly ZoomableProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("Zoomable", GetType(Boolean), GetType(MapControlV), New PropertyMetadata(True, AddressOf ZoomableChanged))

    Public Shared Function GetZoomable(aoElement As DependencyObject) As Boolean
        Return CBool(aoElement.GetValue(ZoomableProperty))
    End Function

    Public Shared Sub SetZoomable(aoElement As DependencyObject, abValue As Boolean)
        aoElement.SetValue(ZoomableProperty, abValue)
    End Sub

    Private Shared Sub ZoomableChanged(aoElement As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim loElement = TryCast(aoElement, UIElement)
        If loElement Is Nothing Then Return
        RemoveHandler loElement.PreviewMouseWheel, AddressOf SwallowWheel
        If Not CBool(e.NewValue) Then AddHandler loElement.PreviewMouseWheel, AddressOf SwallowWheel
    End Sub

    Private Shared Sub SwallowWheel(sender As Object, e As MouseWheelEventArgs)
        e.Handled = True
    End Sub

End Class

Partial Class MapParentV

    ''' <summary>
    ''' Whether the map offers its context menu (zoom to station) for managing the view; default True.
    ''' </summary>
    Public Property AllowManage As Boolean
        Get
            Return CBool(GetValue(AllowManageProperty))
        End Get
        Set(value As Boolean)
            SetValue(AllowManageProperty, value)
        End Set
    End Property

    Public Shared ReadOnly AllowManageProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(AllowManage), GetType(Boolean), GetType(MapParentV), New PropertyMetadata(True, AddressOf AllowManageChanged))

    Private Shared Sub AllowManageChanged(aoElement As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ContextMenuService.SetIsEnabled(CType(aoElement, MapParentV).LayoutRoot, CBool(e.NewValue))
    End Sub

End Class
