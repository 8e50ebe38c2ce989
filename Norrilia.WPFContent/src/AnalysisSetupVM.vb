' View model that mirrors a project's analysis settings for binding: machine categories that have
' processed files appear as checkable items, filter groups appear as a two-level tree of folders
' and groups, and override filters appear as a list that starts with a none entry. Edits made
' through the bound properties and item handlers are written straight into the project's settings
' model. Changes in the project's filter library rebuild the view through UpdateData or
' UpdateOverrideFilters. The constructor fills everything before it subscribes to library events,
' and ClearData detaches those subscriptions and drops the project.
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.UI.Win

Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Readers
Imports Norrilia.Reports
Imports System.Collections.ObjectModel

Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.TreeListView
Imports System.Windows

Public NotInheritable Class AnalysisSetupVM
    Inherits ContentVM

#Region " Properties "

#Region " Model "

    ''' <summary>
    ''' Set once in the constructor through its backing field; every write-back in this class goes
    ''' into this settings object.
    ''' </summary>
    Private ReadOnly Property Model As ProjectAnalysisSettings

#End Region

#Region " Project "

    Private Property CurrentProject As Project

#End Region

#Region " Override Filters "

    ''' <summary>
    ''' The first entry is the none item with an empty value; UpdateOverrideFilters keeps items with
    ''' empty values, so the list is never empty when it calls First.
    ''' </summary>
    Private ReadOnly _OverrideFilters As ObservableCollection(Of ListItem(Of String))

    Public ReadOnly Property OverrideFilters As ObservableCollection(Of ListItem(Of String))
        Get
            Return _OverrideFilters
        End Get
    End Property

#End Region

#Region " Navigation "

    ''' <summary>
    ''' One node per filter group folder, keyed by the folder key; each folder's children are filter
    ''' group nodes keyed by group key.
    ''' </summary>
    Private ReadOnly _Navigation As New ObservableCollection(Of TreeNodeVMBase)

    Public ReadOnly Property Navigation As ObservableCollection(Of TreeNodeVMBase)
        Get
            Return _Navigation
        End Get
    End Property

#End Region

#Region " Machine Filter "

    ''' <summary>
    ''' Holds only categories whose machine project has at least one processed file, as kept by
    ''' UpdateData.
    ''' </summary>
    Private ReadOnly _Machines As New ObservableItemCollection(Of CheckedListItem(Of eMachineCategory))

    Public ReadOnly Property Machines As ObservableItemCollection(Of CheckedListItem(Of eMachineCategory))
        Get
            Return _Machines
        End Get
    End Property

#End Region

#Region " Temporary Fields "

    ''' <summary>
    ''' True while UpdateData rebuilds the tree, so node property changes made during the rebuild do
    ''' not rewrite SelectedFilterGroups from a half-built tree.
    ''' </summary>
    Private Property IgnoreViewModelEvents As Boolean

#End Region

#Region " Binding Properties "

#Region " Filters "

    Private mUseSelectedFilters As Boolean

    Public Property UseSelectedFilters As Boolean
        Get
            Return mUseSelectedFilters
        End Get
        Set(ByVal value As Boolean)
            ' The model is written only when SetProperty returns true, so UpdateData assigning an
            ' unchanged value writes nothing back.
            If SetProperty(Of Boolean)(mUseSelectedFilters, value, "UseSelectedFilters") Then
                Model.UseCurrentSelections.SetValue(value)
            End If
        End Set
    End Property

    Private mUseOthersFilters As Boolean

    Public Property UseOthersFilters As Boolean
        Get
            Return mUseOthersFilters
        End Get
        Set(ByVal value As Boolean)
            If SetProperty(Of Boolean)(mUseOthersFilters, value, "UseOthersFilters") Then
                Model.UseCustomSelections.SetValue(value)
            End If
        End Set
    End Property

    Private mSelectedNode As TreeNodeVMBase

    Public Property SelectedNode As TreeNodeVMBase
        Get
            Return mSelectedNode
        End Get
        Set(ByVal value As TreeNodeVMBase)
            SetProperty(Of TreeNodeVMBase)(mSelectedNode, value, "SelectedNode")
        End Set
    End Property

    Private mSelectedOverrideFilter As ListItem(Of String)

    Public Property SelectedOverrideFilter As ListItem(Of String)
        Get
            Return mSelectedOverrideFilter
        End Get
        Set(ByVal value As ListItem(Of String))
            If SetProperty(Of ListItem(Of String))(mSelectedOverrideFilter, value, "SelectedOverrideFilter") Then
                ' A cleared selection is stored as an empty string, the same value as the none
                ' item, which UpdateOverrideFilters reads as no selection.
                If value Is Nothing Then
                    Model.SelectedOverrideFilter.SetValue("")
                Else
                    Model.SelectedOverrideFilter.SetValue(value.Value)
                End If
            End If
        End Set
    End Property

