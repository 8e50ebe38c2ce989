''' <summary>
''' Represents an object that exposes a PropertiesChanged event.
''' </summary>
''' <remarks>
''' This interface is similar to <see cref="System.ComponentModel.INotifyPropertyChanged"/>,
''' but it may fire events for any number of properties at a time. This can be handled
''' efficiently by a recipient, by first suppressing additional events until it receives
''' a NotifyPropertyChanges event.
''' </remarks>
Public Interface INotifyPropertiesChanged
  ''' <summary>
  ''' A single raise can cover several properties, so handlers should not assume one property per
  ''' event.
  ''' </summary>
  Event PropertiesChanged(aoSender As Object, aoArgs As PropertiesChangedEventArgs)
End Interface
