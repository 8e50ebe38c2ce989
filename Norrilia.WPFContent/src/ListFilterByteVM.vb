' Presents a byte-valued filter as a list of checkable items and keeps the filter model's selected
' values in step with the checks. The constructor builds a fixed three-item list for compaction
' mode and roller direction, or an empty list that Refresh fills with sensor numbers when the
' variable is the sensor ID. Refresh then checks the items the model already selects. Only after
' that first Refresh is the item handler attached, so each later check or uncheck rewrites the
' model's selection from the ItemValues set, until Clear detaches the handler.
Imports System.ComponentModel
Imports System.Windows
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports Norrilia.Readers

''' <summary>
''' ViewModel for the filter for byte values.
''' </summary>
Public NotInheritable Class ListFilterByteVM

  Inherits FilterItemVM


#Region "Fields"

  ''' <summary>
  ''' Values of the currently checked items; its whole contents are sent to the model on each check
  ''' change, so it has to mirror the checks.
  ''' </summary>
  Private ReadOnly _ItemValues As New HashSet(Of Byte)
  Private _CurrentMachine As MachineProject
  Private ReadOnly _FilterModel As FilterParameterByte
  Private ReadOnly _Items As ObservableItemCollection(Of CheckedListItem(Of Byte))

  Private mSelectAll As Boolean

  Private mListVisibility As Visibility = Visibility.Visible

#End Region


#Region "Properties"

  Private ReadOnly Property ItemValues As HashSet(Of Byte)
    Get
      Return _ItemValues
    End Get
  End Property


  Private Property CurrentMachine As MachineProject
    Get
      Return _CurrentMachine
    End Get
    Set(value As MachineProject)
      _CurrentMachine = value
    End Set
  End Property


  Private ReadOnly Property FilterModel As FilterParameterByte
    Get
      Return _FilterModel
    End Get
  End Property


  Public ReadOnly Property Items As ObservableItemCollection(Of CheckedListItem(Of Byte))
    Get
      Return _Items
    End Get
  End Property


  Public Property SelectAll As Boolean
    Get
      Return mSelectAll
    End Get
    Set(value As Boolean)
      ' Writes through to the model's SelectAll only when [Set] returns True, so assigning an
      ' unchanged value leaves the model alone.
      If [Set](mSelectAll, value) Then
        FilterModel.SelectAll.SetValue(value)
      End If
    End Set
  End Property


  Public Property ListVisibility As Visibility
    Get
      Return mListVisibility
    End Get
    Set(value As Visibility)
      [Set](mListVisibility, value)
    End Set
  End Property

#End Region


#Region " Event handler"

  Private Sub ItemsPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
    ' Only changes to Checked matter; any other item property change is ignored.
    If e.PropertyName = NameOf(CheckedListItem(Of Byte).Checked) Then
      Dim li = DirectCast(sender, CheckedListItem(Of Byte))
      If li.Checked Then
        ItemValues.Add(li.Value)
      Else
        ItemValues.Remove(li.Value)
      End If

      ' The whole set replaces the model's selection rather than adding one value, e.g. checking 1
      ' and 3 and then unchecking 1 leaves the model with just 3.
      FilterModel.SelectedValues.SetValues(ItemValues.ToArray())
    End If
  End Sub


#End Region

#Region "Constructor"

  Public Sub New(aoFilter As Object, aoMachineProject As MachineProject)
    _FilterModel = CType(aoFilter, FilterParameterByte)
    Me.CurrentMachine = aoMachineProject
    SelectAll = FilterModel.SelectAll.GetValue()

    ' Compaction mode and roller direction have fixed choices that need no machine; each item
    ' shows the text CompactionMode or RollerDirection gives for its byte code.
    If FilterModel.Variable.GetValue() = eFilterVariable.CompactionMode Then
      _Items = New ObservableItemCollection(Of CheckedListItem(Of Byte))()
      AddListItem(CompactionMode.ToString(CByte(eCompactionMode.Oscillation)), CByte(eCompactionMode.Oscillation))
      AddListItem(CompactionMode.ToString(CByte(eCompactionMode.Static)), CByte(eCompactionMode.Static))
      AddListItem(CompactionMode.ToString(CByte(eCompactionMode.Vibratory)), CByte(eCompactionMode.Vibratory))

    ElseIf FilterModel.Variable.GetValue() = eFilterVariable.RollerDirection Then
      _Items = New ObservableItemCollection(Of CheckedListItem(Of Byte))()
      AddListItem(RollerDirection.ToString(CByte(eRollerDirection.Forward)), CByte(eRollerDirection.Forward))
      AddListItem(RollerDirection.ToString(CByte(eRollerDirection.Reverse)), CByte(eRollerDirection.Reverse))
      AddListItem(RollerDirection.ToString(CByte(eRollerDirection.Neutral)), CByte(eRollerDirection.Neutral))

    Else
      ' Any other variable needs a machine; without one Items stays Nothing, so Refresh, the
      ' handler hookup and Clear all skip it and the list is collapsed.
      If CurrentMachine Is Nothing Then
        ListVisibility = Visibility.Collapsed
      Else
        _Items = New ObservableItemCollection(Of CheckedListItem(Of Byte))()
      End If
    End If

    ' Refresh runs before the handler is attached, so checking the preselected items here does not
    ' write back to the model.
    If Not Items Is Nothing Then
      Me.Refresh()
      AddHandler Items.ItemPropertyChanged, AddressOf ItemsPropertyChangedHandler
    End If
  End Sub

#End Region


#Region " Methods"

  Public Overrides Sub Clear()
    If Not Items Is Nothing Then
      ' Uses the same AddressOf target, so the handler added in the constructor is removed; Items
      ' and its checks are kept.
      RemoveHandler Items.ItemPropertyChanged, AddressOf ItemsPropertyChangedHandler
    End If
    CurrentMachine = Nothing
  End Sub


  Public Overrides Sub Refresh()
    If Not Items Is Nothing Then

      ' Only the sensor ID variable adds items here; the fixed lists were filled in the
      ' constructor and other variables get none.
      Select Case FilterModel.Variable.GetValue()
        Case eFilterVariable.SensorID
          ' Convert.ToByte throws if MaxSensorCount lies outside 0 to 255; a count of 0 adds no
          ' items, and a count of 4 adds items 1 to 4, shown in the current culture.
          Dim lc = Convert.ToByte(CurrentMachine.MaxSensorCount)
          For b = CByte(1) To lc
            AddListItem(b.ToString(Globalization.CultureInfo.CurrentCulture), b)
          Next

      End Select


      ' Setting the selected Values
      For Each value In FilterModel.SelectedValues
        Dim v = value
        ' AddListItem keeps values unique, so at most one item matches; selected values with no
        ' matching item are skipped and never enter ItemValues.
        Dim li = Items.SingleOrDefault(Function(item) item.Value = v)
        If Not li Is Nothing Then
          ' On a later Refresh the handler is attached, so this also fires it and pushes the
          ' selection, making the Add below a no-op; items outside the selection are never
          ' unchecked here.
          li.Checked = True
          ItemValues.Add(v)
        End If
      Next
    End If
  End Sub


  Private Sub AddListItem(asText As String, aiValue As Byte)
    ' Skips a value already present, so repeated Refresh calls add no duplicates and the first
    ' text given for a value stays.
    If Not Items.Any(Function(item) item.Value = aiValue) Then
      Dim li As CheckedListItem(Of Byte) = New CheckedListItem(Of Byte)(asText, aiValue)
      Items.Add(li)
    End If
  End Sub

#End Region

End Class