#End Region

#End Region

#End Region

#Region " Event Handlers "

#Region " Machine Filters "

    ''' <summary>
    ''' Any property change on any item rebuilds the whole list of checked categories and replaces
    ''' SelectedMachines with it; for example, with three items of which the second and third are
    ''' checked, the model gets just those two.
    ''' </summary>
    Private Sub MachinesItemChangedHandler(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Dim lList As New List(Of eMachineCategory)(Machines.Count)

        For Each lItem As CheckedListItem(Of eMachineCategory) In Machines
            If lItem.Checked Then
                lList.Add(lItem.Value)
            End If
        Next
        Model.SelectedMachines.SetValues(lList.ToArray)
    End Sub
#End Region
#Region " Filter Groups "

    Private Sub FilterGroupCheckedChangedHandler(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If IgnoreViewModelEvents Then
            Return
        End If

        ' The group count only sizes the list; the keys come from the tree.
        Dim lList As New List(Of String)(CurrentProject.FilterLibrary.Groups.Count)

        ' Only folder children are read, so folder nodes' own check state is never stored; a
        ' checked null group node is stored by its key like any other.
        For Each lFolder As TreeNodeVMBase In Navigation
            For Each lNode As TreeNodeVMBase In lFolder.Children
                If lNode.IsChecked.GetValueOrDefault Then
                    lList.Add(lNode.Key)
                End If
            Next
        Next

        Model.SelectedFilterGroups.SetValues(lList.ToArray)
    End Sub

    ''' <summary>
    ''' Folder or group structure changes rebuild the whole view, including machines and override
    ''' filters.
    ''' </summary>
    Private Sub FilterGroupFoldersChangedHandler(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        UpdateData()
    End Sub

    Private Sub FilterGroupFolderChangedHandler(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only a rename changes what the tree shows for a folder, so other property changes are
        ' ignored.
        If e.PropertyName = "Name" Then
            UpdateData()
        End If
    End Sub

    Private Sub FilterGroupCollectionChangedHandler(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        UpdateData()
    End Sub

    Private Sub FilterGroupChangedHandler(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' FolderID matters because UpdateData places each group under the folder whose key matches
        ' it.
        If e.PropertyName = "Name" OrElse e.PropertyName = "FolderID" Then
            UpdateData()
        End If
    End Sub

#End Region
#Region " Override Filters "

    ''' <summary>
    ''' Takes no arguments, so it is attached to ItemNameChanged through relaxed delegate
    ''' conversion.
    ''' </summary>
    Private Sub OverrideFilterNameChangedHandler()
        UpdateOverrideFilters()
    End Sub

    Private Sub OverrideFiltersCollectionChangedHandler(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        UpdateOverrideFilters()
    End Sub

#End Region

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Model must be set and the none item added before UpdateData, because the setters write into
    ''' Model and UpdateOverrideFilters falls back to the first item; library handlers are attached
    ''' only after this first fill.
    ''' </summary>
    Public Sub New(ByVal aoProject As Project)
        CurrentProject = aoProject
        _Model = CurrentProject.ProjectAnalysisSettings
        _OverrideFilters = New ObservableCollection(Of ListItem(Of String))
        OverrideFilters.Add(New ListItem(Of String)(Strings.NoneItem, String.Empty))
        UpdateData()

        AddHandler CurrentProject.FilterLibrary.GroupFolders.CollectionChanged, AddressOf FilterGroupFoldersChangedHandler
        AddHandler CurrentProject.FilterLibrary.GroupFolders.PropertyChanged, AddressOf FilterGroupFolderChangedHandler
        AddHandler CurrentProject.FilterLibrary.Groups.CollectionChanged, AddressOf FilterGroupCollectionChangedHandler
        AddHandler CurrentProject.FilterLibrary.Groups.PropertyChanged, AddressOf FilterGroupChangedHandler

        AddHandler CurrentProject.FilterLibrary.OverrideFilters.CollectionChanged, AddressOf OverrideFiltersCollectionChangedHandler
        AddHandler CurrentProject.FilterLibrary.OverrideFilters.ItemNameChanged, AddressOf OverrideFilterNameChangedHandler
    End Sub

