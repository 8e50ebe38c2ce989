' View model for the filter editing screen. It mirrors the project's filter libraries as a tree of
' FilterNode objects under four fixed roots: the project-wide library and one library per machine.
' It also hands the selected node to a type-specific FilterItemVM editor and to the map. Changes
' flow both ways: model collection and Name events add, remove or rename nodes, while node Text
' and IsChecked changes write names and the selected filter group's filter keys back to the model.
' Create and copy commands on node context menus change the model, build the node themselves,
' request editing and select it. Every AddNode overload first looks for an existing node by key,
' so CreateNavigation can rerun them to reconcile the tree with the model.
Option Explicit On
Option Infer Off
Option Strict On

Imports GalaSoft.MvvmLight.CommandWpf
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Input
Imports System.Xml
Imports System.Xml.XPath
Imports LORDATIX.Collections
Imports LORDATIX.Properties
Imports LORDATIX.ValuePropertyExtensions
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Readers
Imports Norrilia.Reports


Public NotInheritable Class FiltersVM
  Inherits ContentVM
  Implements IDisposable

  ''' <summary>
  ''' Raised by DeleteFilter_Execute before anything is removed; the deletion goes ahead only when
  ''' the prompt's Result is True after the handlers have run.
  ''' </summary>
  Friend Event Confirm As LORDATIX.GenericEventHandler(Of FiltersVM, PromptEventArgs)

  Private disposedValue As Boolean

  Private _MapVM As MapParentVM
  ''' <summary>
  ''' Set once in the constructor from the caller's map view model. This class sets its visibility
  ''' flags, clears its item lists on each selection change, passes it to location editors, and
  ''' disposes it in Dispose.
  ''' </summary>
  Public ReadOnly Property MapVM As MapParentVM
    Get
      Return _MapVM
    End Get
  End Property

  Private _CurrentProject As Project
  Public Property CurrentProject As Project
    Get
      Return _CurrentProject
    End Get
    Set(aoValue As Project)
      _CurrentProject = aoValue
    End Set
  End Property

  Private _Navigation As ObservableCollection(Of FilterNode)
  ''' <summary>
  ''' Tree roots bound by the view, in fixed display order: calibration functions, data filters,
  ''' operation filters, override filters. CreateNavigation also searches these roots to restore the
  ''' selection after a rebuild.
  ''' </summary>
  Public ReadOnly Property Navigation As ObservableCollection(Of FilterNode)
    Get
      Return _Navigation
    End Get
  End Property

  'Hack: Indicates to ignore FilterNode events.
  '      Required since the checkbox binding sets off events that appear to cause the Binding to get reset.
  Private _IgnoreNodeEvents As Boolean
  ''' <summary>
  ''' Set and cleared around each programmatic IsChecked write in UpdateNodeState and
  ''' DataFiltersNode_ItemChanged. Both ItemChanged handlers check it, so those writes are not
  ''' copied back into the selected filter group.
  ''' </summary>
  Private Property IgnoreNodeEvents As Boolean
    Get
      Return _IgnoreNodeEvents
    End Get
    Set
      _IgnoreNodeEvents = Value
    End Set
  End Property
  'Hack: Indicates to ignore FilterNode and other model events.
  '      Required to suspend node manipulation while updating the model.
  Private _IgnoreModelEvents As Boolean
  ''' <summary>
  ''' Checked by the DataFilters, OperationFilters and OverrideFilters CollectionChanged handlers.
  ''' Commands set it around their own model add, so the command's later AddNode call builds the
  ''' node with its edit flags instead of the handler.
  ''' </summary>
  Private Property IgnoreModelEvents As Boolean
    Get
      Return _IgnoreModelEvents
    End Get
    Set
      _IgnoreModelEvents = Value
    End Set
  End Property

  Private _FilterLibraries As FilterLibraryCollection
  ''' <summary>
  ''' Libraries by machine category. The constructor builds it from the project library, then adds
  ''' each machine project's library, and later additions come from
  ''' MachineProjects_CollectionChanged. Calibration code always uses the Paver entry, and the data,
  ''' operation and override commands add and delete through it.
  ''' </summary>
  Private Property FilterLibraries As FilterLibraryCollection
    Get
      Return _FilterLibraries
    End Get
    Set
      _FilterLibraries = Value
    End Set
  End Property

  ''' <summary>
  ''' Fixed root nodes created in the constructor. Each holds the top-level nodes of one filter
  ''' kind. All except the calibration root carry a create command in their context menu;
  ''' calibration create commands sit on the per-machine nodes instead.
  ''' </summary>
  Private _CalibrationsNode As FilterNode
  Private ReadOnly Property CalibrationsNode As FilterNode
    Get
      Return _CalibrationsNode
    End Get
  End Property
  Private _DataFiltersNode As FilterNode
  Private ReadOnly Property DataFiltersNode As FilterNode
    Get
      Return _DataFiltersNode
    End Get
  End Property
  Private _OperationFiltersNode As FilterNode
  Private ReadOnly Property OperationFiltersNode As FilterNode
    Get
      Return _OperationFiltersNode
    End Get
  End Property
  Private _OverrideFiltersNode As FilterNode
  Private ReadOnly Property OverrideFiltersNode As FilterNode
    Get
      Return _OverrideFiltersNode
    End Get
  End Property

  Private mSelectedFilterVM As FilterItemVM
  ''' <summary>
  ''' Editor for the selected node, rebuilt by UpdateSelectedFilterVM; it is Nothing when the node's
  ''' type has no editor.
  ''' </summary>
  Public Property SelectedFilterVM As FilterItemVM
      Get
        Return mSelectedFilterVM
      End Get
      Private Set(aoValue As FilterItemVM)
        MyBase.Set(mSelectedFilterVM, aoValue, "SelectedFilterVM")
      End Set
  End Property
  Private mSelectedNode As FilterNode
  Public Property SelectedNode As FilterNode
    Get
      Return mSelectedNode
    End Get
    Set(aoValue As FilterNode)
      ' The editor and the map state are rebuilt only when the base Set reports that the value
      ' changed.
      If (MyBase.Set(mSelectedNode, aoValue, "SelectedNode")) Then UpdateSelectedFilterVM()
    End Set
  End Property

  '</summary>
  'Creates a new calibration filter and add it to the Project's selected Filter Group.
  '</summary>
  Private _AddCalibration As RelayCommand(Of Object)
  Private Property AddCalibration As RelayCommand(Of Object)
    Get
      Return _AddCalibration
    End Get
    Set
      _AddCalibration = Value
    End Set
  End Property
  ''' <summary>
  ''' The parameter is a machine type node from AddCalibrationNodes, and those exist only for Paver
  ''' machines, so the new filter goes into the Paver library. Its name only has to be unique among
  ''' that node's children. Variable is set to Calibration so that AddCalibrationNodes lists the
  ''' filter on later rebuilds. The model add runs with IgnoreModelEvents set; the node is then
  ''' built here, flagged for editing, expanded and selected, which also builds its editor.
  ''' </summary>
  Public Sub AddCalibration_Execute(aParameter As Object)
    Dim loParentNode As FilterNode = CType(aParameter, FilterNode)
    Dim lsName As String = "New calibration"
    Dim liIndex As Int32 = 1
    Dim loFilter As New FunctionFilter

    While Not ValidateName(loFilter.Key, loParentNode.Children, lsName)
      liIndex += 1
      lsName = String.Format("New calibration ({0})", liIndex)
    End While
    Call loFilter.Name.SetValue(lsName)
    Call loFilter.Variable.SetValue(eFilterVariable.Calibration)
    'Called whether project is selected or not
    Me.IgnoreModelEvents = True
    Call FilterLibraries.Item(eMachineCategory.Paver).FunctionFilters.Add(loFilter)
    Me.IgnoreModelEvents = False
    Dim loNode As FilterNode = AddNode(loFilter, loParentNode)
    loNode.EditRequested = True
    loNode.Expanded = True
    Me.SelectedNode = loNode
  End Sub

  '</summary>
  'Creates a new Data filter and add it to the Project's Filter Library.
	'=========================================================================================================
  Private _AddDataFilter As RelayCommand
  Private Property AddDataFilter As RelayCommand
    Get
      Return _AddDataFilter
    End Get
    Set
      _AddDataFilter = Value
    End Set
  End Property
  ''' <summary>
  ''' The model add runs with IgnoreModelEvents set, so DataFilters_CollectionChanged does not build
  ''' the node; AddNode below builds it with its per-machine children. The loop expects each machine
  ''' library to hold an entry under the new key once AddFilter returns. It recomputes that entry's
  ''' applicable parameters for its machine before the nodes are built, since AddNodes shows exactly
  ''' the ApplicableItems.
  ''' </summary>
  Public Sub AddDataFilter_Execute()
    Dim lsName As String = "New data filter"
    Dim liIndex As Int32 = 1
    Dim loFilter As New DataFilter

    While Not ValidateName(loFilter.Key, DataFiltersNode.Children, lsName)
      liIndex += 1
      lsName = "New data filter" & " (" & liIndex.ToString(CultureInfo.CurrentCulture) & ")"
    End While
    Call loFilter.Name.SetValue(lsName)
    'Called whether project is selected or not
    Me.IgnoreModelEvents = True
    Call Me.FilterLibraries.AddFilter(loFilter, CurrentProject.MachineProjects)
    For Each loMachineProject As MachineProject In CurrentProject.MachineProjects
      loMachineProject.FilterLibrary.DataFilters.Item(loFilter.Key).RefreshApplicability(loMachineProject)
    Next
    Me.IgnoreModelEvents = False
    Dim loNode As FilterNode = AddNode(loFilter)
    loNode.EditRequested = True
    loNode.Expanded = True
    Me.SelectedNode = loNode
  End Sub

  '</summary>
  'Creates a new Operation filter and add it to the Project's Filter Library.
  '=========================================================================================================
  Private _AddOperationFilter As RelayCommand
  Private Property AddOperationFilter As RelayCommand
    Get
      Return _AddOperationFilter
    End Get
    Set
      _AddOperationFilter = Value
    End Set
  End Property
  ''' <summary>
  ''' ProjectFactory.InitializeFilter runs before the filter is named and added, so AddFilter
  ''' receives an initialized filter. Suppressing model events keeps
  ''' OperationFilters_CollectionChanged from adding and sorting a node; the AddNode call below does
  ''' both and also builds the per-library subtrees.
  ''' </summary>
  Public Sub AddOperationFilter_Execute()
    Dim lsName As String = "New operation filter"
    Dim liIndex As Int32 = 1
    Dim loFilter As New OperationFilter

    Call ProjectFactory.InitializeFilter(loFilter, CurrentProject)
    While Not ValidateName(loFilter.Key, OperationFiltersNode.Children, lsName)
      liIndex += 1
      lsName = "New operation filter" & " (" & liIndex.ToString(CultureInfo.CurrentCulture) & ")"
    End While
    Call loFilter.Name.SetValue(lsName)
    'Called whether project is selected or not
    Me.IgnoreModelEvents = True
    Call Me.FilterLibraries.AddFilter(loFilter, CurrentProject.MachineProjects)
    Me.IgnoreModelEvents = False
    Dim loNode As FilterNode = AddNode(loFilter)
    loNode.EditRequested = True
    loNode.Expanded = True
    Me.SelectedNode = loNode
  End Sub

  '</summary>
  'Deletes a filter.
  '<param name="aParameter">Filter node to be removed.</param>
  '=========================================================================================================
  Private _DeleteFilter As RelayCommand(Of Object)
  Public Property DeleteFilter As RelayCommand(Of Object)
    Get
      Return _DeleteFilter
    End Get
    Set
      _DeleteFilter = Value
    End Set
  End Property
  ''' <summary>
  ''' The command is disabled for any parameter that is not a FilterNode and for nodes whose
  ''' IsDeletable is False. Data and operation filter nodes are deletable only when their filter has
  ''' an empty GeneratorID.
  ''' </summary>
  Private Function DeleteFilter_CanExecute(aParameter As Object) As Boolean
    Dim loNode As FilterNode = TryCast(aParameter, FilterNode)

    If loNode Is Nothing Then
      Return False
    Else
      Return loNode.IsDeletable
    End If
  End Function
  ''' <summary>
  ''' Asks the Confirm subscribers first, showing the localized delete message with the node text
  ''' inserted. Each branch removes the filter from its model store, then removes the node from its
  ''' parent's children. Data, operation and override filters are removed through FilterLibraries,
  ''' and calibration functions from the Paver library by key.
  ''' </summary>
  Private Sub DeleteFilter_Execute(aParameter As Object)
    Dim loNode As FilterNode = CType(aParameter, FilterNode)
    Dim loPrompt As New PromptEventArgs(String.Format(CultureInfo.CurrentCulture, Norrilia.Languages.Strings.FilterDeletePrompt, loNode.Text))

    RaiseEvent Confirm(Me, loPrompt)
    If loPrompt.Result Then
      Select Case loNode.ItemType
      Case FilterNode.eItemType.ColdAreaFilter, FilterNode.eItemType.ListFilter, FilterNode.eItemType.NumericFilter
      Case FilterNode.eItemType.DataFilter
        Call FilterLibraries.DeleteFilter(CType(loNode.Filter, DataFilter))
        Call Me.DataFiltersNode.Children.Remove(loNode)
      Case FilterNode.eItemType.OperationFilter
        Call Me.FilterLibraries.DeleteFilter(CType(loNode.Filter, Norrilia.Common.OperationFilter))
        Call Me.OperationFiltersNode.Children.Remove(loNode)
      Case FilterNode.eItemType.LocationFilter
        ' A location node being deleted sits under an exclusions group node whose Filter is the
        ' LocationFilterCollection, so the child is removed from that collection by its key.
        Dim loFilter As Norrilia.Common.LocationFilterCollection = CType(DirectCast(loNode.Parent, FilterNode).Filter, Norrilia.Common.LocationFilterCollection)
        Call loFilter.Remove(loNode.Key)
        Call loNode.Parent.Children.Remove(loNode)
      Case FilterNode.eItemType.OverrideFilter
        Me.FilterLibraries.DeleteFilter(CType(loNode.Filter, OverrideFilter))
        Call Me.OverrideFiltersNode.Children.Remove(loNode)
      Case FilterNode.eItemType.FunctionFilter
        Call Me.FilterLibraries.Item(eMachineCategory.Paver).FunctionFilters.Remove(loNode.Key)
        Call loNode.Parent.Children.Remove(loNode)
      Case FilterNode.eItemType.TimeFilter
        ' Time nodes sit under a time group node whose Filter is the machine's
        ' TimeFilterCollection.
        Dim loFilter As Norrilia.Common.TimeFilterCollection = CType(DirectCast(loNode.Parent, FilterNode).Filter, Norrilia.Common.TimeFilterCollection)
        Call loFilter.Remove(loNode.Key)
        Call loNode.Parent.Children.Remove(loNode)
      End Select
    End If
  End Sub

  '</summary>
  'Starts renaming a filter.
  '<param name="aParameter">Filter node to be renamed.</param>
  '=========================================================================================================
  Private _RenameFilter As RelayCommand(Of Object)
  Public Property RenameFilter As RelayCommand(Of Object)
    Get
      Return _RenameFilter
    End Get
    Set
      _RenameFilter = Value
    End Set
  End Property
  ''' <summary>
  ''' This only switches the node into edit mode. The new name reaches the model later, through
  ''' TreeNodePropertyChangedHandler, when the node's Text changes.
  ''' </summary>
  Private Sub RenameFilter_Execute(aParameter As Object)
    Dim loNode As FilterNode = CType(aParameter, FilterNode)

    loNode.IsInEditMode = True
  End Sub

  '</summary>
  'Creates a copy of a filter.
  '<param name="aParameter">Filter node to be copied.</param>
  '=========================================================================================================
  Private _CopyFilter As RelayCommand(Of Object)
  Public Property CopyFilter As RelayCommand(Of Object)
    Get
      Return _CopyFilter
    End Get
    Set
      _CopyFilter = Value
    End Set
  End Property
  ''' <summary>
  ''' The parameter only selects which copy helper runs; the helpers read the filter and its name
  ''' from SelectedNode. Other node types do nothing.
  ''' </summary>
  Private Sub CopyFilter_Execute(aParameter As Object)
    Dim loNode As FilterNode = CType(aParameter, FilterNode)

    Select Case loNode.ItemType
    Case FilterNode.eItemType.DataFilter
      Call CopyDataFilter()
    Case FilterNode.eItemType.OperationFilter
      Call CopyOperationFilter()
    Case FilterNode.eItemType.OverrideFilter
      Call CopyOverrideFilter()
    End Select
  End Sub

  '</summary>
  'Creates a new Override filter and add it to the Project's Filter Library.
	'=========================================================================================================
  Private _AddOverrideFilter As RelayCommand
  Private Property AddOverrideFilter As RelayCommand
    Get
      Return _AddOverrideFilter
    End Get
    Set
      _AddOverrideFilter = Value
    End Set
  End Property
  ''' <summary>
  ''' Follows the same pattern as the data filter command: a unique name among override nodes, and a
  ''' model add with IgnoreModelEvents set so OverrideFilters_CollectionChanged stays quiet. AddNode
  ''' then builds the node, plus one child per machine library that holds the key.
  ''' </summary>
  Public Sub AddOverrideFilter_Execute()
    Dim lsName As String = "New Override"
    Dim liIndex As Int32 = 1
    Dim loFilter As New OverrideFilter

    While Not ValidateName(loFilter.Key, OverrideFiltersNode.Children, lsName)
      liIndex += 1
      lsName = "New Override" & " (" & liIndex.ToString(CultureInfo.CurrentCulture) & ")"
    End While
    Call loFilter.Name.SetValue(lsName)
    'Called whether project is selected or not
    Me.IgnoreModelEvents = True
    Call FilterLibraries.AddFilter(loFilter, CurrentProject.MachineProjects)
    Me.IgnoreModelEvents = False
    Dim loNode As FilterNode = AddNode(loFilter)
    loNode.EditRequested = True
    loNode.Expanded = True
    Me.SelectedNode = loNode
  End Sub

  '</summary>
  'Creates a new location exclusion and display it in the view.
  '</summary>
  Private _AddExclusionFilter As RelayCommand(Of Object)
  Private Property AddExclusionFilter As RelayCommand(Of Object)
    Get
      Return _AddExclusionFilter
    End Get
    Set
      _AddExclusionFilter = Value
    End Set
  End Property
  ''' <summary>
  ''' The parameter is an exclusions group node built by AddNode(OperationFilter), whose Filter is
  ''' that library's LocationFilterCollection. The new filter gets the project's units and is
  ''' flagged as an exclusion before it is named. Its offset mode and start and stop values, with
  ''' their unit IDs, are copied from an inclusion so it starts with the same offsets. The node
  ''' inherits the group's MachineProject.
  ''' </summary>
  Public Sub AddExclusionFilter_Execute(aParameter As Object)
    Dim loExclusionsNode As FilterNode = CType(aParameter, FilterNode)
    Dim lsName As String = "New exclusion"
    Dim liIndex As Int32 = 1
    Dim loFilter As New LocationFilter

    loFilter.SetUnitSystem(CurrentProject.CurrentUnits)
    loFilter.IsExclusion.SetValue(True)
    While Not ValidateName(loFilter.Key, loExclusionsNode.Children, lsName)
      liIndex += 1
      lsName = String.Format("New exclusion ({0})", liIndex)
    End While
    Call loFilter.Name.SetValue(lsName)

    Dim loExclusionCollection As LocationFilterCollection = CType(loExclusionsNode.Filter, LocationFilterCollection)
    Dim loInclusionFilter As LocationFilter = loExclusionCollection.Inclusion

    'Copy inclusion so that they are the same by default
    If Not loInclusionFilter.Override.GetValue OrElse loInclusionFilter.Source.GetValue <> eLocationFilterSource.Custom Then
      Dim lsOperationFilterKey As String = loExclusionsNode.Parent.Parent.Key
      loInclusionFilter = CurrentProject.FilterLibrary.OperationFilters.Item(lsOperationFilterKey).LocationFilters.Inclusion
    End If
    loFilter.OffsetUseCoordinates.SetValue(loInclusionFilter.OffsetUseCoordinates.GetValue)
    loFilter.OffsetUseStationing.SetValue(loInclusionFilter.OffsetUseStationing.GetValue)
    loFilter.OffsetStart.SetValue(loInclusionFilter.OffsetStart.GetValue, loInclusionFilter.OffsetStart.NumericInfo.Unit.ID)
    loFilter.OffsetStop.SetValue(loInclusionFilter.OffsetStop.GetValue, loInclusionFilter.OffsetStop.NumericInfo.Unit.ID)
    loExclusionCollection.Add(loFilter)

    Dim loNode As FilterNode = AddNode(loFilter, loExclusionsNode)

    loNode.EditRequested = True
    loNode.MachineProject = loExclusionsNode.MachineProject
    Me.SelectedNode = loNode
  End Sub

 '</summary>
  'Creates a new Time filter and display it in the view.
  '</summary>
  Private _AddTimeFilter As RelayCommand(Of Object)
  Private Property AddTimeFilter As RelayCommand(Of Object)
    Get
      Return _AddTimeFilter
    End Get
    Set
      _AddTimeFilter = Value
    End Set
  End Property
  ''' <summary>
  ''' Time group nodes are built only under machine-level library nodes, so
  ''' loTimeNode.MachineProject supplies the range. The minimum and maximum come from the machine's
  ''' MinTimestamp and MaxTimestamp, and the specific value starts at the minimum. The filter joins
  ''' the group's TimeFilterCollection, then its node is built, flagged for editing and selected.
  ''' </summary>
  Public Sub AddTimeFilter_Execute(aParameter As Object)
    Dim loTimeNode As FilterNode = CType(aParameter, FilterNode)
    Dim lsName As String = "New time filter"
    Dim liIndex As Int32 = 1
    Dim loFilter As New TimeFilter

    While Not ValidateName(loFilter.Key, loTimeNode.Children, lsName)
      liIndex += 1
      lsName = String.Format("New time filter ({0})", liIndex)
    End While
    Call loFilter.Name.SetValue(lsName)

    loFilter.MinValue.SetValue(loTimeNode.MachineProject.MinTimestamp.GetValue)
    loFilter.MaxValue.SetValue(loTimeNode.MachineProject.MaxTimestamp.GetValue)
    loFilter.SpecificValue.SetValue(loTimeNode.MachineProject.MinTimestamp.GetValue)
    Dim loTimeCollection As TimeFilterCollection = CType(loTimeNode.Filter, TimeFilterCollection)
    loTimeCollection.Add(loFilter)

    Dim loNode As FilterNode = AddNode(loFilter, loTimeNode)

    loNode.EditRequested = True
    loNode.MachineProject = loTimeNode.MachineProject
    Me.SelectedNode = loNode
  End Sub

  ''' <summary>
  ''' Returns False when another node in the collection, one with a different key, already has
  ''' exactly this text. The comparison is ordinal, so names that differ only in case are distinct.
  ''' The node carrying asKey itself is skipped, so a filter may keep its own name, and an empty
  ''' collection always passes. Callers retry with " (n)" appended, n counting from 2: with "New
  ''' Override" and "New Override (2)" taken, the third try, "New Override (3)", is used.
  ''' </summary>
  Friend Shared Function ValidateName(asKey As String, aoTargetCollection As IEnumerable(Of TreeNodeVMBase), asName As String) As Boolean
    For Each loNode As TreeNodeVMBase In aoTargetCollection
      If loNode.Key <> asKey AndAlso loNode.Text.Equals(asName, StringComparison.Ordinal) Then
        Return False
      End If
    Next
    Return True
  End Function

  ''' <summary>
  ''' Commands are created first because the menu items built below refer to them. The False
  ''' argument is MvvmLight's keepTargetAlive, so each command keeps only a weak reference to this
  ''' instance's handlers. Model handlers are attached before the tree exists, and the four roots
  ''' are added in display order before CreateNavigation fills them. The project's PropertyChanged
  ''' handler is attached last, once all nodes exist.
  ''' </summary>
  Public Sub New(aMapParentViewModel As MapParentVM, aoProject As Project)
    Me.AddCalibration = New RelayCommand(Of Object)(AddressOf AddCalibration_Execute, False)
    Me.AddDataFilter = New RelayCommand(AddressOf AddDataFilter_Execute, False)
    Me.AddOperationFilter = New RelayCommand(AddressOf AddOperationFilter_Execute, False)
    Me.DeleteFilter = New RelayCommand(Of Object)(AddressOf DeleteFilter_Execute, AddressOf DeleteFilter_CanExecute, False)
    Me.RenameFilter = New RelayCommand(Of Object)(AddressOf RenameFilter_Execute, False)
    Me.CopyFilter = New RelayCommand(Of Object)(AddressOf CopyFilter_Execute, False)
    Me.AddOverrideFilter = New RelayCommand(AddressOf AddOverrideFilter_Execute, False)
    Me.AddExclusionFilter = New RelayCommand(Of Object)(AddressOf AddExclusionFilter_Execute, False)
    Me.AddTimeFilter = New RelayCommand(Of Object)(AddressOf AddTimeFilter_Execute, False)

    Dim loMenuItem As New MenuItemVM

    If aoProject Is Nothing Then Throw New ArgumentNullException("aoProject")
    Me.CurrentProject = aoProject

    Me.FilterLibraries = New FilterLibraryCollection(aoProject.FilterLibrary)
    For Each loMachine As MachineProject In aoProject.MachineProjects
      Me.FilterLibraries.Add(loMachine.Category, loMachine.FilterLibrary)
    Next
    AddHandler CurrentProject.MachineProjects.CollectionChanged, AddressOf MachineProjects_CollectionChanged
    AddHandler CurrentProject.FilterLibrary.DataFilters.CollectionChanged, AddressOf DataFilters_CollectionChanged
    AddHandler CurrentProject.FilterLibrary.OperationFilters.CollectionChanged, AddressOf OperationFilters_CollectionChanged
    AddHandler CurrentProject.FilterLibrary.OperationFilters.PropertyChanged, AddressOf OperationFilterChangedHandler
    AddHandler CurrentProject.FilterLibrary.OverrideFilters.CollectionChanged, AddressOf OverrideFilters_CollectionChanged
    Me._MapVM = aMapParentViewModel
    ' Puts the map into filtered-data mode with its filter options visible while this view model
    ' is active.
    Me.MapVM.ViewFilteredDataOnly = True
    Me.MapVM.ViewFilterOptionsVisibility = Visibility.Visible
    Me._Navigation = New ObservableCollection(Of FilterNode)
    Me._CalibrationsNode = New FilterNode(True)
    Me.CalibrationsNode.Expanded = True
    Me.CalibrationsNode.Text = "Calibration Functions"
    Me.Navigation.Add(Me.CalibrationsNode)
    Me._DataFiltersNode = New FilterNode(True)
    Me.DataFiltersNode.Expanded = True
    Me.DataFiltersNode.Text = Norrilia.Languages.Strings.DataFilters
    loMenuItem = New MenuItemVM
    loMenuItem.DisplayName = Norrilia.Languages.Strings.DataFilterCreate
    loMenuItem.MenuCommand = Me.AddDataFilter
    Me.DataFiltersNode.ItemCommands.Add(loMenuItem)
    Me.Navigation.Add(Me.DataFiltersNode)
    ' Only the data and operation roots listen to their children's property changes; these carry
    ' the checkbox edits that change the selected filter group.
    AddHandler Me.DataFiltersNode.Children.ItemPropertyChanged, AddressOf DataFiltersNode_ItemChanged
    Me._OperationFiltersNode = New FilterNode(True)
    Me.OperationFiltersNode.Expanded = True
    Me.OperationFiltersNode.Text = Norrilia.Languages.Strings.OperationFilters
    loMenuItem = New MenuItemVM
    loMenuItem.DisplayName = Norrilia.Languages.Strings.OperationFilterNew
    loMenuItem.MenuCommand = Me.AddOperationFilter
    Me.OperationFiltersNode.ItemCommands.Add(loMenuItem)
    Me.Navigation.Add(Me.OperationFiltersNode)
    AddHandler Me.OperationFiltersNode.Children.ItemPropertyChanged, AddressOf OperationFiltersNode_ItemChanged
    Me._OverrideFiltersNode = New FilterNode(True)
    Me.OverrideFiltersNode.Expanded = True
    Me.OverrideFiltersNode.Text = Norrilia.Languages.Strings.OverrideFilters
    loMenuItem = New MenuItemVM
    loMenuItem.DisplayName = Norrilia.Languages.Strings.OverrideFilterNew
    loMenuItem.MenuCommand = Me.AddOverrideFilter
    Me.OverrideFiltersNode.ItemCommands.Add(loMenuItem)
    Me.Navigation.Add(Me.OverrideFiltersNode)
    Me.CreateNavigation()
    AddHandler Me.CurrentProject.PropertyChanged, AddressOf CurrentProject_PropertyChanged
  End Sub

  ' IDisposable
  Public Sub Dispose() Implements IDisposable.Dispose
    Call Dispose(True)
  End Sub
  ''' <summary>
  ''' Detaches every handler the constructor placed on the project and its project-level libraries,
  ''' so those objects stop calling into this instance, then disposes the map view model.
  ''' disposedValue turns later calls into no-ops.
  ''' </summary>
  Private Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        RemoveHandler CurrentProject.MachineProjects.CollectionChanged, AddressOf MachineProjects_CollectionChanged
        RemoveHandler CurrentProject.FilterLibrary.DataFilters.CollectionChanged, AddressOf DataFilters_CollectionChanged
        RemoveHandler CurrentProject.FilterLibrary.OperationFilters.CollectionChanged, AddressOf OperationFilters_CollectionChanged
        RemoveHandler CurrentProject.FilterLibrary.OperationFilters.PropertyChanged, AddressOf OperationFilterChangedHandler
        RemoveHandler CurrentProject.FilterLibrary.OverrideFilters.CollectionChanged, AddressOf OverrideFilters_CollectionChanged
        RemoveHandler Me.CurrentProject.PropertyChanged, AddressOf CurrentProject_PropertyChanged
        If Me.MapVM IsNot Nothing Then Me.MapVM.Dispose()
      End If
    End If
    Me.disposedValue = True
  End Sub

  ''' <summary>
  ''' Map settings come from the MapView element of the ViewFilters.xml part, and this view's own
  ''' state from the Filters child of the parent node. Either navigator can be Nothing, when the
  ''' part or the node is absent, and is passed to MapVM.Read as it is.
  ''' </summary>
  Public Overrides Sub Read(aoReader As IProjectReader2, aoParentNode As XPathNavigator)
    Dim loNode As XPathNavigator = Nothing
    Dim loXPathNavigator As XPathNavigator = aoReader.OpenXPathNavigator("ViewFilters.xml")

    If loXPathNavigator IsNot Nothing Then loXPathNavigator = loXPathNavigator.SelectSingleNode("MapView")
    If aoParentNode IsNot Nothing Then loNode = aoParentNode.SelectSingleNode("Filters")
    Call MapVM.Read(loNode, loXPathNavigator)
  End Sub

  ''' <summary>
  ''' Wraps the map view's output in a Filters element with Version "1"; Read looks for this same
  ''' Filters element under its parent node.
  ''' </summary>
  Public Overrides Sub Write(aoWriter As XmlWriter)
    aoWriter.WriteStartElement("Filters")
    aoWriter.WriteAttributeString("Version", "1")
    Call Me.MapVM.Write(aoWriter)
    aoWriter.WriteEndElement()
  End Sub

  ''' <summary>
  ''' Only additions are handled, and only the first new item of the change is registered under its
  ''' category. No nodes are built here.
  ''' </summary>
  Private Sub MachineProjects_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
    If e.Action = NotifyCollectionChangedAction.Add Then
      Dim loMachineProject As MachineProject = CType(e.NewItems.Item(0), MachineProject)

      Me.FilterLibraries.Add(loMachineProject.Category, loMachineProject.FilterLibrary)
    End If
  End Sub

  ''' <summary>
  ''' Skipped while IgnoreModelEvents is set, because the command that added the filter builds the
  ''' node itself. Otherwise only the first new item gets a node.
  ''' </summary>
  Private Sub OverrideFilters_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
    If Not Me.IgnoreModelEvents AndAlso e.Action = NotifyCollectionChangedAction.Add Then
      Call AddNode(CType(e.NewItems.Item(0), OverrideFilter))
    End If
  End Sub

  ''' <summary>
  ''' Mirrors additions and removals of project-level operation filters into the tree unless
  ''' suppressed. A new node is sorted into place. For removals, each old item's node is looked up
  ''' by key and dropped if it is found.
  ''' </summary>
  Private Sub OperationFilters_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
    If Not Me.IgnoreModelEvents Then
      If e.Action = NotifyCollectionChangedAction.Add Then
        Dim loNode As TreeNodeVMBase = AddNode(CType(e.NewItems.Item(0), Norrilia.Common.OperationFilter))

        Me.OperationFiltersNode.Sort(loNode)
      ElseIf e.Action = NotifyCollectionChangedAction.Remove Then
        For Each loFilter As Norrilia.Common.OperationFilter In e.OldItems
          Dim loNode As TreeNodeVMBase = Me.OperationFiltersNode.Find(loFilter.Key)

          If loNode IsNot Nothing Then Call Me.OperationFiltersNode.Children.Remove(loNode)
        Next
      End If
    End If
  End Sub

  ''' <summary>
  ''' Copies an operation filter's new Name onto its node's text; the opposite direction is handled
  ''' by TreeNodePropertyChangedHandler. Other properties, senders that are not an OperationFilter,
  ''' and keys without a node are ignored.
  ''' </summary>
  Private Sub OperationFilterChangedHandler(sender As Object, e As PropertyChangedEventArgs)
    If e.PropertyName = "Name" Then
      Dim loFilter As Norrilia.Common.OperationFilter = TryCast(sender, Norrilia.Common.OperationFilter)

      If loFilter IsNot Nothing Then
        Dim loNode As TreeNodeVMBase = Me.OperationFiltersNode.Find(loFilter.Key)

        If loNode IsNot Nothing Then
          loNode.Text = loFilter.Name.GetValue
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' The first new item is converted to a String key and looked up in the project library, then a
  ''' node is built for it.
  ''' </summary>
  Private Sub DataFilters_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
    If Not Me.IgnoreModelEvents AndAlso e.Action = NotifyCollectionChangedAction.Add Then
      Call AddNode(CurrentProject.FilterLibrary.DataFilters.Item(CType(e.NewItems(0), String)))
    End If
  End Sub

  ''' <summary>
  ''' Operation filters are multi-select within the selected filter group: checking appends the node
  ''' key to OperationFilterKeys and unchecking removes it. GetValueOrDefault treats an
  ''' indeterminate (Nothing) state as unchecked.
  ''' </summary>
  Private Sub OperationFiltersNode_ItemChanged(sender As Object, e As PropertyChangedEventArgs)
    If Not Me.IgnoreNodeEvents AndAlso e.PropertyName.Equals("IsChecked", StringComparison.Ordinal) Then
      Dim loNode As TreeNodeVMBase = CType(sender, TreeNodeVMBase)

      If loNode.IsChecked.GetValueOrDefault Then
        CurrentProject.SelectedFilterGroup.OperationFilterKeys.Append(loNode.Key)
      Else
        CurrentProject.SelectedFilterGroup.OperationFilterKeys.Remove(loNode.Key)
      End If
    End If
  End Sub

  ''' <summary>
  ''' A filter group holds a single data filter key, so these checkboxes act like radio buttons.
  ''' Checking B while A is stored sets the key to B, then unchecks A's node with IgnoreNodeEvents
  ''' set; without that guard, A's uncheck would take the Else branch and clear the key just set to
  ''' B. Unchecking the current node stores an empty key.
  ''' </summary>
  Private Sub DataFiltersNode_ItemChanged(sender As Object, e As PropertyChangedEventArgs)
    If Not Me.IgnoreNodeEvents AndAlso e.PropertyName.Equals("IsChecked", StringComparison.Ordinal) Then
      Dim loNode As TreeNodeVMBase = CType(sender, TreeNodeVMBase)

      If loNode.IsChecked.GetValueOrDefault Then
        Dim lsPreviousKey As String = CurrentProject.SelectedFilterGroup.DataFilterKey.GetValue

        CurrentProject.SelectedFilterGroup.DataFilterKey.SetValue(loNode.Key)
        loNode = DataFiltersNode.Find(lsPreviousKey)
        If Not loNode Is Nothing Then
          Me.IgnoreNodeEvents = True
          loNode.IsChecked = False
          Me.IgnoreNodeEvents = False
        End If
      Else
        CurrentProject.SelectedFilterGroup.DataFilterKey.SetValue(String.Empty)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Only a change of the selected filter group is handled: the checkbox of every data and
  ''' operation node is recomputed from the newly selected group.
  ''' </summary>
  Private Sub CurrentProject_PropertyChanged(aiID As Project.eProperty)
    Select Case aiID
    Case Project.eProperty.SelectedFilterGroupKey
      For Each loNode As FilterNode In DataFiltersNode.Children
        UpdateNodeState(loNode)
      Next
      For Each loNode As FilterNode In OperationFiltersNode.Children
        UpdateNodeState(loNode)
      Next
    End Select
  End Sub

  ''' <summary>
  ''' Pushes node renames (Text changes) into the model. Data, operation and override filters are
  ''' looked up in the project library by node key, while location and time filters are the node's
  ''' own Filter. Function filters are looked up in the Paver library with TryGetValue, so a missing
  ''' library or key is skipped. Only nodes that an AddNode overload subscribed reach this handler.
  ''' </summary>
  Private Sub TreeNodePropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
    Dim loDataFilter As Norrilia.Common.DataFilter = Nothing
    Dim loOperationFilter As Norrilia.Common.OperationFilter = Nothing
    Dim loOverrideFilter As Norrilia.Common.OverrideFilter = Nothing
    Dim loLocationFilter As Norrilia.Common.LocationFilter = Nothing
    Dim loFunctionFilter As Norrilia.Common.FunctionFilter = Nothing
    Dim loTimeFilter As Norrilia.Common.TimeFilter = Nothing

    If e.PropertyName = "Text" Then 'Name change -> update the model
      Dim loNode As FilterNode = CType(sender, FilterNode)

      If loNode.ItemType = FilterNode.eItemType.DataFilter Then loDataFilter = Me.CurrentProject.FilterLibrary.DataFilters.Item(loNode.Key)
      If loDataFilter IsNot Nothing Then loDataFilter.Name.SetValue(loNode.Text)
      If loNode.ItemType = FilterNode.eItemType.OperationFilter Then loOperationFilter = Me.CurrentProject.FilterLibrary.OperationFilters.Item(loNode.Key)
      If loOperationFilter IsNot Nothing Then loOperationFilter.Name.SetValue(loNode.Text)
      If loNode.ItemType = FilterNode.eItemType.LocationFilter Then loLocationFilter = CType(loNode.Filter, Norrilia.Common.LocationFilter)
      If loLocationFilter IsNot Nothing Then loLocationFilter.Name.SetValue(loNode.Text)
      If loNode.ItemType = FilterNode.eItemType.OverrideFilter Then loOverrideFilter = Me.CurrentProject.Filterlibrary.OverrideFilters.Item(loNode.Key)
      If loOverrideFilter IsNot Nothing Then loOverrideFilter.Name.SetValue(loNode.Text)
      If loNode.ItemType = FilterNode.eItemType.TimeFilter Then loTimeFilter = CType(loNode.Filter, Norrilia.Common.TimeFilter)
      If loTimeFilter IsNot Nothing Then loTimeFilter.Name.SetValue(loNode.Text)
      If loNode.ItemType = FilterNode.eItemType.FunctionFilter Then
        Dim loLibrary As Norrilia.Common.FilterLibrary = Me.FilterLibraries.Item(eMachineCategory.Paver)

        If loLibrary IsNot Nothing Then
          If loLibrary.FunctionFilters.TryGetValue(loNode.Key, loFunctionFilter) Then loFunctionFilter.Name.SetValue(loNode.Text)
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Reconciles the tree with the model rather than rebuilding it. It drops nodes whose key is no
  ''' longer in the project library, then calls the AddNode overloads, which create what is missing
  ''' and resync the children of existing nodes. The selected key is saved first and searched for
  ''' afterwards; if nothing matches, SelectedNode keeps its previous object. Calibration nodes are
  ''' only added here, never removed.
  ''' </summary>
  Public Sub CreateNavigation()
    Dim lsSelectedNodeKey As String

    If Me.SelectedNode Is Nothing Then
      lsSelectedNodeKey = String.Empty
    Else
      lsSelectedNodeKey = Me.SelectedNode.Key
    End If

    For Each loMachine As MachineProject In CurrentProject.MachineProjects
      Me.AddCalibrationNodes(loMachine)
    Next

    'Remove data filters that are no longer in the project's filter library
    For Each loNode As TreeNodeVMBase In New CollectionReverseEnumerator(Of TreeNodeVMBase)(DataFiltersNode.Children)
      If Not CurrentProject.FilterLibrary.DataFilters.Contains(loNode.Key) Then
        Call DataFiltersNode.Children.Remove(loNode)
      End If
    Next
    For Each loFilter As Norrilia.Common.DataFilter In CurrentProject.FilterLibrary.DataFilters
      Call AddNode(loFilter)
    Next

    'Remove operation filters that are no longer in the project's filter library
    For Each loNode As TreeNodeVMBase In New CollectionReverseEnumerator(Of TreeNodeVMBase)(OperationFiltersNode.Children)
      If Not CurrentProject.FilterLibrary.OperationFilters.Contains(loNode.Key) Then
        Call OperationFiltersNode.Children.Remove(loNode)
      End If
    Next
    For Each loFilter As Norrilia.Common.OperationFilter In CurrentProject.FilterLibrary.OperationFilters
      AddNode(loFilter)
    Next

    'Remove override filters that are no longer in the project's filter library
    For Each loNode As TreeNodeVMBase In New CollectionReverseEnumerator(Of TreeNodeVMBase)(OverrideFiltersNode.Children)
      If Not CurrentProject.FilterLibrary.OverrideFilters.Contains(loNode.Key) Then
        Call OverrideFiltersNode.Children.Remove(loNode)
      End If
    Next
    For Each loFilter As Norrilia.Common.OverrideFilter In CurrentProject.FilterLibrary.OverrideFilters
      AddNode(loFilter)
    Next

    ' Each root's Find is tried in order; the first root that returns a node supplies the restored
    ' selection and the search stops.
    If Not String.IsNullOrEmpty(lsSelectedNodeKey) Then
      For Each loNode As TreeNodeVMBase In Me.Navigation
        Dim loNodeVM As TreeNodeVMBase = loNode.Find(lsSelectedNodeKey)

        If loNodeVM IsNot Nothing Then
          Me.SelectedNode = CType(loNodeVM, FilterNode)
          Exit Sub
        End If
      Next
    End If
  End Sub

  ''' <summary>
  ''' Runs whenever SelectedNode changes. It clears the old editor and the map's dynamic and static
  ''' items, then builds the editor that matches the node type. List filters pick the byte or Int32
  ''' editor by the runtime type of the node's Filter. Undefined group nodes and any type not listed
  ''' get no editor.
  ''' </summary>
  Private Sub UpdateSelectedFilterVM()
    Call Me.SelectedFilterVM?.Clear()

    Dim loFilterType As FilterNode.eItemType = If(SelectedNode Is Nothing, FilterNode.eItemType.Undefined, SelectedNode.ItemType)
    Me.MapVM.DynamicItems.Clear()
    Me.MapVM.StaticItems.Clear()

    Select Case loFilterType
    Case FilterNode.eItemType.FunctionFilter
      Me.SelectedFilterVM = New FunctionFilterVM(SelectedNode.Filter)
    Case FilterNode.eItemType.FunctionFilterSelection
      Me.SelectedFilterVM = New SelectionFilterVM(SelectedNode.Filter, SelectedNode.MachineProject.FilterLibrary.FunctionFilters)
    Case FilterNode.eItemType.ColdAreaFilter
      Me.SelectedFilterVM = New ColdAreaFilterVM(CType(SelectedNode.Filter, ColdEdgeFilter))
    Case FilterNode.eItemType.ListFilter
      If TypeOf SelectedNode.Filter Is FilterParameterByte Then
        Me.SelectedFilterVM = New ListFilterByteVM(SelectedNode.Filter, SelectedNode.MachineProject)
      Else
        Me.SelectedFilterVM = New ListFilterInt32VM(SelectedNode.Filter, CurrentProject, SelectedNode.MachineProject)
      End If
    Case FilterNode.eItemType.NumericFilter
      Me.SelectedFilterVM = New NumericFilterVM(SelectedNode.Filter)
    Case FilterNode.eItemType.TimeFilter
      Me.SelectedFilterVM = New TimeFilterVM(SelectedNode.Filter, SelectedNode.MachineProject)
    Case FilterNode.eItemType.LocationFilter
      ' Location editors need the key of the owning operation filter, so the loop walks up from
      ' the selected node until it finds an OperationFilter node. The walk stops at a node without
      ' a parent, leaving the key empty if no operation filter node was found.
      Dim lsKey As String = String.Empty
      Dim loNode As FilterNode = SelectedNode
      While loNode.Parent IsNot Nothing
        If loNode.ItemType = FilterNode.eItemType.OperationFilter Then
          lsKey = loNode.Key
          Exit While
        End If
        loNode = DirectCast(loNode.Parent, FilterNode)
      End While
      Me.SelectedFilterVM = New LocationFilterVM(SelectedNode.Filter, CurrentProject, SelectedNode.MachineProject, Me.MapVM, lsKey)
    Case Else
      Me.SelectedFilterVM = Nothing
    End Select
    '<Show/Hide filter in layout FilterItemVM: enable/disable LocationFilters in MapVM>
    If loFilterType = FilterNode.eItemType.LocationFilter Then
      Me.MapVM.ViewLocationsFiltersVisibility = Visibility.Collapsed
      For Each loItem As MapChildVM In Me.MapVM.MapViewModels
        loItem.IsLocationFilterDrawingEnabled = False
      Next
    ElseIf loFilterType <> FilterNode.eItemType.Undefined Then
      Me.MapVM.ViewLocationsFiltersVisibility = Visibility.Visible
      For Each loItem As MapChildVM In Me.MapVM.MapViewModels
        loItem.IsLocationFilterDrawingEnabled = True
      Next
    End If
    '</Show/Hide filter in layout FilterItemVM>
  End Sub

  ''' <summary>
  ''' Sets the checkbox of a data or operation node from the selected filter group; other node types
  ''' are untouched. An empty group key hides the checkbox. A data node is checked when its key
  ''' equals DataFilterKey, and an operation node when its key is in OperationFilterKeys. In a
  ''' generated group, operation filters with the group's GeneratorID get a disabled checkbox.
  ''' </summary>
  Private Sub UpdateNodeState(aoNode As FilterNode)
    Dim loFilterGroup As Norrilia.Common.FilterGroup = CurrentProject.SelectedFilterGroup
    Dim lsKey As String

    Select Case aoNode.ItemType
    Case FilterNode.eItemType.DataFilter
      If loFilterGroup.Key.Length = 0 Then
        aoNode.CheckboxVisibility = Visibility.Collapsed
      Else
        Dim loDataFilter As Norrilia.Common.DataFilter
        Dim lsCurrentKey As String

        lsKey = aoNode.Key
        loDataFilter = CurrentProject.FilterLibrary.DataFilters.Item(lsKey)
        lsCurrentKey = loFilterGroup.DataFilterKey.GetValue
        aoNode.CheckboxIsEnabled = True
        Me.IgnoreNodeEvents = True
        ' IsChecked is written with IgnoreNodeEvents set so DataFiltersNode_ItemChanged does not
        ' store it back into the group.
        aoNode.IsChecked = String.Equals(lsCurrentKey, lsKey, StringComparison.Ordinal)
        Me.IgnoreNodeEvents = False
        aoNode.CheckboxVisibility = Visibility.Visible
      End If
    Case FilterNode.eItemType.OperationFilter
      If loFilterGroup.Key.Length = 0 Then
        aoNode.CheckboxVisibility = Visibility.Collapsed
      Else
        lsKey = aoNode.Key
        Dim loOperationFilter As Norrilia.Common.OperationFilter = CurrentProject.FilterLibrary.OperationFilters.Item(lsKey)
        If loFilterGroup.IsGenerated Then
          aoNode.CheckboxIsEnabled = Not String.Equals(loOperationFilter.GeneratorID, loFilterGroup.GeneratorID.GetValue, StringComparison.Ordinal)
        Else
          aoNode.CheckboxIsEnabled = True
        End If
        Me.IgnoreNodeEvents = True
        aoNode.IsChecked = loFilterGroup.OperationFilterKeys.IndexOf(lsKey) > -1
        Me.IgnoreNodeEvents = False
        aoNode.CheckboxVisibility = Visibility.Visible
      End If
    End Select
  End Sub

  ''' <summary>Add filter node for machine, if required.</summary>
  Private Sub AddCalibrationNodes(aoMachine As MachineProject)
    Dim loTypeNode As FilterNode

    ' Only Paver machines get calibration nodes: one type node per machine key under the
    ' calibration root, carrying a create command whose parameter is that node. Each of the
    ' machine's function filters whose Variable is Calibration gets a node once, and existing
    ' nodes are left untouched.
    If aoMachine.Category = eMachineCategory.Paver Then
      Dim loCommand As MenuItemVM

      loTypeNode = Me.CalibrationsNode.Find(aoMachine.Key)
      If loTypeNode Is Nothing Then
        loTypeNode = New FilterNode(Me.CalibrationsNode)
        loTypeNode.Key = aoMachine.Key
        loTypeNode.Text = MachineCategory.ToString(aoMachine.Category)
        loCommand = New MenuItemVM
        loCommand.DisplayName = "Create calibration"
        loCommand.MenuCommand = Me.AddCalibration
        loCommand.Parameter = loTypeNode
        loTypeNode.ItemCommands.Add(loCommand)
        Me.CalibrationsNode.Children.Add(loTypeNode)
      End If

      For Each loFunctionFilter As Norrilia.Common.FunctionFilter In
          aoMachine.FilterLibrary.FunctionFilters.Where(Function(item) item.Variable.GetValue = eFilterVariable.Calibration)
        If loTypeNode.Find(loFunctionFilter.Key) Is Nothing Then Call AddNode(loFunctionFilter, loTypeNode)
      Next
    End If
  End Sub

  ''' <summary>Adds a new data filter node.</summary>
  Private Function AddNode(aoFilter As Norrilia.Common.DataFilter) As FilterNode
    ' The top node is built once under the data root, with Copy, Delete and Rename commands and
    ' the rename handler; it is deletable only when the filter has no GeneratorID. Each call then
    ' makes sure there is one category child per machine, keyed CreateKey("DataFilter", machine
    ' key), and resyncs that child's parameter nodes from the machine's copy of the filter. This
    ' is also how existing nodes are refreshed.
    Dim loDataFilterNode As FilterNode = Me.DataFiltersNode.Find(aoFilter.Key)

    If loDataFilterNode Is Nothing Then
      loDataFilterNode = New FilterNode(Me.DataFiltersNode, aoFilter)

      loDataFilterNode.Key = aoFilter.Key
      loDataFilterNode.Expanded = False
      loDataFilterNode.IsDeletable = aoFilter.GeneratorID.Length = 0
      loDataFilterNode.IsEditable = True
      loDataFilterNode.ItemType = FilterNode.eItemType.DataFilter
      loDataFilterNode.Text = aoFilter.Name.GetValue
      UpdateNodeState(loDataFilterNode)

      Dim loMenuItem As New MenuItemVM

      loMenuItem.DisplayName = Norrilia.Languages.Strings.Copy
      loMenuItem.MenuCommand = Me.CopyFilter
      loMenuItem.Parameter = loDataFilterNode
      loDataFilterNode.ItemCommands.Add(loMenuItem)
      loMenuItem = New MenuItemVM
      loMenuItem.DisplayName = Norrilia.Languages.Strings.Delete
      loMenuItem.MenuCommand = Me.DeleteFilter
      loMenuItem.Parameter = loDataFilterNode
      loDataFilterNode.ItemCommands.Add(loMenuItem)
      loMenuItem = New MenuItemVM
      loMenuItem.DisplayName = Norrilia.Languages.Strings.Rename
      loMenuItem.MenuCommand = Me.RenameFilter
      loMenuItem.Parameter = loDataFilterNode
      loDataFilterNode.ItemCommands.Add(loMenuItem)
      Me.DataFiltersNode.Children.Add(loDataFilterNode)
      AddHandler loDataFilterNode.PropertyChanged, AddressOf TreeNodePropertyChangedHandler
    End If

    For Each loMachineProject As MachineProject In CurrentProject.MachineProjects
      Dim lsCategoryKey As String = ReaderUtils.CreateKey(FilterNode.eItemType.DataFilter.ToString, loMachineProject.Key)
      Dim loMachineNode As FilterNode = loDataFilterNode.Find(lsCategoryKey)

      If loMachineNode Is Nothing Then
        loMachineNode = New FilterNode(loDataFilterNode)
        loMachineNode.Key = lsCategoryKey
        loMachineNode.Text = MachineCategory.ToString(loMachineProject.Category)
        loDataFilterNode.Children.Add(loMachineNode)
      End If

      AddNodes(loMachineNode, loMachineProject.FilterLibrary.DataFilters.Item(aoFilter.Key), loMachineProject)
    Next

    Return loDataFilterNode
  End Function

  ''' <summary>Add required parameter nodes contained in a Filter object to its Node.</summary>
  ''' <remarks>Expects data filters.</remarks>
  Private Shared Sub AddNodes(aoParentNode As FilterNode, aoFilter As Norrilia.Common.DataFilter, aoMachine As MachineProject)
    'Remove non applicable child nodes
    For Each loNode As FilterNode In New CollectionReverseEnumerator(Of TreeNodeVMBase)(aoParentNode.Children)
      ' First drops children whose key is not among the filter's ApplicableItems, then adds a node
      ' for each applicable item that lacks one, so the children end up matching ApplicableItems
      ' while existing nodes are kept as they are.
      If Not aoFilter.ApplicableItems.Any(Function(item) item.Key = loNode.Key) Then
        aoParentNode.Children.Remove(loNode)
      End If
    Next
    'Add applicable child nodes
    For Each loFilter As Norrilia.Common.FilterBase In aoFilter.ApplicableItems
      ' SingleOrDefault throws when two children share a key, so keys must be unique within one
      ' parent.
      If aoParentNode.Children.SingleOrDefault(Function(item) item.Key = loFilter.Key) Is Nothing Then
        Dim loFilterNode As New FilterNode(aoParentNode, loFilter)

        ' aoMachine is Nothing for the project-level library node of an operation filter.
        ' Parameter nodes take their text from Variable and get no menu commands or rename
        ' handler.
        loFilterNode.MachineProject = aoMachine
        loFilterNode.Text = loFilter.Variable.ToString
        ' Select Case on GetType compares exact types, so a subclass of one of these filters
        ' matches no case and keeps the node's default ItemType. Byte and Int32 parameters both
        ' become list filters.
        Select Case loFilter.GetType
        Case GetType(ColdEdgeFilter)
          loFilterNode.ItemType = FilterNode.eItemType.ColdAreaFilter
        Case GetType(LocationFilter)
          loFilterNode.ItemType = FilterNode.eItemType.LocationFilter
        Case GetType(TimeFilter)
          loFilterNode.ItemType = FilterNode.eItemType.TimeFilter
        Case GetType(FilterParameterByte), GetType(FilterParameterInt32)
          loFilterNode.ItemType = FilterNode.eItemType.ListFilter
        Case GetType(FilterParameterSingle)
          loFilterNode.ItemType = FilterNode.eItemType.NumericFilter
        End Select
        aoParentNode.Children.Add(loFilterNode)
      End If
    Next
  End Sub

  ''' <summary>
  ''' An operation filter can exist under the same key in the project library and in any machine
  ''' library. Each library is paired with its machine, Nothing for the project, and visited project
  ''' first. The top node is built once, sorted into place, and given Copy, Delete and Rename. Each
  ''' library holding the key gets a child keyed CreateKey(filter key, "project") or
  ''' CreateKey(filter key, category name), titled "Common" or the category, and filled as below.
  ''' Libraries without the key get no child.
  ''' </summary>
  Private Function AddNode(aoFilter As Norrilia.Common.OperationFilter) As FilterNode
    Dim loOperationFilter As Norrilia.Common.OperationFilter = Nothing
    Dim loMenuItem As MenuItemVM

    Dim loFilterArray As New List(Of Tuple(Of FilterLibrary, MachineProject))
    loFilterArray.Add(New Tuple(Of FilterLibrary, MachineProject)(CurrentProject.FilterLibrary, Nothing))
    For Each loMachineProject As MachineProject In CurrentProject.MachineProjects
      loFilterArray.Add(New Tuple(Of FilterLibrary, MachineProject)(loMachineProject.FilterLibrary, loMachineProject))
    Next

    Dim loNode As FilterNode = Me.OperationFiltersNode.Find(aoFilter.Key)

    If loNode Is Nothing Then
      loNode = New FilterNode(Me.OperationFiltersNode, aoFilter)
      loNode.Key = aoFilter.Key
      loNode.Expanded = False
      loNode.IsDeletable = aoFilter.GeneratorID.Length = 0
      loNode.IsEditable = True
      loNode.ItemType = FilterNode.eItemType.OperationFilter
      loNode.Text = aoFilter.Name.GetValue
      UpdateNodeState(loNode)

      loMenuItem = New MenuItemVM
      loMenuItem.DisplayName = Norrilia.Languages.Strings.Copy
      loMenuItem.MenuCommand = Me.CopyFilter
      loMenuItem.Parameter = loNode
      loNode.ItemCommands.Add(loMenuItem)
      loMenuItem = New MenuItemVM
      loMenuItem.DisplayName = Norrilia.Languages.Strings.Delete
      loMenuItem.MenuCommand = Me.DeleteFilter
      loMenuItem.Parameter = loNode
      loNode.ItemCommands.Add(loMenuItem)
      loMenuItem = New MenuItemVM
      loMenuItem.DisplayName = Norrilia.Languages.Strings.Rename
      loMenuItem.MenuCommand = Me.RenameFilter
      loMenuItem.Parameter = loNode
      loNode.ItemCommands.Add(loMenuItem)
      Me.OperationFiltersNode.Children.Add(loNode)
      Me.OperationFiltersNode.Sort(loNode)
      AddHandler loNode.PropertyChanged, AddressOf TreeNodePropertyChangedHandler
    End If

    For Each loTuple As Tuple(Of FilterLibrary, MachineProject) In loFilterArray
      If loTuple.Item1.OperationFilters.TryGetValue(aoFilter.Key, loOperationFilter) Then
        Dim lsKey As String
        If loTuple.Item2 Is Nothing Then
          lsKey = ReaderUtils.CreateKey(aoFilter.Key, "project")
        Else
          lsKey = ReaderUtils.CreateKey(aoFilter.Key, loTuple.Item2.Category.ToString)
        End If

        'Add machine-node if not existing
        Dim loProjectNode As FilterNode = loNode.Find(lsKey)

        If loProjectNode Is Nothing Then
          loProjectNode = New FilterNode(loNode)
          loProjectNode.Key = lsKey
          If loTuple.Item2 Is Nothing Then
            loProjectNode.Text = "Common"
          Else
            loProjectNode.Text = MachineCategory.ToString(loTuple.Item2.Category)
          End If
          loNode.Children.Add(loProjectNode)
        End If

        'Generate data filter sub-nodes
        AddNodes(loProjectNode, loOperationFilter.DataFilter, loTuple.Item2)

        'Calibration filter selections
        For Each loFilter As Norrilia.Common.FunctionSelection In loOperationFilter.FunctionSelections
          ' One "Calibration" selection node per function selection, keyed by the selection's key
          ' converted to String and carrying the library's machine, which is Nothing at project
          ' level.
          Dim loFilterSelectionNode As FilterNode = loProjectNode.Find(CType(loFilter.Key, String))
          'Add node if not exists
          If loFilterSelectionNode Is Nothing Then
            loFilterSelectionNode = New FilterNode(loProjectNode, loFilter)
            loFilterSelectionNode.Key = CType(loFilter.Key, String)
            loFilterSelectionNode.MachineProject = loTuple.Item2
            loFilterSelectionNode.Text = "Calibration"
            loFilterSelectionNode.ItemType = FilterNode.eItemType.FunctionFilterSelection
            loProjectNode.Children.Add(loFilterSelectionNode)
          End If
        Next

        'Locations
        Dim loLocationNode As FilterNode = loProjectNode.Find(loOperationFilter.LocationFilters.Inclusion.Key)

        'Add node if not exists
        If loLocationNode Is Nothing Then
          loLocationNode = New FilterNode(loProjectNode, loOperationFilter.LocationFilters.Inclusion)
          loLocationNode.ItemType = FilterNode.eItemType.LocationFilter
          loLocationNode.MachineProject = loTuple.Item2
          loLocationNode.Text = Norrilia.Languages.Strings.Location
          loProjectNode.Children.Add(loLocationNode)
        End If
        'Exclusions
        Dim lsExclusionsKey As String = ReaderUtils.CreateKey(loProjectNode.Key, "exclusions")
        ' The key is derived from the library node key, for example CreateKey(CreateKey(filter
        ' key, "project"), "exclusions"), so each library gets its own group. The group's Filter
        ' is the whole LocationFilterCollection, which the exclusion create and delete paths read
        ' back.
        Dim loExclusionNode As FilterNode = loProjectNode.Find(lsExclusionsKey)

        'Add node if not exists
        If loExclusionNode Is Nothing Then
          loExclusionNode = New FilterNode(loProjectNode, loOperationFilter.LocationFilters)
          loExclusionNode.Key = lsExclusionsKey
          loExclusionNode.ItemType = FilterNode.eItemType.Undefined
          loExclusionNode.Text = Norrilia.Languages.Strings.Exclusions
          loExclusionNode.MachineProject = loTuple.Item2
          loMenuItem = New MenuItemVM
          loMenuItem.DisplayName = Norrilia.Languages.Strings.CreateExclusion
          loMenuItem.MenuCommand = Me.AddExclusionFilter
          loMenuItem.Parameter = loExclusionNode
          loExclusionNode.ItemCommands.Add(loMenuItem)
          loProjectNode.Children.Add(loExclusionNode)
        End If
        ' Each exclusion gets a node if it lacks one, and on every call the returned node is given
        ' this library's machine.
        For Each loFilter As LocationFilter In loOperationFilter.LocationFilters.Exclusions
          Dim loFilterNode As FilterNode = AddNode(loFilter, loExclusionNode)

          loFilterNode.MachineProject = loTuple.Item2
        Next

        'Time
        If loTuple.Item2 IsNot Nothing Then
          'Time filter must be applied to a fixed machine to calculate specific values
          Dim lsTimeKey As String = ReaderUtils.CreateKey(loProjectNode.Key, "time-filters")
          Dim loTimeNode As FilterNode = loProjectNode.Find(lsTimeKey)

          'Add node if not exists
          If loTimeNode Is Nothing Then
            loTimeNode = New FilterNode(loProjectNode, loOperationFilter.TimeFilters)
            loTimeNode.Key = lsTimeKey
            loTimeNode.ItemType = FilterNode.eItemType.Undefined
            loTimeNode.Text = Norrilia.Languages.Strings.Time
            loTimeNode.MachineProject = loTuple.Item2
            loMenuItem = New MenuItemVM
            loMenuItem.DisplayName = Norrilia.Languages.Strings.CreateTimeFilter
            loMenuItem.MenuCommand = Me.AddTimeFilter
            loMenuItem.Parameter = loTimeNode
            loTimeNode.ItemCommands.Add(loMenuItem)
            loProjectNode.Children.Add(loTimeNode)
          End If
          ' Time nodes, like exclusions, get MachineProject reassigned on every call, including
          ' nodes that already existed.
          For Each loFilter As TimeFilter In loOperationFilter.TimeFilters
            Dim loFilterNode As FilterNode = AddNode(loFilter, loTimeNode)

            loFilterNode.MachineProject = loTuple.Item2
          Next
        End If
      End If
    Next

    Return loNode
  End Function

  ''' <summary>
  ''' Override nodes are always deletable, and UpdateNodeState leaves them unchanged because it only
  ''' handles data and operation types. A machine child is added only for machine libraries that
  ''' already hold an override with this key; it is keyed CreateKey(node key, machine key) and shows
  ''' the parameters of that machine override's DataFilter.
  ''' </summary>
  Private Function AddNode(aoFilter As OverrideFilter) As FilterNode
    Dim loTargetFilter As OverrideFilter = Nothing
    Dim loNode As FilterNode = Me.OverrideFiltersNode.Find(aoFilter.Key)

    If loNode Is Nothing Then
      loNode = New FilterNode(Me.OverrideFiltersNode, aoFilter)
      loNode.Key = aoFilter.Key
      loNode.Expanded = False
      loNode.IsDeletable = True
      loNode.IsEditable = True
      loNode.ItemType = FilterNode.eItemType.OverrideFilter
      loNode.Text = aoFilter.Name.GetValue
      UpdateNodeState(loNode)

      Dim loMenuItem As New MenuItemVM
      loMenuItem.DisplayName = Norrilia.Languages.Strings.Copy
      loMenuItem.MenuCommand = Me.CopyFilter
      loMenuItem.Parameter = loNode
      loNode.ItemCommands.Add(loMenuItem)
      loMenuItem = New MenuItemVM
      loMenuItem.DisplayName = Norrilia.Languages.Strings.Delete
      loMenuItem.MenuCommand = Me.DeleteFilter
      loMenuItem.Parameter = loNode
      loNode.ItemCommands.Add(loMenuItem)
      loMenuItem = New MenuItemVM
      loMenuItem.DisplayName = Norrilia.Languages.Strings.Rename
      loMenuItem.MenuCommand = Me.RenameFilter
      loMenuItem.Parameter = loNode
      loNode.ItemCommands.Add(loMenuItem)
      Call Me.OverrideFiltersNode.Children.Add(loNode)
      AddHandler loNode.PropertyChanged, AddressOf TreeNodePropertyChangedHandler
    End If

    For Each loMachineProject As MachineProject In CurrentProject.MachineProjects
      If loMachineProject.FilterLibrary.OverrideFilters.TryGetValue(aoFilter.Key, loTargetFilter) Then
        Dim lsCategoryKey As String = ReaderUtils.CreateKey(loNode.Key, loMachineProject.Key)
        Dim loMachineNode As FilterNode = loNode.Find(lsCategoryKey)

        If loMachineNode Is Nothing Then
          loMachineNode = New FilterNode(loNode)
          loMachineNode.Key = lsCategoryKey
          loMachineNode.Text = MachineCategory.ToString(loMachineProject.Category)
          Call loNode.Children.Add(loMachineNode)
        End If
        AddNodes(loMachineNode, loTargetFilter.DataFilter, loMachineProject)
      End If
    Next

    Return loNode
  End Function

  ''' <summary>
  ''' Returns the existing child with this key when there is one. Only filters flagged IsExclusion
  ''' get the Delete and Rename commands and the rename handler. Callers set MachineProject on the
  ''' returned node.
  ''' </summary>
  Private Function AddNode(aoFilter As LocationFilter, aoParentNode As FilterNode) As FilterNode
    Dim loNode As FilterNode = aoParentNode.Find(aoFilter.Key)

    If loNode Is Nothing Then
      loNode = New FilterNode(aoParentNode, aoFilter)

      loNode.Key = aoFilter.Key
      loNode.IsDeletable = True
      loNode.IsEditable = True
      loNode.Text = aoFilter.Name.GetValue
      loNode.ItemType = FilterNode.eItemType.LocationFilter

      If aoFilter.IsExclusion.GetValue Then
        Dim loMenuItem As New MenuItemVM

        loMenuItem.DisplayName = Norrilia.Languages.Strings.Delete
        loMenuItem.MenuCommand = DeleteFilter
        loMenuItem.Parameter = loNode
        loNode.ItemCommands.Add(loMenuItem)
        loMenuItem = New MenuItemVM
        loMenuItem.DisplayName = Norrilia.Languages.Strings.Rename
        loMenuItem.MenuCommand = Me.RenameFilter
        loMenuItem.Parameter = loNode
        loNode.ItemCommands.Add(loMenuItem)
        AddHandler loNode.PropertyChanged, AddressOf TreeNodePropertyChangedHandler
      End If

      aoParentNode.Children.Add(loNode)

    End If
    Return loNode
  End Function

  ''' <summary>
  ''' Works like the location overload, except that every time filter gets Delete and Rename and the
  ''' rename handler is attached before the node joins its parent.
  ''' </summary>
  Private Function AddNode(aoFilter As TimeFilter, aoParentNode As FilterNode) As FilterNode
    Dim loNode As FilterNode = aoParentNode.Find(aoFilter.Key)

    If loNode Is Nothing Then
      loNode = New FilterNode(aoParentNode, aoFilter)

      loNode.Key = aoFilter.Key
      loNode.IsDeletable = True
      loNode.IsEditable = True
      loNode.Text = aoFilter.Name.GetValue
      loNode.ItemType = FilterNode.eItemType.TimeFilter

      Dim loMenuItem As New MenuItemVM
      loMenuItem.DisplayName = Norrilia.Languages.Strings.Delete
      loMenuItem.MenuCommand = Me.DeleteFilter
      loMenuItem.Parameter = loNode
      loNode.ItemCommands.Add(loMenuItem)
      loMenuItem = New MenuItemVM
      loMenuItem.DisplayName = Norrilia.Languages.Strings.Rename
      loMenuItem.MenuCommand = Me.RenameFilter
      loMenuItem.Parameter = loNode
      loNode.ItemCommands.Add(loMenuItem)
      AddHandler loNode.PropertyChanged, AddressOf TreeNodePropertyChangedHandler
      aoParentNode.Children.Add(loNode)
    End If

    Return loNode
  End Function

  ''' <summary>
  ''' Used for calibration functions under a machine type node. DeleteFilter_Execute removes these
  ''' from the Paver library by key, and TreeNodePropertyChangedHandler renames them there.
  ''' </summary>
  Private Function AddNode(aoFilter As FunctionFilter, aoParentNode As FilterNode) As FilterNode
    Dim loNode As FilterNode = aoParentNode.Find(aoFilter.Key)

    If loNode Is Nothing Then
      loNode = New FilterNode(aoParentNode, aoFilter)

      loNode.Key = aoFilter.Key
      loNode.IsDeletable = True
      loNode.IsEditable = True
      loNode.Text = aoFilter.Name.GetValue
      loNode.ItemType = FilterNode.eItemType.FunctionFilter

      Dim loMenuItem As New MenuItemVM
      loMenuItem.DisplayName = Norrilia.Languages.Strings.Delete
      loMenuItem.MenuCommand = Me.DeleteFilter
      loMenuItem.Parameter = loNode
      loNode.ItemCommands.Add(loMenuItem)
      loMenuItem = New MenuItemVM
      loMenuItem.DisplayName = Norrilia.Languages.Strings.Rename
      loMenuItem.MenuCommand = Me.RenameFilter
      loMenuItem.Parameter = loNode
      loNode.ItemCommands.Add(loMenuItem)
      AddHandler loNode.PropertyChanged, AddressOf TreeNodePropertyChangedHandler
      aoParentNode.Children.Add(loNode)
    End If

    Return loNode
  End Function

  ''' <summary>
  ''' Copies the selected data filter, names it after the node text plus the localized copy suffix,
  ''' and adds it through FilterLibraries.AddFilter. Because AddNode reuses any node with the same
  ''' key, the node returned here is the same whether or not a collection handler built it first.
  ''' </summary>
  Private Sub CopyDataFilter()
    Dim loSourceDataFilter As Norrilia.Common.DataFilter = CType(SelectedNode.Filter, Norrilia.Common.DataFilter)
    Dim loCopy As Norrilia.Common.DataFilter = loSourceDataFilter.Copy

    Call loCopy.Name.SetValue(SelectedNode.Text + Norrilia.Languages.Strings.CopySuffix)
    Me.FilterLibraries.AddFilter(loCopy, CurrentProject.MachineProjects)
    Dim loNode As FilterNode = AddNode(loCopy)

    loNode.EditRequested = True
    loNode.Expanded = True
    Me.SelectedNode = loNode
  End Sub

  ''' <summary>
  ''' The copy returned by Copy(True) supplies the key passed to each machine's Copy, and each of
  ''' those copies is made from that machine's version of the source. The machine copies are added
  ''' first, so AddNode, which runs after the suppressed project add, finds the key in every library
  ''' and builds all the per-library children.
  ''' </summary>
  Private Sub CopyOperationFilter()
    Dim loSourceOperationFilter As Norrilia.Common.OperationFilter = CType(SelectedNode.Filter, Norrilia.Common.OperationFilter)
    Dim loCopiedOperationFilter As Norrilia.Common.OperationFilter = loSourceOperationFilter.Copy(True)

    Call loCopiedOperationFilter.Name.SetValue(Me.SelectedNode.Text + Norrilia.Languages.Strings.CopySuffix)

    For Each loMachine As MachineProject In Me.CurrentProject.MachineProjects
      Dim loFilterCopy As Norrilia.Common.OperationFilter = loMachine.FilterLibrary.OperationFilters.Item(loSourceOperationFilter.Key).Copy(loCopiedOperationFilter.Key)

      Call loMachine.FilterLibrary.OperationFilters.Add(loFilterCopy)
    Next

    Me.IgnoreModelEvents = True
    Call Me.CurrentProject.FilterLibrary.OperationFilters.Add(loCopiedOperationFilter)
    Me.IgnoreModelEvents = False
    Dim loNode As FilterNode = AddNode(loCopiedOperationFilter)

    loNode.EditRequested = True
    loNode.Expanded = True
    Me.SelectedNode = loNode
  End Sub

  ''' <summary>
  ''' The project copy is a new OverrideFilter carrying only the new name; the content comes from
  ''' each machine's override, copied under the new filter's key. As with operation filters, the
  ''' machine copies are added before the suppressed project add so that AddNode finds them.
  ''' </summary>
  Private Sub CopyOverrideFilter()
    Dim loSourceOverrideFilter As Norrilia.Common.OverrideFilter = CType(SelectedNode.Filter, Norrilia.Common.OverrideFilter)
    Dim loCopiedOverrideFilter As New Norrilia.Common.OverrideFilter

    Call loCopiedOverrideFilter.Name.SetValue(Me.SelectedNode.Text + Norrilia.Languages.Strings.CopySuffix)

    For Each loMachine As MachineProject In Me.CurrentProject.MachineProjects
      Dim loFilterCopy As Norrilia.Common.OverrideFilter = loMachine.FilterLibrary.OverrideFilters.Item(loSourceOverrideFilter.Key).Copy(loCopiedOverrideFilter.Key)

      Call loMachine.FilterLibrary.OverrideFilters.Add(loFilterCopy)
    Next

    Me.IgnoreModelEvents = True
    Call Me.CurrentProject.FilterLibrary.OverrideFilters.Add(loCopiedOverrideFilter)
    Me.IgnoreModelEvents = False
    Dim loNode As FilterNode = AddNode(loCopiedOverrideFilter)

    loNode.EditRequested = True
    loNode.Expanded = True
    Me.SelectedNode = loNode
  End Sub

  ''' <remarks>Used by external caller.</remarks>
  Public Overrides Sub Refresh()
      ' Refreshes the open editor, then reconciles the tree with the model; CreateNavigation also
      ' restores the selection by key.
      Me.SelectedFilterVM?.Refresh()
      CreateNavigation()
  End Sub
End Class
