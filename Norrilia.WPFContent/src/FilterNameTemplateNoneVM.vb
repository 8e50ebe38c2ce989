' Lets the user add or rename custom-named filter groups in working libraries, then write the
' results to the project on commit. The constructor puts duplicates of the project library and of
' each machine project's library into LibraryChanges, and copies the stored generator into a
' private CustomLibraryGenerator. SelectedFolder and GroupName fill NewSettings, and EditGroup
' fills OldSettings from an existing group. The AddFilter and Rename commands pass those settings
' to the generator, and CommitChanges copies the generator and merged library back into the
' project.
Imports GalaSoft.MvvmLight.CommandWpf
Imports LORDATIX
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports Norrilia.Readers

Public NotInheritable Class FilterNameTemplateNoneVM
    Inherits FilterNameTemplateVM

#Region " Fields "
    Private ReadOnly _Generator As CustomLibraryGenerator
    ''' <summary>
    ''' NewSettings holds the name and folder being entered. OldSettings holds the group chosen by
    ''' EditGroup and is blanked after a rename.
    ''' </summary>
    Private ReadOnly _NewSettings, _OldSettings As FilterGroupCustomName
#End Region '=== Fields ===

#Region " Properties "
    Private ReadOnly Property Generator As CustomLibraryGenerator
        Get
            Return Me._Generator
        End Get
    End Property
    Private ReadOnly Property NewSettings As FilterGroupCustomName
        Get
            Return Me._NewSettings
        End Get
    End Property
    Private ReadOnly Property OldSettings As FilterGroupCustomName
        Get
            Return Me._OldSettings
        End Get
    End Property
    Public ReadOnly Property Folders As ICollection(Of ListItem(Of String))
    Private moSelectedFolder As ListItem(Of String)
    Public Property SelectedFolder As ListItem(Of String)
        Get
            Return Me.moSelectedFolder
        End Get
        Set(ByVal value As ListItem(Of String))
            ' Clearing the selection stores an empty folder ID rather than Nothing.
            If Me.SetProperty(Me.moSelectedFolder, value) Then Me.NewSettings.FolderID = If(value Is Nothing, "", value.Value)
        End Set
    End Property

    Private msGroupName As String
    Public Property GroupName As String
        Get
            Return Me.msGroupName
        End Get
        Set(ByVal value As String)
            If Me.SetProperty(Me.msGroupName, value) Then Me.NewSettings.Name = value
        End Set
    End Property

    Public ReadOnly Property AddFilter As RelayCommand = New RelayCommand(AddressOf Me.AddFilter_Execute, AddressOf Me.AddFilter_CanExecute)
    Public Function AddFilter_CanExecute() As Boolean
        If String.IsNullOrWhiteSpace(Me.GroupName) Then Return False
        ' Disabled when the name is blank, or when the project library already has a group with
        ' the entered name and folder, which blocks duplicates.
        Return Not Me.LibraryChanges.ProjectLibrary.Groups.Contains(Me.NewSettings.Name, Me.NewSettings.FolderID)
    End Function
    Public Sub AddFilter_Execute()
        ' CreateGroup raises GroupsChanged itself, so a successful add notifies listeners twice. A
        ' blank name still notifies once.
        If Not String.IsNullOrWhiteSpace(Me.GroupName) Then Me.CreateGroup()
        Me.OnGroupsChanged()
    End Sub

    Public ReadOnly Property Rename As RelayCommand = New RelayCommand(AddressOf Me.Rename_Execute, AddressOf Me.Rename_CanExecute)
    Public Function Rename_CanExecute() As Boolean
        If String.IsNullOrWhiteSpace(Me.NewSettings.Name) OrElse String.IsNullOrWhiteSpace(Me.OldSettings.Name) Then Return False
        ' Right after EditGroup, NewSettings matches the existing group, so this stays False until
        ' the user enters a name or folder not yet in use.
        Return Not Me.LibraryChanges.ProjectLibrary.Groups.Contains(Me.NewSettings.Name, Me.NewSettings.FolderID)
    End Function
    Public Sub Rename_Execute()
        If Not String.IsNullOrWhiteSpace(Me.NewSettings.Name) AndAlso Not String.IsNullOrWhiteSpace(Me.OldSettings.Name) Then
            Me.RenameGroup()
            ' Blanking OldSettings disables Rename until EditGroup loads another group.
            Me.OldSettings.FolderID = ""
            Me.OldSettings.Name = ""
            Me.OnGroupsChanged()
        End If
    End Sub
