' A dialog window and its view model let the user manage a project's filter groups and group
' folders, choosing between filter name template generators, editing a working copy of the group
' library and committing it on accept. The window takes its view model from DataContext, attaches
' to the group list's delete-confirmation events and answers them with message boxes through a
' ByRef flag. The view model follows the selected generator's working library, re-subscribes to
' its change events whenever the selection or its groups change, and recomputes whether the
' working copy differs from the project's library to enable Accept. FilterListItem is the tree
' node for folders and groups, holding edit, selection and expansion state and a Rename command.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Norrilia.Common
Imports LORDATIX

''' <summary>
''' Window whose logic lives in a FilterGroupManagerVM supplied through DataContext; neither button
''' handler commits anything, both only close the window.
''' </summary>
Public NotInheritable Class FilterGroupManager
    Inherits LORDATIX.UI.Win.WPFDialogWindow

#Region " Constructors "

    Public Sub New()
        Me.InitializeComponent()
        ' The view model is not passed in; it is picked up from DataContext so the confirmation
        ' handlers can be attached and detached as the context changes.
        AddHandler Me.DataContextChanged, AddressOf Me.FilterGroupManager_DataContextChanged
    End Sub

#End Region

#Region " Properties "

    Private Property ViewModel As FilterGroupManagerVM

#End Region

#Region " Event Handlers "

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub FilterGroupManager_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        ' On a cleared DataContext the handlers are taken off the view model held since the last
        ' change before the reference is dropped, so the view model's events no longer hold
        ' delegates that point back at this window.
        If (e.NewValue Is Nothing) Then
            RemoveHandler ViewModel.GroupListVM.ConfirmFolderDelete, AddressOf Me.ViewModel_ConfirmFolderDelete
            RemoveHandler ViewModel.GroupListVM.ConfirmGroupDelete, AddressOf Me.ViewModel_ConfirmGroupDelete
            ViewModel = Nothing
        Else
            ' DataContext must be a FilterGroupManagerVM; any other non-null value makes
            ' DirectCast throw.
            ViewModel = DirectCast(e.NewValue, FilterGroupManagerVM)
            AddHandler ViewModel.GroupListVM.ConfirmFolderDelete, AddressOf Me.ViewModel_ConfirmFolderDelete
            AddHandler ViewModel.GroupListVM.ConfirmGroupDelete, AddressOf Me.ViewModel_ConfirmGroupDelete
        End If

    End Sub

    ''' <summary>
    ''' The ByRef flag is the reply to the group list: it ends True only when the user clicks Yes,
    ''' and passing Me makes the box owned by this dialog.
    ''' </summary>
    Private Sub ViewModel_ConfirmGroupDelete(ByVal asName As String, ByRef abConfirmed As Boolean)
        Dim loResult As MessageBoxResult = MessageBox.Show(Me,
                                                           String.Format(Globalization.CultureInfo.CurrentCulture, "Delete group '{0}'?", asName),
                                                           "Confirm delete",
                                                           MessageBoxButton.YesNo,
                                                           MessageBoxImage.Warning)
        abConfirmed = (loResult = Windows.MessageBoxResult.Yes)
    End Sub

    Private Sub ViewModel_ConfirmFolderDelete(ByVal asName As String, ByVal abIsEmpty As Boolean, ByRef abConfirmed As Boolean)
        Dim loResult As MessageBoxResult
        Dim lsText As String
        ' The emptiness flag only changes the wording; for a folder "Soils" that still holds
        ' groups the text reads "Delete folder 'Soils' and its groups?".
        If (abIsEmpty) Then
            lsText = String.Format(Globalization.CultureInfo.CurrentCulture, "Delete folder '{0}'?", asName)
        Else
            lsText = String.Format(Globalization.CultureInfo.CurrentCulture, "Delete folder '{0}' and its groups?", asName)
        End If
        loResult = MessageBox.Show(Me,
                                   lsText,
                                   "Confirm delete",
                                   MessageBoxButton.YesNo,
                                   MessageBoxImage.Warning)
        ' No or closing the box both leave the flag False.
        abConfirmed = (loResult = Windows.MessageBoxResult.Yes)
    End Sub

    Private Sub Button_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.ViewModel.AddFolder_Execute()
        ' Queued at ApplicationIdle so it runs after the pending layout and render work for the
        ' new folder's item, rather than before the tree view shows the addition.
        Windows.Application.Current.Dispatcher.BeginInvoke(New Action(AddressOf ucList.FocusTreeView), Windows.Threading.DispatcherPriority.ApplicationIdle)
    End Sub

