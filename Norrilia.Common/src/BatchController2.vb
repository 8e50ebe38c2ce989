' Collects property-change notifications and reports them through one PropertiesChanged event that
' carries a read-only list of names. Outside a batch, each OnPropertyChanged call raises the event
' at once with a single name. Between BeginUpdate and EndUpdate, names are gathered in a set, so
' duplicates collapse, and EndUpdate raises one event for all of them. If the batch was started
' with notification off, EndUpdate raises nothing.
Imports System.Collections.ObjectModel

Public MustInherit Class BatchController2
  Implements INotifyPropertiesChanged

  Public Event PropertiesChanged As INotifyPropertiesChanged.PropertiesChangedEventHandler Implements INotifyPropertiesChanged.PropertiesChanged

#Region " Private Members "

  Private _IsUpdating As Boolean
  Private _CanNotify As Boolean = True
  Private _ChangedPropertyNames As HashSet(Of String) = New HashSet(Of String)

#End Region 'Private Members

#Region " Private Properties "

  Private Property IsUpdating() As Boolean
    Get
      Return Me._IsUpdating
    End Get
    Set(value As Boolean)
      Me._IsUpdating = value
    End Set
  End Property

  Private Property CanNotify() As Boolean
    Get
      Return Me._CanNotify
    End Get
    Set(value As Boolean)
      Me._CanNotify = value
    End Set
  End Property

  Private ReadOnly Property ChangedPropertyNames() As HashSet(Of String)
    Get
      Return Me._ChangedPropertyNames
    End Get
  End Property

#End Region 'Private Properties

  ''' <summary>
  ''' Batches do not nest. A second call while a batch is open is ignored, flag included, and the
  ''' first EndUpdate closes the batch.
  ''' </summary>
  Public Sub BeginUpdate(abNotify As Boolean)
    If Me.IsUpdating Then Return
    Me.IsUpdating = True
    Me.CanNotify = abNotify
    Me.ChangedPropertyNames.Clear()
  End Sub

  Public Sub EndUpdate()
    If Not Me.IsUpdating Then Return
    Me.CanNotify = True
    Me.IsUpdating = False
    If ChangedPropertyNames.Count > 0 Then Me.OnPropertiesChanged()
  End Sub

  Private Sub OnPropertiesChanged()
    ' The set is copied into a new list, so the names an event carries stay fixed when the set is
    ' cleared later.
    If Me.CanNotify AndAlso (ChangedPropertyNames.Count > 0) Then RaiseEvent PropertiesChanged(Me, New PropertiesChangedEventArgs(New List(Of String)(ChangedPropertyNames)))
  End Sub

  ''' <summary>
  ''' Example: BeginUpdate(True), then changes to A, B and A, then EndUpdate raises one event
  ''' listing A and B. After BeginUpdate(False), names are dropped here and EndUpdate raises
  ''' nothing.
  ''' </summary>
  Protected Sub OnPropertyChanged(asPropertyName As String)
    If Me.IsUpdating Then
      If Me.CanNotify Then Me.ChangedPropertyNames.Add(asPropertyName)
    Else
      Me.ChangedPropertyNames.Clear()
      Me.ChangedPropertyNames.Add(asPropertyName)
      Me.OnPropertiesChanged()
    End If
  End Sub

End Class

Public Class PropertiesChangedEventArgs
  Inherits EventArgs

  Private _PropertyNames As ReadOnlyCollection(Of String)

  Public ReadOnly Property PropertyNames() As ReadOnlyCollection(Of String)
    Get
      Return _PropertyNames
    End Get
  End Property

  Public Sub New(aoNames As IList(Of String))
    MyBase.New()
    _PropertyNames = New ReadOnlyCollection(Of String)(aoNames)
  End Sub

End Class