#End Region '=== Properties ===

#Region " Constructors "
    Public Sub New(aoProject As Project)
        ' The base class wraps this duplicate of the project library in LibraryChanges.
        MyBase.New(aoProject.FilterLibrary.Duplicate(aoProject))

        Me.Name = "(None)"

        Me._Generator = New CustomLibraryGenerator
        Me._NewSettings = New FilterGroupCustomName
        Me._OldSettings = New FilterGroupCustomName

        Me.ID = Me.Generator.Key
        Me.Project = aoProject

        ' Copies the generator stored under this key into the local one; CommitChanges later
        ' copies it back.
        aoProject.FilterLibrary.GroupGenerators.Item(Me.Generator.Key).CopyTo(Me.Generator)


        Dim loFolders As New List(Of ListItem(Of String))(aoProject.FilterLibrary.GroupFolders.Count)
        Dim loFolderItem As ListItem(Of String)
        For Each loItem As FilterGroupFolder In aoProject.FilterLibrary.GroupFolders
            loFolderItem = New ListItem(Of String)(loItem.Name.GetValue(), loItem.Key)
            loFolders.Add(loFolderItem)
            ' Selecting through the property also sets NewSettings.FolderID, so the most recently
            ' used folder is preselected. Ready is still False at this point.
            If loItem.Key = Me.Generator.RecentSettings.FolderID Then Me.SelectedFolder = loFolderItem
        Next loItem
        ' Sorting after the loop keeps the preselected item, because the selection refers to the
        ' item and not to its position.
        loFolders.Sort()
        Me._Folders = loFolders
        ' Ready gates CreateGroup and RenameGroup, so they do nothing until the folder list is
        ' built.
        Me.Ready = True

        For Each loReader As MachineProject In aoProject.MachineProjects
            ' Each machine project's library is duplicated into LibraryChanges, keyed by its
            ' category.
            Me.LibraryChanges.Add(loReader.Category, loReader.FilterLibrary.Duplicate(loReader))
        Next loReader
    End Sub

#End Region

#Region " Methods "
    Private Sub CreateGroup()
        If Me.Ready Then
            Dim loSettings As FilterGroupCustomName = New FilterGroupCustomName(Me.NewSettings)
            ' A new FilterGroupCustomName built from NewSettings is passed, and the key that is
            ' returned is kept as FirstNewGroupKey.
            Me.FirstNewGroupKey = Me.Generator.CreateGroups(Me.LibraryChanges.ProjectLibrary.Groups, loSettings)
            Me.OnGroupsChanged()
        End If
    End Sub
    Private Sub RenameGroup()
        If Me.Ready Then
            Dim loSettings As FilterGroupCustomName = New FilterGroupCustomName(Me.NewSettings)
            ' Works like CreateGroup but also passes OldSettings. The returned key is discarded,
            ' so FirstNewGroupKey keeps its earlier value.
            Me.Generator.CreateGroups(Me.LibraryChanges.ProjectLibrary.Groups, loSettings, Me.OldSettings)
            Me.OnGroupsChanged()
        End If
    End Sub

    '--- Property Page Base Overrides
    Friend Overrides Sub CommitChanges()
        ' The generator is copied back to the project's stored generator before the edited project
        ' library is merged into the project's own library.
        Me.Generator.CopyTo(Me.Project.FilterLibrary.GroupGenerators.Item(Me.Generator.Key))
        FilterLibrary.MergeFromGenerator(Me.LibraryChanges.ProjectLibrary, Me.Project.FilterLibrary)
    End Sub

    Friend Overrides Sub EditGroup(ByVal asGroupKey As String)
        Dim loGroup As FilterGroup = Nothing
        If Me.LibraryChanges.ProjectLibrary.Groups.TryGetValue(asGroupKey, loGroup) Then
            Me.OldSettings.FolderID = loGroup.FolderID.GetValue
            Me.OldSettings.Name = loGroup.Name

            ' SingleOrDefault returns Nothing when no folder matches, which sets
            ' NewSettings.FolderID to an empty string. It throws if several folders share the ID.
            Me.SelectedFolder = Me.Folders.SingleOrDefault(Function(item As ListItem(Of String)) item.Value = Me.OldSettings.FolderID)
            ' Setting GroupName also copies the name into NewSettings, so both settings objects
            ' now describe the same group.
            Me.GroupName = loGroup.Name
        End If
    End Sub
#End Region '=== Methods ===

End Class '=== class FilterNameTemplateNoneVM