#End Region
#Region " Methods "

    Public Sub UpdateData()
        UseOthersFilters = Model.UseCustomSelections.GetValue
        UseSelectedFilters = Model.UseCurrentSelections.GetValue

        ' Detached while Checked is set below; otherwise each change would replace
        ' SelectedMachines with the partial checks seen so far and lose the later items' stored
        ' selections.
        RemoveHandler Machines.ItemPropertyChanged, AddressOf MachinesItemChangedHandler

        ' Items are removed inside this loop, which walks Machines through the reverse enumerator.
        For Each lItem As CheckedListItem(Of eMachineCategory) In New CollectionReverseEnumerator(Of CheckedListItem(Of eMachineCategory))(Machines)
            Dim lMachineProject As MachineProject = CurrentProject.MachineProjects.ItemByCategory(lItem.Value)

            If (lMachineProject Is Nothing) OrElse (lMachineProject.ProcessedFiles.Count = 0) Then
                ' The bound collection is changed on the UI thread; off that thread, Invoke runs
                ' the change there and waits, so the item is in place before the lines that follow
                ' use it.
                If Application.Current.Dispatcher.CheckAccess Then
                    RemoveMachineListItem(lItem)
                Else
                    Application.Current.Dispatcher.Invoke(New Action(Of CheckedListItem(Of eMachineCategory))(AddressOf RemoveMachineListItem), lItem)
                End If
            End If
        Next

        For Each lItemProject As MachineProject In CurrentProject.MachineProjects.Where(Function(item) item.ProcessedFiles.Count > 0)
            Dim lMachine As eMachineCategory = lItemProject.Category
            ' SingleOrDefault throws if two items share a category; items are added only when none
            ' is found.
            Dim lItem As CheckedListItem(Of eMachineCategory) = Machines.SingleOrDefault(Function(item) item.Value = lMachine)

            If lItem Is Nothing Then
                lItem = New CheckedListItem(Of eMachineCategory)(MachineCategory.ToString(lItemProject.Category), lItemProject.Category)
                If Application.Current.Dispatcher.CheckAccess Then
                    AddMachineListItem(lItem)
                Else
                    Application.Current.Dispatcher.Invoke(New Action(Of CheckedListItem(Of eMachineCategory))(AddressOf AddMachineListItem), lItem)
                End If
            End If

            ' Check state is reloaded from the model for every item, existing or new.
            If Model.SelectedMachines.Contains(lItem.Value) Then
                lItem.Checked = True
            Else
                lItem.Checked = False
            End If
        Next

        AddHandler Machines.ItemPropertyChanged, AddressOf MachinesItemChangedHandler

        UpdateOverrideFilters()

        IgnoreViewModelEvents = True

        ' The null filter group goes first and is placed like any other group, under the folder
        ' its FolderID names.
        Dim lGroups As New List(Of FilterGroup)(1 + CurrentProject.FilterLibrary.Groups.Count)

        lGroups.Add(CurrentProject.FilterLibrary.NullFilterGroup)
        lGroups.AddRange(CurrentProject.FilterLibrary.Groups)

        For Each lFolder As TreeNodeVMBase In New CollectionReverseEnumerator(Of TreeNodeVMBase)(Navigation)
            ' A folder gone from the library is dropped together with its child nodes.
            If Not CurrentProject.FilterLibrary.GroupFolders.Contains(lFolder.Key) Then
                Navigation.Remove(lFolder)
            End If
        Next

        For Each lItem As FilterGroupFolder In CurrentProject.FilterLibrary.GroupFolders
            Dim lFolderVM As TreeNodeVMBase = Navigation.SingleOrDefault(Function(item) item.Key = lItem.Key)
            Dim lMainNode As TreeNodeVMBase

            If lFolderVM Is Nothing Then
                lFolderVM = New TreeNodeVMBase()
                lFolderVM.CheckboxIsEnabled = True
                lFolderVM.CheckboxVisibility = Visibility.Visible
                lFolderVM.Key = lItem.Key
                lFolderVM.Text = lItem.Name.GetValue
                Navigation.Add(lFolderVM)
                ' Subscribed only when the folder node is created, so each folder node is attached
                ' once.
                AddHandler lFolderVM.Children.ItemPropertyChanged, AddressOf FilterGroupCheckedChangedHandler
            End If

            For Each lNode As TreeNodeVMBase In New CollectionReverseEnumerator(Of TreeNodeVMBase)(lFolderVM.Children)
                ' Drops nodes whose group no longer exists in the library.
                If lGroups.Any(Function(item) item.Key = lNode.Key) = False Then
                    lFolderVM.Children.Remove(lNode)
                End If
            Next

            For Each lGroup As FilterGroup In lGroups
                lMainNode = lFolderVM.Children.SingleOrDefault(Function(item) item.Key = lGroup.Key)

                ' A group that moved from folder A to folder B has its node removed while A is
                ' processed and a new node created under B, with its check state read again from
                ' the model.
                If lGroup.FolderID.GetValue = lItem.Key Then
                    If lMainNode Is Nothing Then
                        lMainNode = New TreeNodeVMBase()
                        lMainNode.CheckboxIsEnabled = True
                        lMainNode.CheckboxVisibility = Visibility.Visible
                        lMainNode.Key = lGroup.Key
                        lMainNode.Text = lGroup.Name
                        ' Check state comes from the model only when the node is created; an
                        ' existing node keeps its current IsChecked.
                        lMainNode.IsChecked = Model.SelectedFilterGroups.Contains(lGroup.Key)
                        lFolderVM.Children.Add(lMainNode)
                    Else
                        lMainNode.Text = lGroup.Name
                    End If
                ElseIf lMainNode IsNot Nothing Then
                    lFolderVM.Children.Remove(lMainNode)
                End If

            Next
        Next

        IgnoreViewModelEvents = False
    End Sub

    ''' <summary>
    ''' Syncs the list with the library: stale entries go, new ones are added and names refresh,
    ''' then the stored selection is restored.
    ''' </summary>
    Public Sub UpdateOverrideFilters()
        For Each lItem As ListItem(Of String) In New CollectionReverseEnumerator(Of ListItem(Of String))(OverrideFilters)
            ' Items with empty values, such as the none item, are always kept.
            If (String.IsNullOrEmpty(lItem.Value) = False) AndAlso (CurrentProject.FilterLibrary.OverrideFilters.Contains(lItem.Value) = False) Then
                OverrideFilters.Remove(lItem)
            End If
        Next

        For Each lItemModel As OverrideFilter In CurrentProject.FilterLibrary.OverrideFilters
            Dim lItem As ListItem(Of String) = OverrideFilters.SingleOrDefault(Function(item) item.Value = lItemModel.Key)

            If lItem Is Nothing Then
                lItem = New ListItem(Of String)(lItemModel.Name.GetValue, lItemModel.Key)
                OverrideFilters.Add(lItem)
            Else
                lItem.Text = lItemModel.Name.GetValue
            End If
        Next

        ' If the stored key "K" was removed from the library, its item is gone, the lookup gives
        ' Nothing and the setter stores an empty string; the check below then selects the first
        ' item.
        If Model.SelectedOverrideFilter.Length > 0 Then
            SelectedOverrideFilter = OverrideFilters.SingleOrDefault(Function(item) item.Value = Model.SelectedOverrideFilter.GetValue)
        End If

        If SelectedOverrideFilter Is Nothing Then
            ' First throws on an empty list; the kept none item prevents that.
            SelectedOverrideFilter = OverrideFilters.First
        End If

    End Sub

    ''' <summary>
    ''' Machines and OverrideFilters keep their items; only the tree is cleared, and with the
    ''' library handlers detached no further library change refreshes this instance.
    ''' </summary>
    Public Overrides Sub ClearData()
        Navigation.Clear()

        If CurrentProject IsNot Nothing Then
            RemoveHandler CurrentProject.FilterLibrary.GroupFolders.CollectionChanged, AddressOf FilterGroupFoldersChangedHandler
            RemoveHandler CurrentProject.FilterLibrary.GroupFolders.PropertyChanged, AddressOf FilterGroupFolderChangedHandler
            RemoveHandler CurrentProject.FilterLibrary.Groups.CollectionChanged, AddressOf FilterGroupCollectionChangedHandler
            RemoveHandler CurrentProject.FilterLibrary.Groups.PropertyChanged, AddressOf FilterGroupChangedHandler
            RemoveHandler CurrentProject.FilterLibrary.OverrideFilters.CollectionChanged, AddressOf OverrideFiltersCollectionChangedHandler
            RemoveHandler CurrentProject.FilterLibrary.OverrideFilters.ItemNameChanged, AddressOf OverrideFilterNameChangedHandler
            RemoveHandler Machines.ItemPropertyChanged, AddressOf MachinesItemChangedHandler
        End If
        CurrentProject = Nothing
    End Sub

#Region " Helper Methods "

    ''' <summary>
    ''' Wraps the removal as a one-argument method so it can be passed to the dispatcher as an
    ''' Action.
    ''' </summary>
    Private Sub RemoveMachineListItem(ByVal aItem As CheckedListItem(Of eMachineCategory))
        Machines.Remove(aItem)
    End Sub

    ''' <summary>
    ''' Wraps the addition as a one-argument method so it can be passed to the dispatcher as an
    ''' Action.
    ''' </summary>
    Private Sub AddMachineListItem(ByVal aItem As CheckedListItem(Of eMachineCategory))
        Machines.Add(aItem)
    End Sub
#End Region

#End Region

End Class