#End Region

End Class


Public NotInheritable Class FilterGroupManagerVM
    Inherits LORDATIX.ObservableObject

#Region " Fields "

    Private mChanged As Boolean

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Shared core of the public constructors: the given generator ID is tried first, then the
    ''' workspace's saved ID, then the first generator in the list.
    ''' </summary>
    Private Sub New(ByVal aoProject As Project,
                    ByVal aiGeneratorID As String)
        MyBase.New()
        Project = aoProject
        ExistingLibrary = aoProject.FilterLibrary
        ' The group list must exist before a generator is selected, because the
        ' SelectedGeneratorVM setter calls UpdateGroupList, which assigns GroupListVM.Library, and
        ' ExistingLibrary must be set because CheckForChanges reads it.
        Me.GroupListVM = New FilterGroupListVM()

        Dim loViewModels As New ObjectModel.Collection(Of FilterNameTemplateVM)
        loViewModels.Add(New FilterNameTemplateNoneVM(aoProject))
        loViewModels.Add(New FilterNameTemplateAashtoVM(aoProject))
        Me.GeneratorViewModels = New ObjectModel.ReadOnlyCollection(Of FilterNameTemplateVM)(loViewModels)
        ' Every generator is wired, not just the selected one; the handler always rebuilds from
        ' SelectedGeneratorVM, whatever the sender.
        For Each loVM As FilterNameTemplateVM In Me.GeneratorViewModels
            AddHandler loVM.GroupsChanged, AddressOf Me.GeneratorVM_GroupsChanged
        Next
        ' A Nothing ID matches no generator and falls through; SingleOrDefault throws if two
        ' generators share the ID.
        Me.SelectedGeneratorVM = Me.GeneratorViewModels.SingleOrDefault(Function(aoItem As FilterNameTemplateVM) aoItem.ID = aiGeneratorID) 'NOTE: Setter updates group list
        If (Me.SelectedGeneratorVM Is Nothing) Then
            Me.SelectedGeneratorVM = Me.GeneratorViewModels.SingleOrDefault(Function(aoItem As FilterNameTemplateVM) aoItem.ID = Workspace.Options.SelectedFilterGeneratorID)
        End If
        If (Me.SelectedGeneratorVM Is Nothing) Then
            Me.SelectedGeneratorVM = Me.GeneratorViewModels.FirstOrDefault
        End If

    End Sub

    Public Sub New(ByVal aoProject As Project)
        Me.New(aoProject, Workspace.Options.SelectedFilterGeneratorID)
    End Sub

    Public Sub New(ByVal aoProject As Project,
                   ByVal aoFilter As OperationFilter)
        ' A Nothing filter gives a Nothing ID, so selection falls back to the workspace option.
        Me.New(aoProject, aoFilter?.GeneratorID)
    End Sub

    Public Sub New(ByVal aoProject As Project,
                   ByVal aoGroup As FilterGroup)
        ' With a Nothing group the whole ?. chain yields Nothing, and the later ExpandFolder call
        ' returns at once for it.
        Me.New(aoProject, aoGroup?.GeneratorID.GetValue())
        ' Runs after the core constructor has filled the group list, so the folder items already
        ' exist to be expanded.
        ExpandFolder(aoGroup?.FolderID.GetValue())
        Me.SelectedGeneratorVM.EditGroup(aoGroup?.Key)
    End Sub

#End Region

