' A WPF tree of filter folders and their groups. The code-behind class handles gestures on the
' tree: double-click, selecting on right-click, and checking inline renames. The view model builds
' folder rows, with group rows nested under them, from a FilterLibrary, and runs delete, copy and
' move commands against both the library and those rows. Setting Library rebuilds the tree through
' UpdateList, which carries expansion and selection over from the previous rows by key. Most
' commands act on SelectedItem rather than on their parameter, so the selection must be set before
' a command runs.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Input
Imports Telerik.Windows.Controls
Imports LORDATIX
Imports Norrilia.Common

Public NotInheritable Class FilterGroupList

    Public Event GroupDoubleClicked As EventHandler

    ''' <summary>
    ''' Raises the event only for group rows, so double-clicking a folder does nothing. The casts
    ''' expect the original source to be a FrameworkElement whose DataContext is a FilterListItem.
    ''' </summary>
    Private Sub tvList_ItemDoubleClick(sender As Object, e As Telerik.Windows.RadRoutedEventArgs)
        If CType(CType(e.OriginalSource, FrameworkElement).DataContext, FilterListItem).ItemType = FilterListItem.eItemType.Group Then
            RaiseEvent GroupDoubleClicked(Me, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Puts the selected row's container into inline edit mode. ContainerFromItemRecursive is
    ''' needed because group rows sit inside folder containers. Nothing happens if there is no
    ''' selection or no container has been generated yet.
    ''' </summary>
    Friend Sub FocusTreeView()
        Dim loContainer As RadTreeViewItem = Nothing
        If tvList.SelectedItem IsNot Nothing Then loContainer = tvList.ContainerFromItemRecursive(tvList.SelectedItem)
        If loContainer IsNot Nothing Then loContainer.BeginEdit()
    End Sub
    ''' <summary>
    ''' Selecting the row on right-button-down makes context-menu commands, which read SelectedItem,
    ''' act on the row under the pointer. Marking the event handled stops any further handling of
    ''' the click.
    ''' </summary>
    Private Sub TreeViewItem_MouseRightButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim treeViewItemObj As RadTreeViewItem = CType(sender, RadTreeViewItem)
        treeViewItemObj.IsSelected = True
        treeViewItemObj.Focus()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Cancels a rename that would duplicate a sibling's name. Names are compared
    ''' case-insensitively, and the row itself is excluded by key. A folder is checked against every
    ''' top-level row. A group is checked only against the rows of its own folder, which is found
    ''' through the library's FolderID. For example, renaming group "b" to "A" in a folder that
    ''' already holds "a" cancels the edit.
    ''' </summary>
    Private Sub tvList_PreviewEdited(sender As Object, e As Telerik.Windows.Controls.RadTreeViewItemEditedEventArgs)
        Dim loVM = TryCast(DataContext, FilterGroupListVM)
        If loVM Is Nothing Then Return
        Dim lItem = TryCast(e.NewValue, FilterListItem)
        If lItem?.ItemType = FilterListItem.eItemType.Folder Then
            If loVM.Items.Any(Function(item) String.Equals(item.Text, lItem.Text, StringComparison.OrdinalIgnoreCase) AndAlso item.Key <> lItem.Key) Then
                e.Handled = True
                tvList.SelectedContainer?.CancelEdit()
            End If
            Exit Sub
        End If
        If lItem?.ItemType = FilterListItem.eItemType.Group Then
            Dim loGroup = loVM.Library.Groups(lItem.Key)
            ' Single throws unless exactly one folder row has the group's FolderID as its key.
            If loVM.Items.Single(Function(i) i.Key = loGroup.FolderID.GetValue).Children.Any(Function(item) String.Equals(item.Text, lItem.Text, StringComparison.OrdinalIgnoreCase) AndAlso item.Key <> lItem.Key) Then
                e.Handled = True
                tvList.SelectedContainer?.CancelEdit()
            End If
            Exit Sub
        End If
    End Sub

End Class

Public NotInheritable Class FilterGroupListVM
    Inherits ObservableObject

    Public Event EditRequested(aGroupKey As String)
    ''' <summary>
    ''' abConfirmed starts True in DeleteItem_Execute, so a handler vetoes the delete by setting it
    ''' False. With no handler attached, the delete goes ahead.
    ''' </summary>
    Friend Event ConfirmGroupDelete(asName As String, ByRef abConfirmed As Boolean)
    Friend Event ConfirmFolderDelete(asName As String, abIsEmpty As Boolean, ByRef abConfirmed As Boolean)

    Public Property Items As ObjectModel.ObservableCollection(Of FilterListItem)
        Private Set(ByVal value As ObjectModel.ObservableCollection(Of FilterListItem))
            SetProperty(mItems, value)
        End Set
        Get
            Return mItems
        End Get
    End Property
    Private mItems As ObjectModel.ObservableCollection(Of FilterListItem)

    Public Property SelectedItem As FilterListItem
        Set(ByVal value As FilterListItem)
            SetProperty(mSelectedItem, value)
        End Set
        Get
            Return mSelectedItem
        End Get
    End Property
    Private mSelectedItem As FilterListItem

    ''' <summary>
    ''' Every assignment rebuilds Items, even when the same library is assigned again.
    ''' </summary>
    Public Property Library As FilterLibrary
        Set(value As FilterLibrary)
            mLibrary = value
            UpdateList()
        End Set
        Get
            Return mLibrary
        End Get
    End Property
    Private mLibrary As FilterLibrary

    Public Function DeleteItem_CanExecute(aoParameter As Object) As Boolean
        ' With no selection the condition evaluates to Nothing, which If treats as false, so the
        ' result is False.
        If SelectedItem?.IsDeletable Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' The branch is chosen by SelectedItem's type. The parameter is always a folder row: the
    ''' folder itself for a folder's Delete, or the group's folder for a group's Delete.
    ''' </summary>
    Public Sub DeleteItem_Execute(aoParameter As Object)
        Dim lbConfirmed = True
        Dim loFolderItem = CType(aoParameter, FilterListItem)
        Select Case SelectedItem.ItemType
            Case FilterListItem.eItemType.Folder
                RaiseEvent ConfirmFolderDelete(SelectedItem.Text, SelectedItem.Children.Count = 0, lbConfirmed)
                If lbConfirmed Then
                    Library.GroupFolders.Remove(SelectedItem.Key)
                    SelectedItem = Nothing
                    Items.Remove(loFolderItem)
                End If
            Case FilterListItem.eItemType.Group
                RaiseEvent ConfirmGroupDelete(SelectedItem.Text, lbConfirmed)
                If lbConfirmed Then
                    Library.Groups.Remove(SelectedItem.Key)
                    ' Must run before SelectedItem is cleared, because both the lambda and Remove
                    ' read SelectedItem.
                    Items.First(Function(f) f.Children.Contains(SelectedItem)).Children.Remove(SelectedItem)
                    SelectedItem = Nothing
                End If
        End Select
    End Sub
    Public Function CopyItem_CanExecute(aoParameter As Object) As Boolean
        If SelectedItem?.ItemType = FilterListItem.eItemType.Group Then Return True
        Return False
    End Function
    ''' <summary>
    ''' When the selected key matches Library.NullFilterGroup, the copy is made from that group
    ''' instead of from Library.Groups. The copy's row is added to the folder row whose key equals
    ''' the copy's FolderID. The change of selection is queued at ApplicationIdle priority, so it
    ''' runs after pending layout and rendering work.
    ''' </summary>
    Public Sub CopyItem_Execute(aoParameter As Object)
        Dim loCurrent As FilterGroup
        If String.Equals(SelectedItem.Key, Library.NullFilterGroup.Key, StringComparison.Ordinal) Then
            loCurrent = Library.NullFilterGroup
        Else
            loCurrent = Library.Groups(SelectedItem.Key)
        End If
        Dim loCopy = Library.Groups.CopyItem(loCurrent)
        Dim loItem = Items.SingleOrDefault(Function(item) item.Key = loCopy.FolderID.GetValue)
        Dim loNew = AddGroup(loItem, loCopy)
        Application.Current.Dispatcher.BeginInvoke(New Action(Sub()
                                                                  SelectedItem.IsSelected = False
                                                                  loNew.IsSelected = True
                                                              End Sub),
                                                   System.Windows.Threading.DispatcherPriority.ApplicationIdle)
    End Sub
    ''' <summary>
    ''' Enabled only when the parameter is a FilterGroupFolder, the selection is a group, and
    ''' Library.Groups.Contains reports no group with that name under the target folder's key.
    ''' </summary>
    Public Function MoveItem_CanExecute(aoParameter As Object) As Boolean
        Dim loFolder = TryCast(aoParameter, FilterGroupFolder)
        If loFolder Is Nothing Then Return False
        If SelectedItem?.ItemType = FilterListItem.eItemType.Group Then
            Return Not Library.Groups.Contains(SelectedItem.Text, loFolder.Key)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Reads the group's current FolderID before SetValue changes it, so the row is removed from
    ''' its old folder row. Reading it after the change would find the target folder instead. The
    ''' same row object is then appended to the target folder row and selected again.
    ''' </summary>
    Public Sub MoveItem_Execute(aoParameter As Object)
        Dim loItem = SelectedItem, loGroup = Library.GetFilterGroup(loItem.Key)

        Items.SingleOrDefault(Function(i) i.Key = loGroup.FolderID.GetValue).Children.Remove(loItem)

        Dim loFolder = TryCast(aoParameter, FilterGroupFolder)
        loGroup.FolderID.SetValue(loFolder.Key)
        Items.SingleOrDefault(Function(i) i.Key = loFolder.Key).Children.Add(loItem)
        SelectedItem = loItem
    End Sub

    ''' <summary>
    ''' IsEditRequested works as a one-shot flag: EditRequested is raised, then the flag is reset to
    ''' False. The reset raises PropertyChanged again, but that call changes nothing because the
    ''' flag is now False.
    ''' </summary>
    Private Sub Item_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case NameOf(FilterListItem.IsEditRequested)
                Dim loItem = CType(sender, FilterListItem)
                If loItem.IsEditRequested Then
                    RaiseEvent EditRequested(loItem.Key)
                    loItem.IsEditRequested = False
                End If
            ' Writes SelectedItem's text, not the sender's, to the library folder with the same
            ' key, and only when the selection is a folder. Group renames are not written back
            ' here.
            Case NameOf(FilterListItem.Text)
                If SelectedItem.ItemType = FilterListItem.eItemType.Folder Then
                    Library.GroupFolders(SelectedItem.Key).Name.SetValue(SelectedItem.Text)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Selects the first top-level row with a matching key and leaves the selection state of the
    ''' other rows unchanged.
    ''' </summary>
    Public Sub SelectFolder(asKey As String)
        For Each loItem In Items
            If loItem.Key = asKey Then
                loItem.IsSelected = True
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Unlike SelectFolder, this clears IsSelected on every non-matching group row and expands the
    ''' folder holding the match. Every folder is scanned, even after a match is found.
    ''' </summary>
    Public Sub SelectGroup(asKey As String)
        For Each loFolder In Items
            For Each loItem In loFolder.Children
                If loItem.Key = asKey Then
                    loFolder.Expanded = True
                    loItem.IsSelected = True
                Else
                    loItem.IsSelected = False
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Items is replaced only after the loop, so both this loop and AddGroup still read the old
    ''' rows while copying Expanded and IsSelected by key. If nothing is selected afterwards, the
    ''' first folder row is selected, and loList(0) throws when the library has no folders.
    ''' </summary>
    Private Sub UpdateList()
        If Library Is Nothing Then
            Items = Nothing
            SelectedItem = Nothing
            Return
        End If

        Dim loList As New List(Of FilterListItem)(Library.GroupFolders.Count), loOld As FilterListItem
        For Each loFolder In Library.GroupFolders
            Dim loFolderItem = AddFolder(loList, loFolder), lsFolderID = loFolder.Key
            If Items IsNot Nothing Then
                loOld = Items.SingleOrDefault(Function(i) i.Key = lsFolderID)
                If loOld IsNot Nothing Then
                    loFolderItem.Expanded = loOld.Expanded
                    loFolderItem.IsSelected = loOld.IsSelected
                End If
            End If
            ' The null filter group goes first in the folder whose key is empty, ahead of that
            ' folder's library groups.
            If loFolder.Key = "" Then AddGroup(loFolderItem, Library.NullFilterGroup)
            For Each loGroup In Library.Groups
                If loGroup.FolderID.GetValue = lsFolderID Then
                    AddGroup(loFolderItem, loGroup)
                End If
            Next
        Next
        Items = New ObjectModel.ObservableCollection(Of FilterListItem)(loList)
        If Me.SelectedItem Is Nothing Then loList(0).IsSelected = True
    End Sub

    ''' <summary>
    ''' Whether the row can be renamed and whether it can be deleted both come from the folder being
    ''' neither built-in nor generated. The Delete command's parameter is the folder row itself, and
    ''' DeleteItem_Execute removes that row from Items.
    ''' </summary>
    Public Function AddFolder(aCollection As ICollection(Of FilterListItem), aFolder As FilterGroupFolder) As FilterListItem
        Dim loItem = New FilterListItem(Not aFolder.IsBuiltIn AndAlso Not aFolder.IsGenerated)
        loItem.IsDeletable = Not aFolder.IsBuiltIn AndAlso Not aFolder.IsGenerated
        loItem.Key = aFolder.Key
        loItem.Text = aFolder.Name.GetValue
        loItem.ItemType = FilterListItem.eItemType.Folder
        loItem.ItemCommands.Add(New MenuItemVM With {.DisplayName = "Delete",
                                                     .MenuCommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of Object)(AddressOf DeleteItem_Execute, AddressOf DeleteItem_CanExecute),
                                                     .Parameter = loItem})
        aCollection.Add(loItem)
        AddHandler loItem.PropertyChanged, AddressOf Item_PropertyChanged
        Return loItem
    End Function
    ''' <summary>
    ''' Copy has no parameter because CopyItem_Execute works only from SelectedItem.
    ''' </summary>
    Private Function AddGroup(aoFolderItem As FilterListItem, aoGroup As FilterGroup) As FilterListItem
        Dim loItem As New FilterListItem(aoGroup.CanRename.GetValue)
        loItem.Key = aoGroup.Key
        loItem.ItemType = FilterListItem.eItemType.Group
        loItem.Text = aoGroup.Name
        loItem.IsDeletable = aoGroup.CanDelete.GetValue
        loItem.ItemCommands.Add(New MenuItemVM With {.DisplayName = "Copy",
                                                     .MenuCommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of Object)(AddressOf CopyItem_Execute, AddressOf CopyItem_CanExecute)
                                                    })
        ' The folder row is passed as the parameter; DeleteItem_Execute removes the group from
        ' whichever folder's Children currently holds it.
        loItem.ItemCommands.Add(New MenuItemVM With {.DisplayName = "Delete",
                                                     .MenuCommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of Object)(AddressOf DeleteItem_Execute, AddressOf DeleteItem_CanExecute),
                                                     .Parameter = aoFolderItem
                                                    })
        ' The "Move to" submenu lists the library's folders as they are when this row is built,
        ' one entry per folder, each passing its FilterGroupFolder as the parameter.
        If aoGroup.CanMove.GetValue Then
            Dim loMoveMenu = New MenuItemVM With {.DisplayName = "Move to"}
            For Each loFolder In Library.GroupFolders
                loMoveMenu.SubMenuCommands.Add(New MenuItemVM With {
                                               .DisplayName = loFolder.Name.GetValue,
                                               .Parameter = loFolder,
                                               .MenuCommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of Object)(AddressOf MoveItem_Execute, AddressOf MoveItem_CanExecute)
                                               })
            Next
            loItem.ItemCommands.Add(loMoveMenu)
        End If
        ' Restores the selection from any old group row with the same key, whichever folder held
        ' it, so a selected group stays selected after a rebuild even if it moved.
        If Items IsNot Nothing Then
            For Each loOldFolderItems In Items
                Dim loOldGroupItem = loOldFolderItems.Children.SingleOrDefault(Function(i) i.Key = loItem.Key)
                If loOldGroupItem?.IsSelected Then
                    loItem.IsSelected = True
                    Exit For
                End If
            Next
        End If
        aoFolderItem.Children.Add(loItem)
        AddHandler loItem.PropertyChanged, AddressOf Item_PropertyChanged
        Return loItem
    End Function

End Class
