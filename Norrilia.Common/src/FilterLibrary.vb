' Keeps a library of filter groups, group folders, group generators, and data, operation, override
' and function filters, and raises Changed when filters, folders or group properties change. The
' constructor creates the collections and wires handlers that also keep references consistent.
' Removing a folder removes its groups, and removing a group notifies its generator. Removing a
' data, operation or function filter clears the keys that pointed to it. Read and Write move the
' library to and from XML, and Duplicate copies a library by writing it to memory and reading it
' back. CreateCombinedGroup layers one machine's filters over a project group, and
' MergeFromGenerator brings one library in line with another.
Option Strict On
Option Explicit On
Imports LORDATIX.Collections
Imports System.ComponentModel
Imports Norrilia.Readers.ColumnReader
Imports LORDATIX.Properties
Imports System.Xml

Public Class FilterLibrary

  ''' <summary>
  ''' Raised by the handlers below; for removals it comes after the dangling keys have been cleared,
  ''' so a listener sees the library already consistent.
  ''' </summary>
  Public Event Changed()

  ''' <summary>
  ''' Stands for the empty key: built in the constructor with Key String.Empty and generator "0",
  ''' not added to Groups here, and returned by GetFilterGroup for an empty key.
  ''' </summary>
  Public ReadOnly Property NullFilterGroup As FilterGroup

  ''' <summary>
  ''' Created by its initializer, so it exists before the constructor body runs and is the first
  ''' collection to get its handlers.
  ''' </summary>
  Public ReadOnly Property Groups As New FilterGroupCollection

  Public ReadOnly Property DataFilters As DataFilterCollection

  Public ReadOnly Property OperationFilters As OperationFilterCollection

  Public ReadOnly Property OverrideFilters As OverrideFilterCollection

  Public ReadOnly Property GroupFolders As FilterGroupFolderCollection

  Public ReadOnly Property GroupGenerators As FilterGroupGeneratorCollection

  ''' <summary>
  ''' Calibrations that operation filters reference by key through their FunctionSelections;
  ''' removing one blanks those keys.
  ''' </summary>
  Public ReadOnly Property FunctionFilters As ObservableKeyedCollection(Of String, FunctionFilter)

  ''' <summary>
  ''' On removal, drops every group whose FolderID equals the removed folder's Key, and each such
  ''' Remove reaches Groups_CollectionChanged, which notifies that group's generator. Changed is
  ''' raised for every action, including the folder adds made by Read.
  ''' </summary>
  Private Sub GroupFolders_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
    If e.Action = Specialized.NotifyCollectionChangedAction.Remove Then  'Delete it's references
      For Each loItem In Me.Groups.Reverse
        If loItem.FolderID.GetValue = CType(e.OldItems(0), FilterGroupFolder).Key Then
          Me.Groups.Remove(loItem)
        End If
      Next
    End If
    RaiseEvent Changed()
  End Sub

  ''' <summary>
  ''' Only Remove does work: the removed group's GeneratorID picks the generator in GroupGenerators
  ''' that receives GroupRemoved. Add and Replace do nothing, and no Changed is raised here; group
  ''' edits reach listeners through Groups_PropertyChanged.
  ''' </summary>
  Private Sub Groups_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

    Select Case e.Action
      Case Specialized.NotifyCollectionChangedAction.Add

      Case Specialized.NotifyCollectionChangedAction.Remove
        Dim loFilterGroup = CType(e.OldItems(0), FilterGroup)
        Me.GroupGenerators.Item(loFilterGroup.GeneratorID.GetValue).GroupRemoved(Me, loFilterGroup)

      Case Specialized.NotifyCollectionChangedAction.Replace


    End Select

  End Sub

  ''' <summary>
  ''' Raises Changed only for the listed property names; other group property changes are ignored.
  ''' The folder case matches whatever FolderID.Name holds rather than a fixed string.
  ''' </summary>
  Private Sub Groups_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
    Dim loGroup As FilterGroup = CType(sender, FilterGroup)
    Select Case e.PropertyName
      Case "Name"
        RaiseEvent Changed()
      Case loGroup.FolderID.Name
        RaiseEvent Changed()
      Case "OperationFilterKeys", "DataFilterKey", "FilterOverrideKey"
        RaiseEvent Changed()
      Case "SelectedSublotsKey"
        RaiseEvent Changed()
    End Select
  End Sub

  ''' <summary>
  ''' The null group is not in Groups, so it has its own handler; only a change of its
  ''' SelectedSublotsKey raises Changed.
  ''' </summary>
  Private Sub NullFilterGroup_PropertyChanged(sender As FilterGroup, e As PropertyChangedEventArgs)
    Select Case e.PropertyName
      Case "SelectedSublotsKey"
        RaiseEvent Changed()
    End Select
  End Sub

  ''' <summary>
  ''' Unlike the other removal handlers, this walks all of e.OldItems. Every operation filter's
  ''' function selection whose FunctionKey names a removed filter is blanked to String.Empty, and
  ''' then Changed is raised once. Adds raise nothing; edits inside a filter arrive through
  ''' FunctionFiltersItemChangedHandler.
  ''' </summary>
  Private Sub FunctionFiltersCollectionChangedHandler(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)

    Select Case e.Action
      Case Specialized.NotifyCollectionChangedAction.Add
        'Do nothing
      Case Specialized.NotifyCollectionChangedAction.Remove
        For Each loOldItem As FunctionFilter In e.OldItems
          For Each loOperationFilter In Me.OperationFilters
            For Each loSelection In loOperationFilter.FunctionSelections
              If loSelection.FunctionKey.GetValue = loOldItem.Key Then
                loSelection.FunctionKey.SetValue(String.Empty)
              End If
            Next
          Next
        Next
        RaiseEvent Changed()
    End Select

  End Sub

  Private Sub FunctionFiltersItemChangedHandler(sender As FunctionFilter, e As PropertyChangedEventArgs)
    RaiseEvent Changed()
  End Sub

  ''' <summary>
  ''' Add raises Changed. Remove first blanks DataFilterKey in any group that pointed to the removed
  ''' filter. CreateCombinedGroup then sees an empty key for that group and skips its data filter
  ''' instead of failing the lookup.
  ''' </summary>
  Private Sub DataFilters_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
    Dim loKey As String
    Select Case e.Action

      Case Specialized.NotifyCollectionChangedAction.Add
        RaiseEvent Changed()

      Case Specialized.NotifyCollectionChangedAction.Remove
        loKey = CType(e.OldItems(0), DataFilter).Key
        For Each loItem In Me.Groups  'Any old references need deleted
          If loItem.DataFilterKey.GetValue = loKey Then
            loItem.DataFilterKey.SetValue(String.Empty)
          End If
        Next
        RaiseEvent Changed()

      Case Specialized.NotifyCollectionChangedAction.Replace


    End Select
  End Sub

  Private Sub DataFilters_ItemChanged(asKey As String)
    RaiseEvent Changed()
  End Sub

  Private Sub DataFilters_ItemNameChanged()
    RaiseEvent Changed()
  End Sub

  ''' <summary>
  ''' Remove strips the removed key from every group's OperationFilterKeys before raising Changed.
  ''' CreateCombinedGroup therefore won't meet that key, and the removals made by MergeFromGenerator
  ''' leave the target's groups consistent.
  ''' </summary>
  Private Sub OperationFilters_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
    Select Case e.Action
      Case Specialized.NotifyCollectionChangedAction.Add
        RaiseEvent Changed()

      Case Specialized.NotifyCollectionChangedAction.Remove
        Dim loKey = CType(e.OldItems(0), OperationFilter).Key
        For Each loItem In Me.Groups  'Any old references need deleted
          If loItem.OperationFilterKeys.IndexOf(loKey) <> -1 Then
            loItem.OperationFilterKeys.Remove(loKey)
          End If
        Next
        RaiseEvent Changed()

      Case Specialized.NotifyCollectionChangedAction.Replace


    End Select
  End Sub

  Private Sub OperationFilterPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
    RaiseEvent Changed()
  End Sub

  ''' <summary>
  ''' Every action just raises Changed; no group keys are cleared when an override filter is
  ''' removed.
  ''' </summary>
  Private Sub OverrideFilters_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
    RaiseEvent Changed()
  End Sub

  Private Sub OverrideFilters_ItemChanged(asKey As String)
    RaiseEvent Changed()
  End Sub

  Private Sub OverrideFilters_ItemNameChanged()
    RaiseEvent Changed()
  End Sub

  ''' <summary>
  ''' Handlers are wired before any content is loaded, so additions made by Read pass through them.
  ''' The null group gets key String.Empty to match GetFilterGroup and is locked against delete,
  ''' move and rename.
  ''' </summary>
  Public Sub New()
    MyBase.New()

    AddHandler Me.Groups.CollectionChanged, AddressOf Me.Groups_CollectionChanged
    AddHandler Me.Groups.PropertyChanged, AddressOf Me.Groups_PropertyChanged

    Me.FunctionFilters = New ObservableKeyedCollection(Of String, FunctionFilter)
    AddHandler Me.FunctionFilters.CollectionChanged, AddressOf Me.FunctionFiltersCollectionChangedHandler
    AddHandler Me.FunctionFilters.PropertyChanged, AddressOf Me.FunctionFiltersItemChangedHandler

    Me.DataFilters = New DataFilterCollection
    AddHandler Me.DataFilters.CollectionChanged, AddressOf Me.DataFilters_CollectionChanged
    AddHandler Me.DataFilters.ItemChanged, AddressOf Me.DataFilters_ItemChanged
    AddHandler Me.DataFilters.ItemNameChanged, AddressOf Me.DataFilters_ItemNameChanged

    Me.OperationFilters = New OperationFilterCollection
    AddHandler Me.OperationFilters.CollectionChanged, AddressOf Me.OperationFilters_CollectionChanged
    AddHandler Me.OperationFilters.PropertyChanged, AddressOf Me.OperationFilterPropertyChanged

    Me.OverrideFilters = New OverrideFilterCollection
    AddHandler Me.OverrideFilters.CollectionChanged, AddressOf Me.OverrideFilters_CollectionChanged
    AddHandler Me.OverrideFilters.ItemChanged, AddressOf Me.OverrideFilters_ItemChanged
    AddHandler Me.OverrideFilters.ItemNameChanged, AddressOf Me.OverrideFilters_ItemNameChanged

    ' The name info gives the null group its display name; its generator id "0" is what
    ' CreateCombinedGroup copies into a combined group built from it.
    Me.NullFilterGroup = New FilterGroup(New FilterGroupCustomName("(Empty group)", ""))
    Me.NullFilterGroup.Key = String.Empty
    Me.NullFilterGroup.GeneratorID.SetValue("0")
    Me.NullFilterGroup.CanDelete.SetValue(False)
    Me.NullFilterGroup.CanMove.SetValue(False)
    Me.NullFilterGroup.CanRename.SetValue(False)
    AddHandler Me.NullFilterGroup.PropertyChanged, AddressOf Me.NullFilterGroup_PropertyChanged

    Me.GroupFolders = New FilterGroupFolderCollection
    AddHandler Me.GroupFolders.CollectionChanged, AddressOf Me.GroupFolders_CollectionChanged

    ' Generators get no handlers here; Read fills the generators already in this collection by
    ' their ID.
    Me.GroupGenerators = New FilterGroupGeneratorCollection()

  End Sub

  ''' <summary>
  ''' Loads a library from the element produced by Write, in an order that matters. Generators come
  ''' first because group loading asks them for settings, and groups come before folders. Each
  ''' operation filter is set up for the project before it reads its XML. The FilterGroups,
  ''' DataFilters and OperationFilters elements must be present, because their SelectSingleNode
  ''' results are used without a check; the other sections are optional.
  ''' </summary>
  Friend Sub Read(aoXML As XPath.XPathNavigator, aoProject As Project)

    Dim loXML = aoXML.SelectSingleNode("GroupGenerators")
    If Not (loXML Is Nothing) Then
      For Each loChild As XPath.XPathNavigator In loXML.SelectChildren(XPath.XPathNodeType.Element)
        ' Looks up the existing generator by its ID attribute and fills it; no generator is
        ' created here.
        Me.GroupGenerators(loChild.SelectSingleNode("@ID").Value).Read(loChild)
      Next
    End If

    ' The null group is written by Write and read back here.
    Dim loNullGroup = aoXML.SelectSingleNode("NullFilterGroup/*")
    If loNullGroup IsNot Nothing Then Me.NullFilterGroup.Read(loNullGroup)

    Dim loLibraryCollection As New FilterLibraryCollection(aoProject.FilterLibrary)
    For Each loMachine In aoProject.MachineProjects
      loLibraryCollection.Add(loMachine.Category, loMachine.FilterLibrary)
    Next

    ' Group notifications are switched off while the groups are added in bulk, and switched back
    ' on once all are in.
    Me.Groups.AllowNotifications = False

    Dim lnVersion As Integer
    ' A missing Version attribute counts as 0; Write always stamps 3, so only files with an older
    ' stamp or none take the first branch.
    Dim loAttr = aoXML.SelectSingleNode("FilterGroups/@Version")
    If loAttr Is Nothing Then
      lnVersion = 0
    Else
      lnVersion = loAttr.ValueAsInt
    End If

    If lnVersion < 3 Then
      ' Older format: a first FilterGroup is parsed only to learn its GeneratorID, and that
      ' generator builds the settings. If it returns Nothing, generator "1" builds them instead
      ' and the group's GeneratorID is forced to "1". Either way the group is rebuilt from the
      ' settings and the same XML is read into it again.
      For Each loChild As XPath.XPathNavigator In aoXML.SelectSingleNode("FilterGroups").SelectChildren(XPath.XPathNodeType.Element)
        Dim loGroup As New FilterGroup(loChild)
        Dim loSettings As FilterGroupNameInfo = Me.GroupGenerators.Item(loGroup.GeneratorID.GetValue).CreateSettings(loGroup)
        If loSettings Is Nothing Then
          loSettings = Me.GroupGenerators.Item("1").CreateSettings(loGroup)
          loGroup = New FilterGroup(loSettings)
          loGroup.Read(loChild)
          loGroup.GeneratorID.SetValue("1")
        Else
          loGroup = New FilterGroup(loSettings)
          loGroup.Read(loChild)
        End If
        Me.Groups.Add(loGroup)
      Next
    Else  'Version 3 or later
      For Each loChild As XPath.XPathNavigator In aoXML.SelectSingleNode("FilterGroups").SelectChildren(XPath.XPathNodeType.Element)
        Dim loFilterGroup As FilterGroup = Nothing
        ' Tries generators in collection order; the first one that returns settings for this
        ' element owns the group, so order decides when several could accept it.
        For Each loGrpGen In Me.GroupGenerators
          Dim loSettings As FilterGroupNameInfo = loGrpGen.CreateSettings(loChild)
          If Not (loSettings Is Nothing) Then
            loFilterGroup = New FilterGroup(loSettings)
            loFilterGroup.Read(loChild)
            ' When the settings are a FilterGroupCustomName whose Name differs from the name just
            ' read from XML, the settings take the XML name so both agree.
            Dim loCustomName = TryCast(loFilterGroup.GeneratorSettings, FilterGroupCustomName)
            If Not (loCustomName Is Nothing OrElse loCustomName.Name = loFilterGroup.Name) Then
              'A change has occured
              loCustomName.Name = loFilterGroup.Name
            End If

            Exit For
          End If
        Next

        Me.Groups.Add(loFilterGroup)
      Next
    End If

    Me.Groups.AllowNotifications = True

    ' Folders load after groups; each add raises Changed through GroupFolders_CollectionChanged.
    loXML = aoXML.SelectSingleNode("GroupFolders")
    If Not (loXML Is Nothing) Then
      For Each loChild As XPath.XPathNavigator In loXML.SelectChildren(XPath.XPathNodeType.Element)
        Dim loParentFolder As New FilterGroupFolder
        loParentFolder.Read(loChild)
        Me.GroupFolders.Add(loParentFolder)
      Next
    End If

    For Each loChild As XPath.XPathNavigator In aoXML.SelectSingleNode("DataFilters").SelectChildren(XPath.XPathNodeType.Element)
      Dim loDataFilter As New DataFilter
      loDataFilter.Read(loChild, True, True)
      Me.DataFilters.Add(loDataFilter)
    Next

    For Each loChild As XPath.XPathNavigator In aoXML.SelectSingleNode("OperationFilters").SelectChildren(XPath.XPathNodeType.Element)
      Dim loOpFilter As New OperationFilter
      ' The new filter is set up for the project first, then Read fills it from XML.
      ProjectFactory.InitializeFilter(loOpFilter, aoProject)
      loOpFilter.Read(loChild, True)
      Me.OperationFilters.Add(loOpFilter)
    Next

    loXML = aoXML.SelectSingleNode("OverrideFilters")
    If Not (loXML Is Nothing) Then
      For Each loChild As XPath.XPathNavigator In loXML.SelectChildren(XPath.XPathNodeType.Element)
        Dim loOverride As New OverrideFilter
        loOverride.Read(loChild, True)
        Me.OverrideFilters.Add(loOverride)
      Next
    End If

  End Sub

  ''' <summary>
  ''' Merges a machine's filter sections into this library by key. A filter with the element's Key
  ''' is reused and read over; otherwise a new one is created for the machine. The Contains check
  ''' keeps a reused filter from being added twice. DataFilters and OperationFilters must exist,
  ''' OverrideFilters and FunctionFilters are optional, and groups, folders and generators are not
  ''' read here.
  ''' </summary>
  Friend Sub Read(aoXML As XPath.XPathNavigator, aoMachine As MachineProject)
    Dim lsKey As String
    Dim loXml = aoXML.SelectSingleNode("DataFilters")
    For Each loChild As XPath.XPathNavigator In loXml.SelectChildren(XPath.XPathNodeType.Element)
      Dim loDataFilter As DataFilter = Nothing
      lsKey = loChild.SelectSingleNode("@Key").Value
      If Not Me.DataFilters.TryGetValue(lsKey, loDataFilter) Then
        ' DataFilter.Read fills only the parameters a filter already holds: those of the machine.
        loDataFilter = MachineFactory.CreateDataFilter(aoMachine, lsKey)
      End If
      loDataFilter.Read(loChild, True, True)
      If Not Me.DataFilters.Contains(loDataFilter) Then
        Me.DataFilters.Add(loDataFilter)
      End If
    Next

    loXml = aoXML.SelectSingleNode("OperationFilters")
    For Each loChild As XPath.XPathNavigator In loXml.SelectChildren(XPath.XPathNodeType.Element)
      Dim loOpFilter As OperationFilter = Nothing
      lsKey = loChild.SelectSingleNode("@Key").Value
      ' New operation filters are set up with the machine's settings before Read fills them.
      If Not Me.OperationFilters.TryGetValue(lsKey, loOpFilter) Then
        loOpFilter = New OperationFilter
        MachineFactory.InitializeFilter(loOpFilter, aoMachine)
      End If
      loOpFilter.Read(loChild, True)
      If Not Me.OperationFilters.Contains(loOpFilter) Then
        Me.OperationFilters.Add(loOpFilter)
      End If
    Next

    loXml = aoXML.SelectSingleNode("OverrideFilters")
    If Not (loXml Is Nothing) Then
      For Each loChild As XPath.XPathNavigator In loXml.SelectChildren(XPath.XPathNodeType.Element)
        Dim loOverride As OverrideFilter = Nothing
        lsKey = loChild.SelectSingleNode("@Key").Value
        If Not Me.OverrideFilters.TryGetValue(lsKey, loOverride) Then
          ' Override filters are created with their key, then set up for the machine.
          loOverride = New OverrideFilter(lsKey)
          MachineFactory.InitializeFilter(loOverride, aoMachine)
        End If
        loOverride.Read(loChild, True)
        If Not Me.OverrideFilters.Contains(loOverride) Then
          Me.OverrideFilters.Add(loOverride)
        End If
      Next
    End If

    loXml = aoXML.SelectSingleNode("FunctionFilters")
    If Not (loXml Is Nothing) Then
      For Each loChild As XPath.XPathNavigator In loXml.SelectChildren(XPath.XPathNodeType.Element)
        Dim loFilter As FunctionFilter = Nothing
        lsKey = loChild.SelectSingleNode("@Key").Value
        If Not Me.FunctionFilters.TryGetValue(lsKey, loFilter) Then
          ' Function filters are created plain, with no machine setup.
          loFilter = New FunctionFilter
        End If
        loFilter.Read(loChild, True)
        If Not Me.FunctionFilters.Contains(loFilter) Then
          Me.FunctionFilters.Add(loFilter)
        End If
      Next
    End If

  End Sub

  ''' <summary>
  ''' Writes one FilterLibrary element with a section per collection. The order differs from Read's,
  ''' which finds each section by name, so the order doesn't matter. FilterGroups is stamped Version
  ''' 3, which sends Read down its generator-probing branch, and only folders that are not built in
  ''' are written.
  ''' </summary>
  Friend Sub Write(aoWriter As XmlWriter)
    aoWriter.WriteStartElement("FilterLibrary")
    aoWriter.WriteAttributeString("Version", "1")

    aoWriter.WriteStartElement("NullFilterGroup")
    aoWriter.WriteAttributeString("Version", "1")
    Me.NullFilterGroup.Write(aoWriter)
    aoWriter.WriteEndElement() 'NullFilterGroup

    aoWriter.WriteStartElement("FilterGroups")
    aoWriter.WriteAttributeString("Version", "3")
    For Each loItem As FilterGroup In Me.Groups
      loItem.Write(aoWriter)
    Next
    aoWriter.WriteEndElement() 'FilterGroups

    aoWriter.WriteStartElement("DataFilters")
    aoWriter.WriteAttributeString("Version", "1")
    For Each loFilter In Me.DataFilters
      loFilter.Write(aoWriter)
    Next
    aoWriter.WriteEndElement() 'DataFilters

    aoWriter.WriteStartElement("OperationFilters")
    aoWriter.WriteAttributeString("Version", "1")
    For Each loFilter In Me.OperationFilters
      loFilter.Write(aoWriter)
    Next
    aoWriter.WriteEndElement() 'OperationFilters

    aoWriter.WriteStartElement("OverrideFilters")
    aoWriter.WriteAttributeString("Version", "1")
    For Each loFilter In Me.OverrideFilters
      loFilter.Write(aoWriter)
    Next
    aoWriter.WriteEndElement() 'OverrideFilters

    aoWriter.WriteStartElement("GroupGenerators")
    aoWriter.WriteAttributeString("Version", "1")
    For Each loGenerator In Me.GroupGenerators
      loGenerator.Write(aoWriter)
    Next
    aoWriter.WriteEndElement() 'GroupGenerators

    aoWriter.WriteStartElement("GroupFolders")
    aoWriter.WriteAttributeString("Version", "1")
    For Each folder In From aoItem In GroupFolders
                       Where Not aoItem.IsBuiltIn
      folder.Write(aoWriter)
    Next
    aoWriter.WriteEndElement() 'GroupFolders

    aoWriter.WriteStartElement("FunctionFilters")
    aoWriter.WriteAttributeString("Version", "1")
    For Each loItem As FunctionFilter In Me.FunctionFilters
      loItem.Write(aoWriter)
    Next
    aoWriter.WriteEndElement() 'FunctionFilters

    aoWriter.WriteEndElement() 'FilterLibrary
    ' Closing flushes the XML into the underlying stream, which Duplicate needs before it rewinds;
    ' the caller's writer can't be used after this.
    aoWriter.Close()
  End Sub

  ''' <summary>
  ''' Pushes the unit system to every data and operation filter; override and function filters are
  ''' not touched by this method.
  ''' </summary>
  Friend Sub SetUnitSystem(aoUnits As UnitInformation)
    For Each loFilter In Me.DataFilters
      loFilter.SetUnitSystem(aoUnits)
    Next
    For Each loFilter In Me.OperationFilters
      loFilter.SetUnitSystem(aoUnits)
    Next
  End Sub

  ''' <summary>
  ''' A key equal to NullFilterGroup.Key (String.Empty) returns the null group, and under VB string
  ''' equality a Nothing key also equals "" and gets it. Any other key missing from Groups leaves
  ''' loGroup as Nothing, which is returned.
  ''' </summary>
  Public Function GetFilterGroup(asKey As String) As FilterGroup
    Dim loGroup As FilterGroup = Nothing
    If asKey = Me.NullFilterGroup.Key Then
      loGroup = Me.NullFilterGroup
    Else
      Me.Groups.TryGetValue(asKey, loGroup)
    End If
    Return loGroup
  End Function

  ''' <summary>
  ''' A key GetFilterGroup doesn't find gives Nothing, which the other overload rejects with
  ''' ArgumentNullException.
  ''' </summary>
  Public Function CreateCombinedGroup(aoMachine As MachineProject, asFilterGroupKey As String) As CombinedFilterGroup
    Return Me.CreateCombinedGroup(aoMachine, Me.GetFilterGroup(asFilterGroupKey))
  End Function

  ''' <summary>
  ''' Builds the group's filters as they apply to one machine. The data filter comes from the
  ''' machine's copy, and each operation filter is the project's filter layered with the machine's
  ''' configured items, time filters, location filters and calibrations. A key missing from either
  ''' library, or a selection with no matching function filter, marks a problem. In that case an
  ''' empty CombinedFilterGroup carrying only the generator id and name is returned instead of a
  ''' partial one.
  ''' </summary>
  Public Function CreateCombinedGroup(aoMachine As MachineProject, aoFilterGroup As FilterGroup) As CombinedFilterGroup
    Dim lbProblems As Boolean
    If aoMachine Is Nothing Then Throw New ArgumentNullException("aoMachine")
    If aoFilterGroup Is Nothing Then Throw New ArgumentNullException("aoFilterGroup")

    Dim loCombined As New CombinedFilterGroup(aoFilterGroup.GeneratorID.GetValue, aoFilterGroup.Name)
    Dim lsDataFilterKey As String = aoFilterGroup.DataFilterKey.GetValue
    ' An empty DataFilterKey, as left after its data filter is removed, skips the data filter
    ' part; a non-empty key must exist in both the machine's library and this one.
    If lsDataFilterKey.Length > 0 Then
      Dim loProjectDataFilter As DataFilter = Nothing
      Dim loMachineDataFilter As DataFilter = Nothing
      If aoMachine.FilterLibrary.DataFilters.TryGetValue(lsDataFilterKey, loMachineDataFilter) AndAlso _
         Me.DataFilters.TryGetValue(lsDataFilterKey, loProjectDataFilter) Then
        ' Parameters come from the machine's data filter and only the GeneratorID from the
        ' project's; items that are not configured are then dropped.
        loMachineDataFilter.CopyTo(loCombined.DataFilter)
        loCombined.DataFilter.GeneratorID.SetValue(loProjectDataFilter.GeneratorID.GetValue)
        For Each loItem In (From item In loCombined.DataFilter.ApplicableItems Where Not item.IsConfigured)
          loCombined.DataFilter.Remove(loItem)
        Next
      Else
        lbProblems = True
      End If
    End If

    If Not (lbProblems) Then
      ' CloseOutput False keeps the MemoryStream open when Using disposes the writer, so the
      ' stream can be rewound and read.
      Dim loWriterSettings As New XmlWriterSettings
      loWriterSettings.Encoding = System.Text.Encoding.Unicode
      loWriterSettings.CloseOutput = False
      For Each lsKey In aoFilterGroup.OperationFilterKeys
        Dim loProjectOpFilter As OperationFilter = Nothing
        Dim loMachineOpFilter As OperationFilter = Nothing
        ' A key missing from either library ends the loop, and the partly built result is
        ' discarded at the end.
        If Not Me.OperationFilters.TryGetValue(lsKey, loProjectOpFilter) OrElse Not aoMachine.FilterLibrary.OperationFilters.TryGetValue(lsKey, loMachineOpFilter) Then
          lbProblems = True
          Exit For
        End If
        Dim loXML As XPath.XPathDocument
        Using oEnhancedStream As New IO.MemoryStream
          Using loWriter = XmlWriter.Create(oEnhancedStream, loWriterSettings)
            ' The project operation filter is serialised here and read back below into a
            ' CombinedOperationFilter set up for the machine. The result is shaped for the machine
            ' but carries the project's settings.
            loProjectOpFilter.Write(loWriter)
          End Using
          oEnhancedStream.Position = 0
          Using loReader = XmlReader.Create(oEnhancedStream)
            loXML = New XPath.XPathDocument(loReader)
          End Using
        End Using
        Dim loNav = loXML.CreateNavigator
        ' Moves from the document root onto the single element that Write produced.
        loNav.MoveToFirstChild()

        'Load the machine values
        Dim loCombinedOpFilter As New CombinedOperationFilter
        MachineFactory.InitializeFilter(loCombinedOpFilter, aoMachine)
        loCombinedOpFilter.Read(loNav, True)
        ' Time filters read from the project copy are dropped; only the machine's are added below.
        loCombinedOpFilter.TimeFilters.Clear()

        'Load the project values
        For Each loItem In (From item In loProjectOpFilter.DataFilter.ApplicableItems Where item.IsConfigured)
          Dim loParam = loCombinedOpFilter.DataFilter.Parameter(loItem.Variable.GetValue)
          If loParam Is Nothing Then
            loParam = loItem.Copy(True)
            loCombinedOpFilter.DataFilter.Add(loItem.Variable.GetValue, loParam)
          Else
            loItem.CopyTo(loParam, True)
          End If
        Next
        'Apply the machine overrides
        For Each loItem In (From item In loMachineOpFilter.DataFilter.ApplicableItems Where item.IsConfigured)
          Dim loParam = loCombinedOpFilter.DataFilter.Parameter(loItem.Variable.GetValue)
          If loParam Is Nothing Then
            loParam = loItem.Copy(True)
            loCombinedOpFilter.DataFilter.Add(loItem.Variable.GetValue, loParam)
          Else
            loItem.CopyTo(loParam, True)
          End If
        Next
        'Time filters are machine-related only
        For Each loTime In loMachineOpFilter.TimeFilters
          Dim loTmpFilter As New TimeFilter
          loTime.CopyTo(loTmpFilter, True)
          loCombinedOpFilter.TimeFilters.Add(loTmpFilter)
        Next
        'Location filters are both project and machine
        Dim loMachIncl = loMachineOpFilter.LocationFilters.Inclusion
        ' When the machine's inclusion is marked Override, the combined inclusion is replaced by a
        ' copy of the machine's; otherwise the inclusion read from the project stays.
        If loMachIncl.Override.GetValue Then
          loCombinedOpFilter.LocationFilters.Remove(loCombinedOpFilter.LocationFilters.Inclusion)
          Dim loInclusion As New LocationFilter
          loMachIncl.CopyTo(loInclusion)
          loCombinedOpFilter.LocationFilters.Add(loInclusion)
        End If
        ' Every machine exclusion is appended as a copy, alongside whatever location filters were
        ' read from the project.
        For Each loItem In loMachineOpFilter.LocationFilters
          If loItem.IsExclusion.GetValue Then
            Dim loBad As New LocationFilter
            loItem.CopyTo(loBad)
            loCombinedOpFilter.LocationFilters.Add(loBad)
          End If
        Next

        'Add the calibrations
        For Each loSelection In (From x In loMachineOpFilter.FunctionSelections Where x.IsValid)
          Dim loGood As FunctionFilter = Nothing
          If aoMachine.FilterLibrary.FunctionFilters.TryGetValue(loSelection.FunctionKey.GetValue, loGood) Then
            Dim loTmpFilter As New FunctionFilter
            loGood.CopyTo(loTmpFilter)
            loCombinedOpFilter.Calibrations.Add(loSelection.Key, loTmpFilter)
          Else
            lbProblems = True
            Exit For
          End If

        Next
        loCombined.OperationFilters.Add(loCombinedOpFilter)

      Next

    End If

    Dim loResult As CombinedFilterGroup
    If lbProblems Then
      loResult = New CombinedFilterGroup(aoFilterGroup.GeneratorID.GetValue, aoFilterGroup.Name)
    Else
      loResult = loCombined
    End If
    Return loResult
  End Function

  ''' <summary>
  ''' Brings aoTarget in line with aoSource, matching mostly by name rather than by key. Operation
  ''' filters are renamed, pruned and added; new override and data filters are added; groups are
  ''' renamed, pruned, added or extended; then folders are pruned and added. Source groups have
  ''' their FolderID rewritten to target folder keys along the way, so aoSource changes too.
  ''' Removals in the target run its handlers, which strip dangling keys and notify generators.
  ''' </summary>
  Public Shared Sub MergeFromGenerator(aoSource As FilterLibrary, aoTarget As FilterLibrary)

    If aoSource Is Nothing Then Throw New ArgumentNullException("aoSource")
    If aoTarget Is Nothing Then Throw New ArgumentNullException("aoTarget")

    Dim loSourceParentFolder As FilterGroupFolder = Nothing
    Dim loTargetParentFolder As FilterGroupFolder
    Dim loSourceOperationFilter As OperationFilter = Nothing
    'Update operation filter names first so group generators will find duplicates
    For Each loTempOpFilter In aoTarget.OperationFilters.Reverse()
      ' Only filters whose Key exists in both libraries are renamed; Ordinal comparison means a
      ' change in letter case alone also renames.
      If aoSource.OperationFilters.TryGetValue(loTempOpFilter.Key, loSourceOperationFilter) Then
        If Not (loTempOpFilter.Name.GetValue.Equals(loSourceOperationFilter.Name.GetValue, StringComparison.Ordinal)) Then
          loTempOpFilter.Name.SetValue(loSourceOperationFilter.Name.GetValue)
        End If
      End If
    Next

    'Remove operation filters that aren't in the source
    For Each loTempOpFilter In aoTarget.OperationFilters.Reverse()
      ' A target filter survives if its name exists in the source or its key does, in which case
      ' it takes the source name. Removing one runs OperationFilters_CollectionChanged, which
      ' takes its key out of every target group.
      If Not aoSource.OperationFilters.ContainsName(loTempOpFilter.Name.GetValue) Then
        If aoSource.OperationFilters.TryGetValue(loTempOpFilter.Key, loSourceOperationFilter) Then
          loTempOpFilter.Name.SetValue(loSourceOperationFilter.Name.GetValue)
        Else
          aoTarget.OperationFilters.Remove(loTempOpFilter)
        End If
      End If
    Next

    'Add new operation filters
    For Each loSrcOpFilter In aoSource.OperationFilters
      ' The loop variable is copied to a local so the lambda captures a value for this iteration
      ' only.
      Dim loCurrentOpFilter = loSrcOpFilter
      If Not aoTarget.OperationFilters.Any(Function(aoItem) aoItem.Name.GetValue = loCurrentOpFilter.Name.GetValue) Then
        aoTarget.OperationFilters.Add(loSrcOpFilter)
      End If
    Next

    'Add new override filters
    For Each loSrcOverride In aoSource.OverrideFilters
      Dim loCurrentOverride = loSrcOverride
      If Not aoTarget.OverrideFilters.Any(Function(aoItem) aoItem.Name.GetValue = loCurrentOverride.Name.GetValue) Then
        aoTarget.OverrideFilters.Add(loSrcOverride)
      End If
    Next

    'Add new data filters
    For Each loSrcData In aoSource.DataFilters
      Dim loCurrentData = loSrcData
      If Not aoTarget.DataFilters.Any(Function(aoItem) aoItem.Name.GetValue = loCurrentData.Name.GetValue) Then
        aoTarget.DataFilters.Add(loSrcData)
      End If
    Next

    'Update any group names
    For Each lsTempKey In aoTarget.Groups.Select(
      Function(aoTempItem) aoTempItem.Key).ToArray()
      Dim loSourceFilterGroup As FilterGroup = Nothing
      Dim loProjectFilterGroup As FilterGroup
      If aoSource.Groups.TryGetValue(lsTempKey, loSourceFilterGroup) Then
        loProjectFilterGroup = aoTarget.Groups(lsTempKey)
        ' Rename takes the source group's generator settings, so the target group with the same
        ' key picks up the source's naming.
        loProjectFilterGroup.Rename(loSourceFilterGroup.GeneratorSettings)
      End If
    Next

    'Remove target groups that do not appear in the filter generator
    For Each loTempFilterGroup In aoTarget.Groups.Reverse
      ' A group is kept only when the source has one with the same name and FolderID. A group
      ' whose folder key differs between libraries is removed even if the name matches, and its
      ' generator is notified through Groups_CollectionChanged.
      If Not aoSource.Groups.Contains(loTempFilterGroup.Name, loTempFilterGroup.FolderID.GetValue) Then
        aoTarget.Groups.Remove(loTempFilterGroup)
      End If
    Next

    'Add new groups, and add new filters to matching groups
    For Each loSrcGroup In aoSource.Groups
      Dim loTargetGroup As FilterGroup

      ' Maps the source group's folder onto the target folder of the same name. If the source
      ' folder isn't found, FolderID becomes ""; if the target has no folder of that name, the
      ' source key is left as it is.
      If aoSource.GroupFolders.TryGetValue(loSrcGroup.FolderID.GetValue, loSourceParentFolder) Then
        loTargetParentFolder = aoTarget.GroupFolders.ItemByName(loSourceParentFolder.Name.GetValue)
        If Not (loTargetParentFolder Is Nothing) Then
          loSrcGroup.FolderID.SetValue(loTargetParentFolder.Key)
        End If
      Else
        loSrcGroup.FolderID.SetValue("")
      End If
      ' Looks the group up in the target by name and the remapped folder id.
      loTargetGroup = aoTarget.Groups.Find(loSrcGroup.Name, loSrcGroup.FolderID.GetValue)

      If loTargetGroup Is Nothing Then
        'New filter group
        aoTarget.Groups.Add(loSrcGroup)

      Else
        ' When the folders are equal, operation filter keys missing from the target group are
        ' appended, but only if the target library holds that operation filter.
        If loTargetGroup.FolderID.GetValue = loSrcGroup.FolderID.GetValue Then
          'Different filter group, but ranks equal folders
          'Add anything not there already
          For Each loItem In loSrcGroup.OperationFilterKeys
            If Not loTargetGroup.OperationFilterKeys.Contains(loItem) AndAlso aoTarget.OperationFilters.Contains(loItem) Then
              loTargetGroup.OperationFilterKeys.Append(loItem)
            End If
          Next

        Else
          'Same group moved to a new parent folder
          'Colliding group names in the same rank
          'This should only happen in rank with a multi-dimension generator
          If loTargetGroup.Key = loSrcGroup.Key Then
            loTargetGroup.FolderID.SetValue(loSrcGroup.FolderID.GetValue)
          Else
            aoTarget.Groups.Add(loSrcGroup)
          End If
        End If
      End If
    Next

    'Delete any parent folders that are not in aoSource
    Dim loSourceF As FilterGroupFolder
    ' Target folders with no same-named source folder are removed, and
    ' GroupFolders_CollectionChanged then removes the target groups filed under them.
    For Each loTempFolder In aoTarget.GroupFolders.Reverse
      loSourceF = aoSource.GroupFolders.ItemByName(loTempFolder.Name.GetValue)
      If (loSourceF Is Nothing) Then aoTarget.GroupFolders.Remove(loTempFolder)
    Next

    'Add any new folders
    Dim loTargetF As FilterGroupFolder
    ' Built-in source folders are never added; others are added when no target folder has their
    ' name.
    For Each loSourceF In (From aoItem In aoSource.GroupFolders
                           Where Not aoItem.IsBuiltIn)
      loTargetF = aoTarget.GroupFolders.ItemByName(loSourceF.Name.GetValue)
      If (loTargetF Is Nothing) Then
        'Brand new directory
        aoTarget.GroupFolders.Add(loSourceF)
      End If
    Next

  End Sub

  ''' <summary>
  ''' Copies the library by serialising it with Write into memory and reading it into a new
  ''' FilterLibrary through the project overload of Read. Write closes the writer, which flushes the
  ''' XML before the stream is rewound. The stream itself stays open because CloseOutput defaults to
  ''' False.
  ''' </summary>
  Public Function Duplicate(aoProject As Project) As FilterLibrary
    Dim loWriterSettings As New XmlWriterSettings
    If aoProject Is Nothing Then Throw New ArgumentNullException("aoProject")
    Dim loLibrary As New FilterLibrary()
    loWriterSettings.Encoding = System.Text.Encoding.Unicode
    Using oEnhancedStream As New IO.MemoryStream
      Dim loWriter As XmlWriter = XmlWriter.Create(oEnhancedStream, loWriterSettings)
      Me.Write(loWriter)
      oEnhancedStream.Position = 0

      Dim loXmlDoc As XPath.XPathDocument
      Using loReader = XmlReader.Create(oEnhancedStream)
        loXmlDoc = New XPath.XPathDocument(loReader)
      End Using
      Dim loNav = loXmlDoc.CreateNavigator
      ' Steps from the document root to the FilterLibrary element, the node under which Read
      ' searches for its sections.
      loNav.MoveToFirstChild()
      loLibrary.Read(loNav, aoProject)
    End Using
    Return loLibrary
  End Function

  ''' <summary>
  ''' Same round trip, but read back through the machine overload, so only the data, operation,
  ''' override and function filter sections reach the copy.
  ''' </summary>
  Public Function Duplicate(aoMachine As MachineProject) As FilterLibrary
    Dim loWriterSettings As New XmlWriterSettings
    Dim loLibrary As New FilterLibrary()
    loWriterSettings.Encoding = System.Text.Encoding.Unicode
    Using oEnhancedStream As New IO.MemoryStream
      Dim loWriter As XmlWriter = XmlWriter.Create(oEnhancedStream, loWriterSettings)
      Me.Write(loWriter)
      oEnhancedStream.Position = 0

      Dim loXmlDoc As XPath.XPathDocument
      Using loReader = XmlReader.Create(oEnhancedStream)
        loXmlDoc = New XPath.XPathDocument(loReader)
      End Using
      Dim loNav = loXmlDoc.CreateNavigator
      loNav.MoveToFirstChild()
      loLibrary.Read(loNav, aoMachine)
    End Using
    Return loLibrary
  End Function

  ''' <summary>
  ''' Makes sure the collection has a DesignName parameter; when it is missing, an Int32 parameter
  ''' with SelectAll False is added. Calling it again is harmless because of the Contains check.
  ''' </summary>
  Friend Shared Sub UpdateFilterDefaults(aoFilters As FilterCollection)
    If Not aoFilters.Contains(eFilterVariable.DesignName) Then
      Dim loDesignName As New FilterParameterInt32
      loDesignName.SelectAll.SetValue(False)
      loDesignName.Variable.SetValue(eFilterVariable.DesignName)
      aoFilters.Add(loDesignName)
    End If
  End Sub

  ''' <summary>
  ''' Returns a plain OperationFilter; being Overridable, a derived library can return another
  ''' OperationFilter type.
  ''' </summary>
  Friend Overridable Function CreateOperationFilter() As OperationFilter
    Return New OperationFilter
  End Function

End Class