#Region " Properties "

    Private Property Changed As Boolean
        Get
            Return Me.mChanged
        End Get
        Set(value As Boolean)
            ' The library handlers stay attached, so later edits still reach CheckForChanges.
            If (value <> Me.mChanged) Then
                Me.mChanged = value
                ' Only the False-to-True transition raises here; CheckForChanges raises
                ' CanExecuteChanged itself after every recomputation.
                If (Me.Changed = True) Then
                    Me.Accept.RaiseCanExecuteChanged()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The project's library as it was at construction, compared against the working copy to decide
    ''' whether Accept is enabled.
    ''' </summary>
    Private ReadOnly Property ExistingLibrary As FilterLibrary

    Private ReadOnly Property Project As Project

    Public ReadOnly Property GeneratorViewModels As ObjectModel.ReadOnlyCollection(Of FilterNameTemplateVM)

    ''' <summary>
    ''' Re-read on each access, so it switches with the selected generator; this is why
    ''' UpdateGroupList detaches and reattaches its handlers.
    ''' </summary>
    Private ReadOnly Property ProjectLibraryChanges As FilterLibrary
        Get
            Return Me.SelectedGeneratorVM.LibraryChanges.ProjectLibrary
        End Get
    End Property

    Private moGroupListVM As FilterGroupListVM
    Public Property GroupListVM As FilterGroupListVM
        Get
            Return Me.moGroupListVM
        End Get
        Set(value As FilterGroupListVM)
            Me.Set(Me.moGroupListVM, value, "GroupListVM")
            ' Attaches the edit-request relay to each non-null list assigned, including the one
            ' created by the constructor.
            If (Me.moGroupListVM IsNot Nothing) Then AddHandler Me.moGroupListVM.EditRequested, AddressOf Me.GroupListVM_EditRequested
        End Set
    End Property

    Private moSelectedGeneratorVM As FilterNameTemplateVM
    Public Property SelectedGeneratorVM As FilterNameTemplateVM
        Get
            Return Me.moSelectedGeneratorVM
        End Get
        Set(value As FilterNameTemplateVM)
            ' Set returns True only for a different value, so selecting the same generator again
            ' neither rebuilds the list nor rechecks changes.
            If (Me.Set(Me.moSelectedGeneratorVM, value, "SelectedGeneratorVM")) Then
                Me.UpdateGroupList()
                Me.CheckForChanges()
            End If
        End Set
    End Property

    Public Property AddFolder As New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf AddFolder_Execute)
    Public Sub AddFolder_Execute()
        ' The folder goes into the working copy, not the project's library, so it stays pending
        ' until Accept.
        Dim loFolder As FilterGroupFolder = Me.ProjectLibraryChanges.GroupFolders.AddNew()
        Me.GroupListVM.AddFolder(Me.GroupListVM.Items, loFolder)
        Me.GroupListVM.SelectFolder(loFolder.Key)
    End Sub

    Public ReadOnly Property Accept As New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf Accept_Execute, AddressOf Accept_CanExecute)

    Public Sub Accept_Execute()
        ' Commits first, so that the existing-library lookup below can see the committed groups.
        Me.SelectedGeneratorVM.CommitChanges()

        ' Options are saved only when the chosen generator differs from the stored one.
        If (Workspace.Options.SelectedFilterGeneratorID <> Me.SelectedGeneratorVM.ID) Then
            Workspace.Options.SelectedFilterGeneratorID = Me.SelectedGeneratorVM.ID
            Workspace.Options.Save()
        End If

        ' A new group becomes the project's selection only if its key is non-empty and present in
        ' the library snapshot after the commit.
        If Me.SelectedGeneratorVM.FirstNewGroupKey.IsNotEmpty AndAlso Me.ExistingLibrary.Groups.Contains(Me.SelectedGeneratorVM.FirstNewGroupKey) Then
            Me.Project.SelectedFilterGroupKey.SetValue(Me.SelectedGeneratorVM.FirstNewGroupKey)
        End If
    End Sub

    Public Function Accept_CanExecute() As Boolean
        Return Me.Changed
    End Function

#End Region

