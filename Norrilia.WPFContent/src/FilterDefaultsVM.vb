' Edits a working copy of the workspace's filter defaults. The constructor copies each entry of
' Workspace.Options.FilterDefaults into Models and builds a three-level navigation tree: defaults,
' then machine category, then filter. Picking a node runs UpdateSelectedViewModel, which reads the
' node key to choose the editor shown in ContentVM. The commands, import and any property change
' on a node or on the content editor go through IsChanged, whose setter runs Validate to recompute
' CanAccept. Nothing reaches the options until UpdateModel copies Models and the chosen
' SelectedDefaults key back.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports GalaSoft.MvvmLight.CommandWpf
Imports LORDATIX
Imports LORDATIX.Collections
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Readers

Public NotInheritable Class FilterDefaultsVM
    Inherits ObservableObject

#Region " Names used by telemetry "

    Private Const csName As String = "FilterDefaultsVM"

#End Region 'Names used by telemetry

#Region " Events "

    Friend Event EditSelected As GenericEventHandler(Of TreeNodeVMBase, EventArgs) 'telemetry not needed

#End Region 'Events

#Region " Fields "


#End Region 'Fields

#Region " Properties "

    ''' <summary>
    ''' Last-in, first-out, so Undelete restores the most recently deleted entry first.
    ''' </summary>
    Private ReadOnly Property DeletedModels As Stack(Of FilterDefaults)

    ''' <summary>
    ''' Keyed by FilterDefaults.Key; a top-level navigation node carries the same key, which is how
    ''' the commands and UpdateSelectedViewModel find the model for a node.
    ''' </summary>
    Public ReadOnly Property Models As Dictionary(Of String, FilterDefaults)

    Public ReadOnly Property Navigation As ObservableItemCollection(Of TreeNodeVMBase) 'telemetry not needed

    ''' <summary>
    ''' UpdateSelectedViewModel runs only when the node actually changes, while IsSelectionValid is
    ''' recomputed on every assignment.
    ''' </summary>
    Public Property SelectedItem As TreeNodeVMBase 'telemetry not needed
        Get
            Return mSelectedItem
        End Get
        Set(ByVal value As TreeNodeVMBase)
            If [Set](mSelectedItem, value) Then
                UpdateSelectedViewModel()
            End If
            IsSelectionValid = (Not (mSelectedItem Is Nothing))
        End Set
    End Property
    Private mSelectedItem As TreeNodeVMBase

    Public Property ContentVM As ObservableObject 'telemetry not needed
        Get
            Return mContentVM
        End Get
        Set(ByVal value As ObservableObject)
            [Set](mContentVM, value)
        End Set
    End Property
    Private mContentVM As ObservableObject

    ''' <summary>
    ''' Validate runs on every assignment, even one that leaves the value unchanged, so callers
    ''' setting IsChanged also refresh CanAccept.
    ''' </summary>
    Public Property IsChanged As Boolean 'telemetry not needed
        Get
            Return mIsChanged
        End Get
        Private Set(ByVal value As Boolean)
            [Set](mIsChanged, value)
            Validate()
        End Set
    End Property
    Private mIsChanged As Boolean

    'no telemetry
    Public Property CanAccept As Boolean
        Get
            Return mCanAccept
        End Get
        Private Set(ByVal value As Boolean)
            [Set](mCanAccept, value)
        End Set
    End Property
    Private mCanAccept As Boolean

    Public Property IsSelectionValid As Boolean 'telemetry not needed
        Get
            Return mIsSelectionValid
        End Get
        Private Set(ByVal value As Boolean)
            [Set](mIsSelectionValid, value)
        End Set
    End Property
    Private mIsSelectionValid As Boolean

    ''' <summary>
    ''' The node whose key UpdateModel stores as SelectedFilterDefaultsKey; a real change marks the
    ''' set as changed.
    ''' </summary>
    Public Property SelectedDefaults As TreeNodeVMBase 'telemetry not needed
        Get
            Return mSelectedDefaults
        End Get
        Set(ByVal value As TreeNodeVMBase)
            If [Set](mSelectedDefaults, value) Then 'telemetry not needed
                IsChanged = True
            End If
        End Set
    End Property
    Private mSelectedDefaults As TreeNodeVMBase

#End Region 'Properties

#Region " Operations "

    Public ReadOnly Property NewItem As New RelayCommand(AddressOf NewItem_Execute)
    ''' <summary>
    ''' The new model uses the workspace's current units and gets a fixed name; EditSelected hands
    ''' the new node to listeners after it is selected.
    ''' </summary>
    Private Sub NewItem_Execute()
        Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(NewItem_Execute)}")
            Dim loModel As FilterDefaults = ProjectFactory.CreateFilterDefaults(Workspace.Options.CurrentUnits)
            loModel.Name.SetValue("New item")
            Models.Add(loModel.Key, loModel)
            Dim loNavigationItem As TreeNodeVMBase = CreateNavigationItem(loModel)
            loNavigationItem.Expanded = True
            Navigation.Add(loNavigationItem)
            SelectedItem = loNavigationItem
            RaiseEvent EditSelected(loNavigationItem, Nothing)
        End Using
    End Sub

    ''' <summary>
    ''' Returns False if any FilterDefaults element fails to read or an exception is thrown;
    ''' elements that did read are kept either way.
    ''' </summary>
    Friend Function Import_Execute(ByVal asFile As String) As Boolean 'return true if successful

        Dim hasErrors As Boolean

        Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(Import_Execute)}")
            Dim loXmlReaderSettings As New XmlReaderSettings
            Dim loXPathDocument As XPathDocument

            ' Ignore skips a DTD in the file instead of raising an XmlException.
            loXmlReaderSettings.DtdProcessing = DtdProcessing.Ignore

            Try
                Using lxrXmlReader = XmlReader.Create(asFile, loXmlReaderSettings)
                    loXPathDocument = New XPathDocument(lxrXmlReader)
                End Using

                Dim loNavigator As XPathNavigator = loXPathDocument.CreateNavigator
                ' The navigator descends three levels to the first FilterDefaults element, the
                ' layout Export_Execute writes; the loop then walks its siblings.
                loNavigator.MoveToFirstChild() 'NorriliaSettings
                loNavigator.MoveToFirstChild() 'FilterDefaultsCollection
                loNavigator.MoveToFirstChild() 'FilterDefaults
                Dim loModel As FilterDefaults

                Do
                    loModel = New FilterDefaults

                    If loModel.Read(loNavigator) Then

                        ' Dictionary.Add throws on a key already present, so a clashing entry is
                        ' replaced by Copy(True) before it is added.
                        If Models.ContainsKey(loModel.Key) Then
                            'this key is already in use
                            loModel = loModel.Copy(True)
                        End If
                        Models.Add(loModel.Key, loModel)
                    Else
                        ' A failed element only sets the error flag; the loop goes on with the
                        ' next sibling.
                        hasErrors = True
                    End If

                Loop While loNavigator.MoveToNext()

                ' The whole tree is rebuilt from Models, so imported entries appear beside the
                ' existing ones.
                CreateNavigation()

                If (Navigation.Count = 1) Then
                    SelectedDefaults = Navigation.First
                End If

                IsChanged = True

            Catch ex As Exception
                hasErrors = True

                Instrumentation.AddException(Of FilterDefaultsVM)(ex)
            End Try
        End Using

        Return Not hasErrors
    End Function

    ''' <summary>
    ''' Set only by the constructor, from whether any defaults existed when the editor opened.
    ''' </summary>
    Public Property Export_CanExecute As Boolean
        Get
            Return mExport_CanExecute
        End Get
        Private Set(ByVal value As Boolean)
            [Set](mExport_CanExecute, value)
        End Set
    End Property
    Private mExport_CanExecute As Boolean

    ''' <summary>
    ''' Writes every model under NorriliaSettings (Version 1) and FilterDefaultsCollection as UTF-16
    ''' text, overwriting the file; errors are only recorded through Instrumentation and are not
    ''' reported to the caller.
    ''' </summary>
    Friend Sub Export_Execute(ByVal asFile As String)
        Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(Export_Execute)}")
            Try
                Dim loXmlWriterSettings As New XmlWriterSettings
                loXmlWriterSettings.Encoding = System.Text.Encoding.Unicode
                loXmlWriterSettings.Indent = True

                Using loStreamWriter As New StreamWriter(asFile, False, System.Text.Encoding.Unicode)
                    Using loXmlWriter As XmlWriter = XmlWriter.Create(loStreamWriter, loXmlWriterSettings)
                        loXmlWriter.WriteStartElement("NorriliaSettings")
                        loXmlWriter.WriteAttributeString("Version", "1")
                        loXmlWriter.WriteStartElement("FilterDefaultsCollection")

                        For Each loKVP As KeyValuePair(Of String, FilterDefaults) In Models
                            loKVP.Value.Write(loXmlWriter)
                        Next

                        ' Closes FilterDefaultsCollection, then NorriliaSettings.
                        loXmlWriter.WriteEndElement()
                        loXmlWriter.WriteEndElement()
                    End Using
                End Using

            Catch ex As Exception
                Instrumentation.AddException(Of FilterDefaultsVM)(ex)
            End Try
        End Using
    End Sub

    Public ReadOnly Property Copy As New RelayCommand(AddressOf Copy_Execute, AddressOf Copy_CanExecute)
    ''' <summary>
    ''' Category and filter nodes have compound keys such as "A:Common", which are not in Models, so
    ''' Copy, Delete and Rename are enabled only for top-level nodes.
    ''' </summary>
    Private Function Copy_CanExecute() As Boolean
        Return ((Not (SelectedItem Is Nothing)) AndAlso Models.ContainsKey(SelectedItem.Key))
    End Function
    Private Sub Copy_Execute()
        If (Not (SelectedItem Is Nothing)) Then
            Dim loModel As FilterDefaults = Models(SelectedItem.Key).Copy(True)
            Models.Add(loModel.Key, loModel)
            Dim loTreeNode As TreeNodeVMBase = CreateNavigationItem(loModel)
            Navigation.Add(loTreeNode)
            ' Setting IsSelected raises ItemPropertyChanged, and NavigationPropertyChangedHandler
            ' then makes the copy the SelectedItem.
            loTreeNode.IsSelected = True
        End If
    End Sub

    Public ReadOnly Property Delete As New RelayCommand(AddressOf Delete_Execute, AddressOf Delete_CanExecute)
    Private Function Delete_CanExecute() As Boolean
        Return ((Not (SelectedItem Is Nothing)) AndAlso Models.ContainsKey(SelectedItem.Key))
    End Function
    ''' <summary>
    ''' Uses SelectedItem without a null check and relies on Delete_CanExecute having passed.
    ''' </summary>
    Private Sub Delete_Execute()
        ' Kept so Undelete can restore it, with its original key unless that key is in use again.
        DeletedModels.Push(Models(SelectedItem.Key))
        Models.Remove(SelectedItem.Key)

        ' SelectedDefaults is cleared when it points at the deleted entry; with several entries
        ' left, Validate keeps CanAccept false until the user chooses again.
        If ((Not (SelectedDefaults Is Nothing)) AndAlso (SelectedDefaults.Key = SelectedItem.Key)) Then
            SelectedDefaults = Nothing
        End If

        Navigation.Remove(SelectedItem)

        ' When exactly one entry remains, it becomes the defaults automatically.
        If (Navigation.Count = 1) Then
            SelectedDefaults = Navigation.First
        End If

        IsChanged = True
    End Sub

    Public ReadOnly Property Rename As New RelayCommand(AddressOf Rename_Execute, AddressOf Rename_CanExecute)
    Private Function Rename_CanExecute() As Boolean
        Return ((Not (SelectedItem Is Nothing)) AndAlso Models.ContainsKey(SelectedItem.Key))
    End Function
    Private Sub Rename_Execute()
        ' Only starts inline editing; the committed text arrives through the Text case of
        ' NavigationPropertyChangedHandler.
        SelectedItem.IsInEditMode = True
    End Sub

    Public ReadOnly Property Undelete As New RelayCommand(AddressOf Undelete_Execute, AddressOf Undelete_CanExecute)
    Private Function Undelete_CanExecute() As Boolean
        Return (DeletedModels.Count > 0)
    End Function
    Private Sub Undelete_Execute()
        Dim loModel As FilterDefaults = DeletedModels.Pop
        If Models.ContainsKey(loModel.Key) Then
            'this key is already in use
            loModel = loModel.Copy(True)
        End If
        Models.Add(loModel.Key, loModel)
        Dim loTreeNode As TreeNodeVMBase = CreateNavigationItem(loModel)
        Navigation.Add(loTreeNode)

        ' A restored entry becomes the defaults only when it is the sole node.
        If (Navigation.Count = 1) Then
            SelectedDefaults = loTreeNode
        End If
    End Sub

    Private Sub ContentPropertyChangedHandler(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        IsChanged = True
    End Sub

    ''' <summary>
    ''' Receives property changes from every node in Navigation and maps each one to a selection,
    ''' rename or change flag.
    ''' </summary>
    Private Sub NavigationPropertyChangedHandler(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case NameOf(TreeNodeVMBase.IsSelected)
                Dim loItem As TreeNodeVMBase = DirectCast(sender, TreeNodeVMBase)

                ' A node being deselected is ignored; the node that gains selection raises its own
                ' event.
                If loItem.IsSelected Then
                    'Navigation item was selected by the user and not by this code
                    SelectedItem = loItem
                End If
            Case NameOf(TreeNodeVMBase.Text)
                Dim loItem As TreeNodeVMBase = DirectCast(sender, TreeNodeVMBase)

                ' Looks the node key up directly in Models, so this path expects a top-level node,
                ' whose key is a model key.
                Models(loItem.Key).Name.SetValue(loItem.Text)
                IsChanged = True

            ' Entering or leaving edit mode is not an edit.
            Case NameOf(TreeNodeVMBase.IsInEditMode)

            Case Else
                IsChanged = True
        End Select
    End Sub

    ''' <summary>
    ''' Edits go to copies made with Copy(False), so the options stay untouched until UpdateModel.
    ''' </summary>
    Friend Sub New()
        _DeletedModels = New Stack(Of FilterDefaults)
        _Models = New Dictionary(Of String, FilterDefaults)
        _Navigation = New ObservableItemCollection(Of TreeNodeVMBase)

        For Each loKvp As KeyValuePair(Of String, FilterDefaults) In Workspace.Options.FilterDefaults
            Dim loModel As FilterDefaults = loKvp.Value.Copy(False)
            Models.Add(loModel.Key, loModel)
        Next

        CreateNavigation()

        Export_CanExecute = (Models.Count > 0)

        ' SingleOrDefault gives Nothing when no node has the stored key, leaving no defaults
        ' selected.
        SelectedDefaults = Navigation.SingleOrDefault(Function(item As TreeNodeVMBase) item.Key = Workspace.Options.SelectedFilterDefaultsKey)

        ' The handler is attached only after the tree and SelectedDefaults are set up, so that
        ' setup is not routed through it.
        AddHandler Navigation.ItemPropertyChanged, AddressOf NavigationPropertyChangedHandler

        If (Navigation.Count > 0) Then
            SelectedItem = Navigation.First
        End If

        ' SelectedDefaults' setter may have set IsChanged to True; resetting it also reruns
        ' Validate for the initial state.
        IsChanged = False
    End Sub

    Private Sub CreateNavigation()
        Navigation.Clear()

        For Each loModel As FilterDefaults In Models.Values
            Dim loTreeNode As TreeNodeVMBase = CreateNavigationItem(loModel)
            Navigation.Add(loTreeNode)
        Next
    End Sub

    ''' <summary>
    ''' Node keys encode the path, for example model "A", category node "A:Common" and filter node
    ''' "A:Common:" plus the filter key; UpdateSelectedViewModel counts the ':'-separated parts to
    ''' tell the levels apart.
    ''' </summary>
    Private Function CreateNavigationItem(ByVal aoModel As FilterDefaults) As TreeNodeVMBase
        Dim loTreeNode As New TreeNodeVMBase
        loTreeNode.IsEditable = True
        loTreeNode.Key = aoModel.Key
        loTreeNode.Text = aoModel.Name.GetValue

        Dim loNodeCategories As TreeNodeVMBase
        Dim loNodeFilters As TreeNodeVMBase

        ' The menus of all nodes share this view model's Copy, Delete and Rename commands, which
        ' act on SelectedItem and not on the node that owns the menu.
        Dim loCommand As New MenuItemVM
        loCommand.DisplayName = Strings.Copy
        loCommand.MenuCommand = Copy
        loTreeNode.ItemCommands.Add(loCommand)

        loCommand = New MenuItemVM
        loCommand.DisplayName = Strings.Delete
        loCommand.MenuCommand = Delete
        loTreeNode.ItemCommands.Add(loCommand)

        loCommand = New MenuItemVM
        loCommand.DisplayName = Strings.Rename
        loCommand.MenuCommand = Rename
        loTreeNode.ItemCommands.Add(loCommand)

        For Each loCategoryKVP As KeyValuePair(Of eMachineCategory, FilterCollection) In aoModel.Filters
            loNodeCategories = New TreeNodeVMBase(loTreeNode)
            loNodeCategories.Expanded = False
            loNodeCategories.Key = aoModel.Key & ":" & loCategoryKVP.Key.ToString
            loNodeCategories.SortRequested = True

            If (loCategoryKVP.Key = eMachineCategory.Common) Then
                loNodeCategories.Text = "Common"
            Else
                loNodeCategories.Text = MachineCategory.ToString(loCategoryKVP.Key)
            End If

            For Each loFilter As FilterBase In loCategoryKVP.Value
                loNodeFilters = New TreeNodeVMBase(loNodeCategories)
                loNodeFilters.Key = loNodeCategories.Key & ":" & loFilter.Key.ToString
                loNodeFilters.Text = loFilter.Variable.ToString

                loNodeCategories.Children.Add(loNodeFilters)
            Next

            loTreeNode.Children.Add(loNodeCategories)
        Next

        Return loTreeNode
    End Function

    ''' <summary>
    ''' One key part gives the summary editor; three parts give a filter editor chosen by the
    ''' filter's type; any other count, or no selection, leaves ContentVM empty.
    ''' </summary>
    Private Sub UpdateSelectedViewModel()
        Dim lnEnumCount As Integer

        Dim loDefault As FilterDefaults = Nothing

        ' As used here, loSplitter fills loEnums with the key's parts and returns their count; the
        ' Static locals are reused on later calls.
        Static loEnums(2) As String
        Static loSplitter As New StringSplitter(loEnums, ":"c)

        ' The old editor is unhooked so its later changes stop marking this set as changed.
        If (Not (ContentVM Is Nothing)) Then
            RemoveHandler ContentVM.PropertyChanged, AddressOf ContentPropertyChangedHandler
        End If

        If (SelectedItem Is Nothing) Then
            ContentVM = Nothing
        Else
            lnEnumCount = loSplitter.Split(SelectedItem.Key)
        End If

        If (lnEnumCount > 0) Then
            loDefault = Models(loEnums(0))
        End If

        Select Case lnEnumCount
            Case 1
                ContentVM = New FilterDefaultsSummaryVM(loDefault)
            Case 3
                Dim leCategory As eMachineCategory
                Dim loFilter As FilterBase

                ' The category text is parsed back from the eMachineCategory name that
                ' CreateNavigationItem wrote, and the filter is looked up by its key text.
                If (System.Enum.TryParse(loEnums(1), leCategory)) Then
                    loFilter = loDefault.Filters(leCategory).Item(loEnums(2))
                    ' GetType is compared exactly, so a subclass of a listed filter type matches
                    ' no case.
                    Select Case loFilter.GetType
                        Case GetType(FilterParameterByte)
                            ContentVM = New ListFilterByteVM(loFilter, Nothing)
                        Case GetType(FilterParameterInt32)
                            ContentVM = New ListFilterInt32VM(loFilter, Nothing, Nothing)
                        Case GetType(FilterParameterSingle)
                            ContentVM = New NumericFilterVM(loFilter)
                        Case GetType(ColdEdgeFilter)
                            ContentVM = New ColdAreaFilterVM(DirectCast(loFilter, ColdEdgeFilter))
                    End Select
                End If
            Case Else
                ContentVM = Nothing
        End Select

        ' Hooking the new editor means every property it changes sets IsChanged.
        If (Not (ContentVM Is Nothing)) Then
            AddHandler ContentVM.PropertyChanged, AddressOf ContentPropertyChangedHandler
        End If
    End Sub

    ''' <summary>
    ''' Replaces the options' whole collection with the working models; SelectedDefaults must not be
    ''' Nothing here, which CanAccept requires.
    ''' </summary>
    Friend Sub UpdateModel() 'called when the user clicks on the Accept button
        Workspace.Options.FilterDefaults.Clear()

        For Each loKvp As KeyValuePair(Of String, FilterDefaults) In Models
            Workspace.Options.FilterDefaults.Add(loKvp.Key, loKvp.Value)
        Next

        Workspace.Options.SelectedFilterDefaultsKey = SelectedDefaults.Key
    End Sub

    ''' <summary>
    ''' Accept is allowed when nothing changed, or when something changed and at least one entry
    ''' exists; either way a defaults entry must be selected.
    ''' </summary>
    Private Sub Validate()
        Dim lbCanAccept As Boolean

        If (IsChanged) Then
            If (Models.Count > 0) Then
                lbCanAccept = True
            End If
        Else
            lbCanAccept = True
        End If

        If (lbCanAccept) Then
            lbCanAccept = (Not (SelectedDefaults Is Nothing))
        End If

        CanAccept = lbCanAccept
    End Sub

#End Region 'Operations

End Class
