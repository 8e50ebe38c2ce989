' Presents an integer-valued filter as a list of checkable items and keeps the filter model's
' selected values in step with the checks. The constructor creates the list only when a project or
' machine is given or the variable is number of rollers, then runs Refresh before attaching the
' item handler. Refresh fills items from the project's or machine's lookup tables, or with the
' numbers 1 to 20, and checks those the model already selects. After that, each check change
' rewrites the model's selection from the ItemValues set, until Clear detaches the handler.
Imports System.ComponentModel
Imports System.Windows
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports Norrilia.Readers

''' <summary>
''' ViewModel for the filter for integer values.
''' </summary>
Public NotInheritable Class ListFilterInt32VM

  Inherits FilterItemVM

#Region "Fields"

  ''' <summary>
  ''' Values of the currently checked items; the whole set is sent to the model on every check
  ''' change.
  ''' </summary>
  Private ReadOnly _ItemValues As HashSet(Of Int32) = New HashSet(Of Integer)
  Private _CurrentProject As Common.Project
  Private _CurrentMachine As MachineProject
  Private ReadOnly _FilterModel As FilterParameterInt32
  Private ReadOnly _Items As ObservableItemCollection(Of CheckedListItem(Of Int32))

  Private mSelectAll As Boolean

  Private mListVisibility As Visibility = Visibility.Visible

#End Region


#Region "Properties"

  Private ReadOnly Property ItemValues As HashSet(Of Int32)
    Get
      Return _ItemValues
    End Get
  End Property


  Private Property CurrentProject As Project
    Set(value As Project)
      _CurrentProject = value
    End Set
    Get
      Return _CurrentProject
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

  Private ReadOnly Property FilterModel As FilterParameterInt32
    Get
      Return _FilterModel
    End Get
  End Property


  Public ReadOnly Property Items As ObservableItemCollection(Of CheckedListItem(Of Int32))
    Get
      Return _Items
    End Get
  End Property


  Public Property SelectAll As Boolean
    Get
      Return mSelectAll
    End Get
    Set(value As Boolean)
      ' Writes through to the model's SelectAll only when [Set] returns True.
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

#Region "Constructors/Destructors"

  Public Sub New(aoFilter As Object, aoProject As Project, aoMachineProject As MachineProject)
    _FilterModel = DirectCast(aoFilter, FilterParameterInt32)
    Me.CurrentProject = aoProject
    Me.CurrentMachine = aoMachineProject
    Me.SelectAll = FilterModel.SelectAll.GetValue()

    ' Number of rollers needs neither project nor machine because its choices are fixed;
    ' otherwise, with neither source, Items stays Nothing and the list is collapsed.
    If CurrentProject IsNot Nothing OrElse CurrentMachine IsNot Nothing OrElse FilterModel.Variable.GetValue() = eFilterVariable.NumberOfRollers Then
      Me.ListVisibility = Visibility.Visible
      _Items = New ObservableItemCollection(Of CheckedListItem(Of Integer))
      ' Refresh precedes AddHandler so checking the preselected items does not write back to the
      ' model.
      Refresh()
      AddHandler Items.ItemPropertyChanged, AddressOf ItemsPropertyChangedHandler
    Else
      ListVisibility = Visibility.Collapsed
    End If

  End Sub

#End Region


#Region " Methods"

  Public Overrides Sub Clear()
    If Items IsNot Nothing Then
      RemoveHandler Items.ItemPropertyChanged, AddressOf ItemsPropertyChangedHandler
    End If

    ' Items and its checks are kept; only the handler and the two sources are dropped, so a later
    ' Refresh adds no lookup-table entries.
    _CurrentMachine = Nothing
    _CurrentProject = Nothing
  End Sub


  Public Overrides Sub Refresh()
    If Not Items Is Nothing Then

      Select Case FilterModel.Variable.GetValue()
        Case eFilterVariable.DataGroupingGroup

          If CurrentProject IsNot Nothing Then
            ' Each lookup entry maps the integer item value (Key) to its display text (Value).
            For Each kvPair In CurrentProject.LookupTables(eLookupTable.DataGroupingGroup)
              AddListItem(kvPair.Value, kvPair.Key)
            Next
          End If

        Case eFilterVariable.DataGroupingTitle
          Dim CurrentService As ImportedFile = Nothing

          If CurrentMachine IsNot Nothing Then
            For Each kvPair In CurrentMachine.LookupTables(eLookupTable.DataGroupingTitle)
              ' Here the entry's Value is a key into the machine's imported files and the item
              ' shows that file's Name; entries with no matching file are left out, and
              ' CurrentService only receives the TryGetValue result.
              If CurrentMachine.ImportedFiles.TryGetValue(kvPair.Value, CurrentService) Then
                AddListItem(CurrentService.Name.GetValue(), kvPair.Key)
              End If
            Next
          End If

        Case eFilterVariable.ContractNumber
          If CurrentMachine IsNot Nothing Then
            For Each kvPair In CurrentMachine.LookupTables(eLookupTable.ContractNumber)
              AddListItem(kvPair.Value, kvPair.Key)
            Next
          End If

        Case eFilterVariable.CustomBlock1
          If CurrentMachine IsNot Nothing Then
            For Each kvPair In CurrentMachine.LookupTables(eLookupTable.CB1)
              AddListItem(kvPair.Value, kvPair.Key)
            Next
          End If

        Case eFilterVariable.CustomBlock2
          If CurrentMachine IsNot Nothing Then
            For Each kvPair In CurrentMachine.LookupTables(eLookupTable.CB2)
              AddListItem(kvPair.Value, kvPair.Key)
            Next
          End If

        Case eFilterVariable.NumberOfRollers
          ' Fixed choices 1 to 20, shown in the current culture.
          For b = 1 To 20
            AddListItem(b.ToString(Globalization.CultureInfo.CurrentCulture), b)
          Next

        ' These variables add no items; a VB Case does not fall through, and variables not listed
        ' get none either.
        Case eFilterVariable.CompactionMode
        Case eFilterVariable.CustomLayerField1
      End Select


      ' Setting the selected Values
      For Each liValue In FilterModel.SelectedValues
        Dim li As Integer = liValue
        ' AddListItem keeps values unique, so at most one item matches; selected values without an
        ' item are skipped and never enter ItemValues.
        Dim liTmp = Items.SingleOrDefault(Function(item) item.Value = li)
        If Not liTmp Is Nothing Then
          ' On a later Refresh the handler is attached, so this also pushes the selection to the
          ' model and the Add below changes nothing; items are never unchecked here.
          liTmp.Checked = True
          ItemValues.Add(li)
        End If
      Next
    End If
  End Sub


  Private Sub AddListItem(asText As String, aiValue As Int32)
    ' The first text given for a value wins; repeated Refresh calls add only values not yet
    ' present.
    If Not Items.Any(Function(item) item.Value = aiValue) Then
      Items.Add(New CheckedListItem(Of Integer)(asText, aiValue))
    End If
  End Sub

#End Region


#Region " Event Handler"

  Private Sub ItemsPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
    ' NameOf yields only the member name, Checked, so the type argument here does not affect the
    ' match.
    If e.PropertyName = NameOf(CheckedListItem(Of String).Checked) Then
      Dim li = DirectCast(sender, CheckedListItem(Of Int32))
      If li.Checked Then
        ' HashSet semantics make a repeated Add, or a Remove of a value not present, change
        ' nothing.
        ItemValues.Add(li.Value)
      Else
        ItemValues.Remove(li.Value)
      End If

      ' Replaces the model's whole selection, e.g. checking 2 and 5 and then unchecking 2 leaves
      ' just 5.
      FilterModel.SelectedValues.SetValues(ItemValues.ToArray())
    End If
  End Sub

#End Region

End Class