#Region " Event Handlers "

    Private Sub GeneratorVM_GroupsChanged(ByVal sender As FilterNameTemplateVM,
                                          ByVal e As System.EventArgs)
        Me.UpdateGroupList()
        Me.CheckForChanges()
    End Sub

    Private Sub Groups_CollectionChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
        Me.CheckForChanges()
    End Sub

    Private Sub FilterLibrary_Changed()
        Me.CheckForChanges()
    End Sub

    Private Sub Folders_Changed(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Me.CheckForChanges()
    End Sub

    Private Sub GroupListVM_EditRequested(ByVal aGroupKey As String)
        Me.EditGroup(aGroupKey)
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Each call removes the handlers and then adds them, so repeated calls for the same library
    ''' leave exactly one subscription, whether or not anything has changed yet.
    ''' </summary>
    Private Sub UpdateGroupList()
        RemoveHandler Me.ProjectLibraryChanges.Changed, AddressOf Me.FilterLibrary_Changed
        RemoveHandler Me.ProjectLibraryChanges.Groups.CollectionChanged, AddressOf Me.Groups_CollectionChanged
        RemoveHandler Me.ProjectLibraryChanges.GroupFolders.CollectionChanged, AddressOf Me.Folders_Changed
        Me.GroupListVM.Library = Me.ProjectLibraryChanges
        AddHandler Me.ProjectLibraryChanges.Changed, AddressOf Me.FilterLibrary_Changed
        AddHandler Me.ProjectLibraryChanges.Groups.CollectionChanged, AddressOf Me.Groups_CollectionChanged
        AddHandler Me.ProjectLibraryChanges.GroupFolders.CollectionChanged, AddressOf Me.Folders_Changed
    End Sub

    Private Sub CheckForChanges()
        ' Folder collections are compared first; group contents are compared only when the folders
        ' match.
        Me.Changed = Not Me.ExistingLibrary.GroupFolders.Equals(Me.ProjectLibraryChanges.GroupFolders)
        If (Not Me.Changed) Then
            Me.Changed = Not FilterGroupManagerVM.CompareGroups(Me.ExistingLibrary.Groups, Me.ProjectLibraryChanges.Groups)
        End If
        If Me.Changed Then
            ' Duplicate folder names disable Accept even after real edits: names "A", "A" give 1
            ' distinct against 2 total, so Changed ends False.
            Dim loNames As IEnumerable(Of String) = Me.ProjectLibraryChanges.GroupFolders _
                                                .Select(Function(lFolder As FilterGroupFolder) lFolder.Name.GetValue())
            Me.Changed = loNames.Distinct().Count = loNames.Count
        End If
        Me.Accept.RaiseCanExecuteChanged()
    End Sub

    Private Sub EditGroup(ByVal asGroupKey As String)
        ' Searches every generator's working library and uses the first one whose copy of the
        ' group names that same generator; if none matches, nothing is selected or edited.
        Dim loGroup As FilterGroup = Nothing
        For Each loVM As FilterNameTemplateVM In Me.GeneratorViewModels
            If (loVM.LibraryChanges.ProjectLibrary.Groups.TryGetValue(asGroupKey, loGroup)) Then
                If (loGroup.GeneratorID.GetValue = loVM.ID) Then
                    ' Selecting the generator first rebuilds the group list for its library before
                    ' the edit starts.
                    Me.SelectedGeneratorVM = loVM
                    Me.SelectedGeneratorVM.EditGroup(asGroupKey)
                    Return
                End If
            End If
        Next
    End Sub

    Private Sub ExpandFolder(ByVal asFolderKey As String)
        ' Nothing or an empty key, as for a group with no folder, leaves every item unchanged.
        If String.IsNullOrEmpty(asFolderKey) Then Return
        ' Only top-level items are searched, so a folder nested inside another is not found.
        For Each itm In Me.GroupListVM.Items
            If itm.ItemType = FilterListItem.eItemType.Folder AndAlso itm.Key = asFolderKey Then
                itm.Expanded = True
                Return
            End If
        Next itm
    End Sub

    ''' <summary>
    ''' True when both collections hold the same keys with matching names and, checked from the
    ''' first side, matching folder IDs; {k1:"A"} against {k1:"B"} returns False in the first loop.
    ''' </summary>
    Private Shared Function CompareGroups(ByVal aoGroups1 As FilterGroupCollection, ByVal aoGroups2 As FilterGroupCollection) As Boolean

        ' Differing counts settle it without looking up any key.
        If (aoGroups1.Count <> aoGroups2.Count) Then Return False

        Dim loFromGroup1 As FilterGroup = Nothing
        Dim loFromGroup2 As FilterGroup = Nothing
        For Each loFromGroup1 In aoGroups1
            If (aoGroups2.TryGetValue(loFromGroup1.Key, loFromGroup2)) Then
                If (loFromGroup1.Name <> loFromGroup2.Name) Then Return False
                If (loFromGroup1.FolderID.GetValue <> loFromGroup2.FolderID.GetValue) Then Return False
            Else
                Return False
            End If
        Next

        ' The reverse pass returns False for a key present only in the second collection.
        For Each loFromGroup2 In aoGroups2
            If (aoGroups1.TryGetValue(loFromGroup2.Key, loFromGroup1)) Then
                If (loFromGroup1.Name <> loFromGroup2.Name) Then Return False
            Else
                Return False
            End If
        Next

        Return True

    End Function

#End Region

End Class

''' <summary>
''' Node of the folder and group tree; Children holds the nested nodes, and ItemCommands supplies
''' its context menu entries.
''' </summary>
Public Class FilterListItem
    Inherits LORDATIX.ObservableObject

#Region " Properties "

    Private mText As String

    Public Property Text As String
        Get
            Return Me.mText
        End Get
        Set(value As String)
            Me.Set(Of String)(Me.mText, value, "Text")
        End Set
    End Property

    Private mIsInEditMode As Boolean

    Public Property IsInEditMode As Boolean
        Get
            Return Me.mIsInEditMode
        End Get
        Set(value As Boolean)
            Me.Set(Of Boolean)(Me.mIsInEditMode, value, "IsInEditMode")
        End Set
    End Property

    Public Property IsEditRequested As Boolean
        Get
            Return Me._isEditRequested
        End Get
        Set(ByVal value As Boolean)
            Me.SetProperty(Me._isEditRequested, value, "IsEditRequested")
        End Set
    End Property
    Private _isEditRequested As Boolean

    Private mIsSelected As Boolean

    Public Property IsSelected As Boolean
        Get
            Return Me.mIsSelected
        End Get
        Set(value As Boolean)
            Me.Set(Of Boolean)(Me.mIsSelected, value, "IsSelected")
        End Set
    End Property

    Private mExpanded As Boolean

    Public Property Expanded As Boolean
        Get
            Return Me.mExpanded
        End Get
        Set(value As Boolean)
            Me.Set(Of Boolean)(Me.mExpanded, value, "Expanded")
        End Set
    End Property

    Public Property Key As String

    Public ReadOnly Property Children As New ObjectModel.ObservableCollection(Of FilterListItem)

    Public ReadOnly Property ItemCommands As New ObjectModel.Collection(Of MenuItemVM)

    ''' <summary>
    ''' Folder and Group are the kinds tested elsewhere; any other value is handled by
    ''' Rename_Execute like a group.
    ''' </summary>
    Public Enum eItemType
        Undefined = 0
        Folder = 1
        Group = 3
    End Enum

    Public Property ItemType As eItemType

    Public Property IsEditable As Boolean

    Friend Property IsDeletable As Boolean

#End Region

#Region " Constructors "

    ''' <summary>
    ''' A Rename command is always added; whether it is enabled follows IsEditable through
    ''' Rename_CanExecute.
    ''' </summary>
    Public Sub New(abCanRename As Boolean)
        MyBase.New()
        Me.ItemCommands.Add(New MenuItemVM With {.DisplayName = "Rename",
                                                 .MenuCommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of Object)(AddressOf Me.Rename_Execute, AddressOf Me.Rename_CanExecute)})
        Me.IsEditable = abCanRename
    End Sub

#End Region

#Region " Commands "

    Public Sub Rename_Execute(aoParameter As Object)
        ' Folders are renamed in place through edit mode, while groups only set IsEditRequested
        ' for code that observes that property to open the group editor.
        If (Me.ItemType = eItemType.Folder) Then
            Me.IsInEditMode = True
        Else
            Me.IsEditRequested = True
        End If
    End Sub

    Public Function Rename_CanExecute(ByVal aoParameter As Object) As Boolean
        Return Me.IsEditable
    End Function

#End Region

End Class
