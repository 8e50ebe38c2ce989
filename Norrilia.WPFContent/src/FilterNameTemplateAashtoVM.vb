' A view model for the AASHTO naming template that builds data lot groups and daily filter groups
' in duplicated filter libraries and writes them back only when CommitChanges runs. Each editable
' property pushes its value into one of two settings objects, AashtoDataLotInfo or
' AashtoFilterGroupInfo, then regenerates a name preview from that object. The commands pass those
' settings to the FilterNameTemplateAASHTO generator, which creates or renames groups in the
' copied project library. After data lot groups are created, the lift and offset pick lists for
' daily filters are rebuilt from the group names now in that library. EditGroup loads an existing
' group's settings back into the properties and remembers its old name, which switches the Change
' commands on.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports GalaSoft.MvvmLight.CommandWpf
Imports LORDATIX
Imports LORDATIX.GeoFramework
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports Norrilia.Readers

Public NotInheritable Class FilterNameTemplateAashtoVM
	Inherits FilterNameTemplateVM

	''' <summary>
	''' The generator taken from the duplicated project library, not the live one; CommitChanges
	''' copies its state back to the live generator with the same Key.
	''' </summary>
	Private ReadOnly Property Generator As FilterNameTemplateAASHTO

	''' <summary>
	''' Non-empty only while an existing data lot group loaded by EditGroup is being edited;
	''' ChangeDataLot requires it, and both data lot commands clear it after running.
	''' </summary>
	Private Property PreviousDataLotName As String

	''' <summary>
	''' A separate copy of the edited group's original settings, handed to the generator so it can
	''' rework the old groups, then dropped after one use.
	''' </summary>
	Private Property PreviousDataLotInfo As AashtoDataLotInfo

	''' <summary>
	''' Receives every data lot property change; it must exist before any data lot setter runs,
	''' which is why the constructor creates it before assigning the recent settings.
	''' </summary>
	Private Property DataLotInfo As AashtoDataLotInfo

	Public Property SelectedDefinitions As ListItem(Of String)
		Get
			Return mSelectedDefinitions
		End Get
		Set(ByVal value As ListItem(Of String))
			' Switching definitions only refills the route system, material and offset lists;
			' current selections are left as they are.
			If SetProperty(mSelectedDefinitions, value) Then
				LoadDefinitions()
			End If
		End Set
	End Property
	Private mSelectedDefinitions As ListItem(Of String)
	Public ReadOnly Property DefinitionsList As ReadOnlyCollection(Of ListItem(Of String))
	Private Property SelectedDefinitionModel As FilterNameList
	Public Property SelectedRouteSystem As String
		Get
			Return mSelectedRouteSystem
		End Get
		Set(ByVal value As String)
			If SetProperty(mSelectedRouteSystem, value) Then
				DataLotInfo.RouteSystem = SelectedRouteSystem
				UpdateDataLotNamePreview()
			End If
		End Set
	End Property
	Private mSelectedRouteSystem As String = ""
	Private ReadOnly Property RouteSystemListSource As ObservableCollection(Of String)
	Public ReadOnly Property RouteSystemList As ReadOnlyObservableCollection(Of String)
	Public Property RouteNumber As String
		Get
			Return mRouteNumber
		End Get
		Set(ByVal value As String)
			If SetProperty(mRouteNumber, value) Then
				DataLotInfo.RouteName = RouteNumber
				UpdateDataLotNamePreview()
			End If
		End Set
	End Property
	Private mRouteNumber As String = ""
	Private ReadOnly MaterialListSource As ObservableCollection(Of String)
	Public ReadOnly Property MaterialList As ReadOnlyObservableCollection(Of String)
	Public Property SelectedMaterial As String
		Get
			Return mSelectedMaterial
		End Get
		Set(ByVal value As String)
			If SetProperty(mSelectedMaterial, value) Then
				DataLotInfo.Material = SelectedMaterial
				UpdateDataLotNamePreview()
			End If
		End Set
	End Property
	Private mSelectedMaterial As String = ""
	Public Property LiftNumber As String
		Get
			Return mLiftNumber
		End Get
		Set(ByVal value As String)
			If SetProperty(mLiftNumber, value) Then
				Dim lnLiftNumber As Integer
				' Text that does not parse as an integer, such as "3a", leaves the previous
				' LiftNumber in DataLotInfo while the preview is still regenerated.
				If Integer.TryParse(LiftNumber, lnLiftNumber) Then
					DataLotInfo.LiftNumber = lnLiftNumber
				End If
				UpdateDataLotNamePreview()
			End If
		End Set
	End Property
	Private mLiftNumber As String = ""
	Private ReadOnly Property CenterlineOffsetsSource As ObservableCollection(Of String)
	Public Property CenterlineOffsets As ReadOnlyObservableCollection(Of String)
	Public Property CenterlineOffset As String
		Get
			Return mCenterlineOffset
		End Get
		Set(ByVal value As String)
			If SetProperty(mCenterlineOffset, value) Then
				DataLotInfo.CenterlineOffset = CenterlineOffset
				' CenterlineOffset is free text; when the typed value is not one of the listed
				' offsets, the list selection is cleared so it does not show a different value.
				If Not CenterlineOffsets.Contains(value) Then
					SelectedCenterlineOffset = Nothing
				End If
				UpdateDataLotNamePreview()
			End If
		End Set
	End Property
	Private mCenterlineOffset As String = ""
	Public Property SelectedCenterlineOffset As String
		Get
			Return mSelectedCenterlineOffset
		End Get
		Set(ByVal value As String)
			SetProperty(mSelectedCenterlineOffset, value)
		End Set
	End Property
	Private mSelectedCenterlineOffset As String = ""
	Public ReadOnly Property TravelDirections As ReadOnlyCollection(Of ListItem(Of eTravelDirection))
	Public Property SelectedTravelDirection As ListItem(Of eTravelDirection)
		Get
			Return mSelectedTravelDirection
		End Get
		Set(ByVal value As ListItem(Of eTravelDirection))
			If SetProperty(mSelectedTravelDirection, value) Then
				' A null item, or one whose value is None, stores an empty direction rather than
				' its text.
				If value IsNot Nothing AndAlso value.Value <> eTravelDirection.None Then
					DataLotInfo.TravelDirection = SelectedTravelDirection.Text
				Else
					DataLotInfo.TravelDirection = ""
				End If
				UpdateDataLotNamePreview()
			End If
		End Set
	End Property
	Private mSelectedTravelDirection As ListItem(Of eTravelDirection)
	Public Property DataLotNamePreview As String
		Get
			Return mDataLotNamePreview
		End Get
		Set(ByVal value As String)
			SetProperty(mDataLotNamePreview, value)
		End Set
	End Property
	Private mDataLotNamePreview As String

	''' <summary>
	''' Set by EditGroup for a daily filter group; ChangeDataLotGroup is enabled only while it is
	''' non-empty.
	''' </summary>
	Private Property PreviousFilterGroupName As String

	Private Property FilterGroupInfo As AashtoFilterGroupInfo

	''' <summary>
	''' Range of machine timestamps across the project, computed in the constructor and used to
	''' clamp the remembered selected date.
	''' </summary>
	Public Property MinDate As Date
	Public Property MaxDate As Date
	Public Property LotNumber As String
		Get
			Return mLotNumber
		End Get
		Set(ByVal value As String)
			If SetProperty(mLotNumber, value) Then
				FilterGroupInfo.Number = value
				UpdateFilterGroupNamePreview()
			End If
		End Set
	End Property
	Private mLotNumber As String

	Public Property SelectedDate As Date
		Get
			Return mSelectedDate
		End Get
		Set(ByVal value As Date)
			If SetProperty(mSelectedDate, value) Then
				FilterGroupInfo.SelectedDate = value
				UpdateFilterGroupNamePreview()
			End If
		End Set
	End Property
	Private mSelectedDate As Date
	Public ReadOnly Property DataLotLiftsSource As ObservableCollection(Of ListItem(Of String))
	Public ReadOnly Property DataLotLifts As ReadOnlyObservableCollection(Of ListItem(Of String))
	Public Property SelectedDataLotLift As ListItem(Of String)
		Get
			Return mSelectedDataLotLift
		End Get
		Set(ByVal value As ListItem(Of String))
			If SetProperty(mSelectedDataLotLift, value) Then
				If value Is Nothing Then
					FilterGroupInfo.Lift = ""
				Else
					FilterGroupInfo.Lift = value.Text
				End If
				UpdateFilterGroupNamePreview()
			End If
		End Set
	End Property
	Private mSelectedDataLotLift As ListItem(Of String)
	Public ReadOnly Property DataLotOffsetsSource As ObservableCollection(Of ListItem(Of String))
	Public ReadOnly Property DataLotOffsets As ReadOnlyObservableCollection(Of ListItem(Of String))
	Public Property SelectedDataLotOffset As ListItem(Of String)
		Get
			Return mSelectedDataLotOffset
		End Get
		Set(ByVal value As ListItem(Of String))
			If SetProperty(mSelectedDataLotOffset, value) Then
				If value Is Nothing Then
					FilterGroupInfo.CenterlineOffset = ""
				Else
					FilterGroupInfo.CenterlineOffset = value.Text
				End If
				UpdateFilterGroupNamePreview()
			End If
		End Set
	End Property
	Private mSelectedDataLotOffset As ListItem(Of String)
	Public Property FilterGroupNamePreview As String
		Get
			Return mFilterGroupNamePreview
		End Get
		Set(ByVal value As String)
			SetProperty(mFilterGroupNamePreview, value)
		End Set
	End Property
	Private mFilterGroupNamePreview As String


#Region " FilterGroups.CollectionChanged handler "

	''' <summary>
	''' Removing a group can free a name, so the daily filter command re-checks whether its
	''' previewed name is now available.
	''' </summary>
	Private Sub FilterGroups_CollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
		If e.Action = NotifyCollectionChangedAction.Remove Then
			AddDailyFilter.RaiseCanExecuteChanged()
		End If
	End Sub

#End Region

#Region " FilterGroups.PropertyChanged handler "

	''' <summary>
	''' A renamed group can free or take the previewed name, so only Name changes trigger the
	''' re-check.
	''' </summary>
	Private Sub FilterGroups_PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
		If e.PropertyName = "Name" Then
			AddDailyFilter.RaiseCanExecuteChanged()
		End If
	End Sub

#End Region

	Public ReadOnly Property ChangeDataLot As New RelayCommand(AddressOf ChangeDataLot_Execute, AddressOf ChangeDataLot_CanExecute)
	Public Function ChangeDataLot_CanExecute() As Boolean
		' A valid data lot name is required first; renaming also needs an edited group, a
		' non-empty preview and a preview name not already found by Groups.Contains for this
		' folder key.
		Dim llRet As Boolean = DataLotInfo.IsValidDataLotName()
		If llRet Then
			llRet = Not String.IsNullOrEmpty(PreviousDataLotName) AndAlso
					Not String.IsNullOrEmpty(DataLotNamePreview) AndAlso
					Not LibraryChanges.ProjectLibrary.Groups.Contains(DataLotNamePreview, "541595462CCC47D89DE39A9E2B5EDAB5")
		End If
		Return llRet
	End Function
	Public Sub ChangeDataLot_Execute()
		CreateDataLotGroups()
		PreviousDataLotName = ""
		' update the lifts, may have added a new lift
		UpdateLiftsForGroup()
		UpdateOffsetsForGroup()
	End Sub

	Public ReadOnly Property AddDataLot As New RelayCommand(AddressOf AddDataLot_Execute, AddressOf AddDataLot_CanExecute)
	Public Function AddDataLot_CanExecute() As Boolean
		Dim llRet As Boolean = DataLotInfo.IsValidDataLotName()
		' An empty preview skips the name lookup, so the result is then only the validity check.
		If llRet AndAlso Not String.IsNullOrEmpty(DataLotNamePreview) Then
			llRet = Not LibraryChanges.ProjectLibrary.Groups.Contains(DataLotNamePreview, "541595462CCC47D89DE39A9E2B5EDAB5")
		End If
		Return llRet
	End Function
	Public Sub AddDataLot_Execute()
		CreateDataLotGroups()
		PreviousDataLotName = ""
		' update the lifts, may have added a new lift
		UpdateLiftsForGroup()
		UpdateOffsetsForGroup()
	End Sub

	Public ReadOnly Property ChangeDataLotGroup As New RelayCommand(AddressOf ChangeDataLotGroup_Execute, AddressOf ChangeDataLotGroup_CanExecute)
	Public Function ChangeDataLotGroup_CanExecute() As Boolean
		' Uses the same folder key that EditGroup treats as daily filter groups, so a name already
		' taken there blocks the rename.
		Return Not String.IsNullOrEmpty(PreviousFilterGroupName) AndAlso
				Not String.IsNullOrEmpty(FilterGroupNamePreview) AndAlso
				Not LibraryChanges.ProjectLibrary.Groups.Contains(FilterGroupNamePreview, "3363BC5ED724437287C205E58D10A277")
	End Function
	Public Sub ChangeDataLotGroup_Execute()
		' This overload receives the old name so the generator works on the existing group; the
		' key it returns is kept in FirstNewGroupKey before the change is signalled.
		FirstNewGroupKey = Generator.CreateGroups(Project, LibraryChanges, PreviousFilterGroupName, FilterGroupInfo)
		PreviousFilterGroupName = ""
		OnGroupsChanged()
	End Sub

	Public ReadOnly Property AddDailyFilter As New RelayCommand(AddressOf AddDailyFilter_Execute, AddressOf AddDailyFilter_CanExecute)
	Public Function AddDailyFilter_CanExecute() As Boolean
		Return Not String.IsNullOrEmpty(FilterGroupNamePreview) AndAlso
				Not LibraryChanges.ProjectLibrary.Groups.Contains(FilterGroupNamePreview, "3363BC5ED724437287C205E58D10A277")
	End Function
	Public Sub AddDailyFilter_Execute()
		FirstNewGroupKey = Generator.CreateGroups(Project, LibraryChanges, FilterGroupInfo)
		PreviousFilterGroupName = ""
		OnGroupsChanged()
	End Sub

	Public Sub New(ByVal aoProject As Project)
		' The base class receives a duplicate of the project filter library, and every machine
		' library is duplicated too, so all edits stay in copies until CommitChanges.
		MyBase.New(aoProject.FilterLibrary.Duplicate(aoProject))
		ID = "2"
		Name = "AASHTO"
		Project = aoProject

		' Create a copy for the changes
		For Each m As MachineProject In Project.MachineProjects
			LibraryChanges.Add(m.Category, m.FilterLibrary.Duplicate(m))
		Next

		' The generator is looked up by ID "2" in the copied library; a different type under that
		' ID would make DirectCast throw.
		_Generator = DirectCast(LibraryChanges.ProjectLibrary.GroupGenerators.Item(ID), FilterNameTemplateAASHTO)

		_RouteSystemListSource = New ObservableCollection(Of String)
		_RouteSystemList = New ReadOnlyObservableCollection(Of String)(RouteSystemListSource)
		MaterialListSource = New ObservableCollection(Of String)
		_MaterialList = New ReadOnlyObservableCollection(Of String)(MaterialListSource)
		_CenterlineOffsetsSource = New ObservableCollection(Of String)
		CenterlineOffsets = New ReadOnlyObservableCollection(Of String)(CenterlineOffsetsSource)

		' Setup the data lot route system selector
		Dim llTravelDirections As New Collection(Of ListItem(Of eTravelDirection))
		llTravelDirections.Add(New ListItem(Of eTravelDirection)(TravelDirection.ToString(eTravelDirection.None), eTravelDirection.None))
		llTravelDirections.Add(New ListItem(Of eTravelDirection)(TravelDirection.ToString(eTravelDirection.NorthBound), eTravelDirection.NorthBound))
		llTravelDirections.Add(New ListItem(Of eTravelDirection)(TravelDirection.ToString(eTravelDirection.SouthBound), eTravelDirection.SouthBound))
		llTravelDirections.Add(New ListItem(Of eTravelDirection)(TravelDirection.ToString(eTravelDirection.EastBound), eTravelDirection.EastBound))
		llTravelDirections.Add(New ListItem(Of eTravelDirection)(TravelDirection.ToString(eTravelDirection.WestBound), eTravelDirection.WestBound))
		_TravelDirections = New ReadOnlyCollection(Of ListItem(Of eTravelDirection))(llTravelDirections)

		' Setup the data lot definitions list
		Dim loDefinitions As New Collection(Of ListItem(Of String))
		For Each loModel As FilterNameList In Workspace.Options.DefinitionsModel
			loDefinitions.Add(New ListItem(Of String)(loModel.Name.GetValue(), loModel.Key))
		Next

		_DefinitionsList = New ReadOnlyCollection(Of ListItem(Of String))(loDefinitions.OrderBy(Function(item) item.Text).ToList())
		' Selecting the first definition runs LoadDefinitions, which fills the route system list
		' that the recent route system is matched against a few lines below.
		SelectedDefinitions = DefinitionsList.FirstOrDefault()

		DataLotInfo = New AashtoDataLotInfo()
		FilterGroupInfo = New AashtoFilterGroupInfo()

		' SingleOrDefault yields Nothing when the remembered route system is not in the current
		' definition's list, and throws if it appears more than once.
		SelectedRouteSystem = RouteSystemList.SingleOrDefault(Function(item) item = Generator.RecentDataLotSettings.RouteSystem)
		RouteNumber = Generator.RecentDataLotSettings.RouteName
		SelectedMaterial = Generator.RecentDataLotSettings.Material
		LiftNumber = $"{Generator.RecentDataLotSettings.LiftNumber}"
		CenterlineOffset = Generator.RecentDataLotSettings.CenterlineOffset
		' A remembered direction text with no matching item falls back to the first item, the None
		' direction.
		SelectedTravelDirection = TravelDirections.SingleOrDefault(Function(item) item.Text = Generator.RecentDataLotSettings.TravelDirection)
		If SelectedTravelDirection Is Nothing Then
			SelectedTravelDirection = TravelDirections.First()
		End If

		_AddDailyFilter = New RelayCommand(AddressOf AddDailyFilter_Execute, AddressOf AddDailyFilter_CanExecute)
		' Find the start and end dates for the entire project
		MinDate = Date.MaxValue
		MaxDate = Date.MinValue
		For Each m As MachineProject In Project.MachineProjects
			If MinDate > m.MinTimestamp.GetValue() Then MinDate = m.MinTimestamp.GetValue()
			If MaxDate < m.MaxTimestamp.GetValue() Then MaxDate = m.MaxTimestamp.GetValue()
		Next

		Dim ldRecentDate As Date = Generator.RecentGroupSettings.SelectedDate
		' Example: machines span day 1 to day 5 and the remembered date is day 10, so SelectedDate
		' becomes day 1; a remembered day 3 is kept.
		If ldRecentDate < MinDate OrElse ldRecentDate > MaxDate Then
			SelectedDate = MinDate
		Else
			SelectedDate = ldRecentDate
		End If

		' Setup the data lot lifts list
		_DataLotLiftsSource = New ObservableCollection(Of ListItem(Of String))
		_DataLotLifts = New ReadOnlyObservableCollection(Of ListItem(Of String))(DataLotLiftsSource)
		' Lifts must be listed before the offsets, because UpdateOffsetsForGroup splits group
		' names using the current lift names.
		UpdateLiftsForGroup()
		SelectedDataLotLift = DataLotLifts.SingleOrDefault(Function(item) item.Text = Generator.RecentGroupSettings.Lift)
		If SelectedDataLotLift Is Nothing Then
			SelectedDataLotLift = DataLotLifts.FirstOrDefault()
		End If

		' Setup the data lot offsets list
		_DataLotOffsetsSource = New ObservableCollection(Of ListItem(Of String))
		_DataLotOffsets = New ReadOnlyObservableCollection(Of ListItem(Of String))(DataLotOffsetsSource)
		UpdateOffsetsForGroup()
		SelectedDataLotOffset = DataLotOffsets.SingleOrDefault(Function(item) item.Text = Generator.RecentGroupSettings.CenterlineOffset)
		If SelectedDataLotOffset Is Nothing Then
			SelectedDataLotOffset = DataLotOffsets.FirstOrDefault()
		End If

		' Handlers attach to the copied library's groups, which the commands modify, so
		' AddDailyFilter availability follows those edits.
		AddHandler LibraryChanges.ProjectLibrary.Groups.CollectionChanged, AddressOf FilterGroups_CollectionChanged
		AddHandler LibraryChanges.ProjectLibrary.Groups.PropertyChanged, AddressOf FilterGroups_PropertyChanged

		Ready = True
	End Sub

	Private Sub CreateDataLotGroups()
		' With no edited group the generator only creates new data lot groups; otherwise it also
		' gets the original settings, which are then discarded so a later add is treated as new.
		If PreviousDataLotInfo Is Nothing Then
			Generator.CreateGroups(LibraryChanges.ProjectLibrary.Groups, DataLotInfo)
		Else
			Generator.CreateGroups(LibraryChanges.ProjectLibrary.Groups, DataLotInfo, PreviousDataLotInfo)
			PreviousDataLotInfo = Nothing
		End If
		OnGroupsChanged()
	End Sub

	''' <summary>
	''' Applies the changes to the live library.
	''' </summary>
	''' <remarks></remarks>
	Friend Overrides Sub CommitChanges()
		' Generator state, such as the remembered settings, is copied onto the live generator that
		' has the same Key.
		Generator.CopyTo(Project.FilterLibrary.GroupGenerators.Item(Generator.Key))

		' first merge the filters for each machine category
		For Each loKvp As KeyValuePair(Of eMachineCategory, FilterLibrary) In LibraryChanges
			' Entries keyed None are skipped here; each other category's copy is merged into the
			' live library of the machine project with that category, and the project-level copy
			' is merged last.
			If Not loKvp.Key = eMachineCategory.None Then
				FilterLibrary.MergeFromGenerator(loKvp.Value, Project.MachineProjects.ItemByCategory(loKvp.Key).FilterLibrary)
			End If
		Next

		' then merge the newly created filters to the project library
		FilterLibrary.MergeFromGenerator(LibraryChanges.ProjectLibrary, Project.FilterLibrary)
	End Sub

	Private Sub LoadDefinitions()
		If SelectedDefinitions Is Nothing Then
			SelectedDefinitionModel = Nothing
			Exit Sub
		End If
		' The list item's Value holds the definition model's Key, so the model is fetched by that
		' key.
		SelectedDefinitionModel = Workspace.Options.DefinitionsModel.Item(SelectedDefinitions.Value)

		' Setup the route system list
		RouteSystemListSource.Clear()
		For Each lsRouteSystem As String In SelectedDefinitionModel.Routes
			RouteSystemListSource.Add(lsRouteSystem)
		Next

		' Setup the material list
		MaterialListSource.Clear()
		For Each lsMaterial As String In SelectedDefinitionModel.Materials
			MaterialListSource.Add(lsMaterial)
		Next

		' Setup the offset list
		CenterlineOffsetsSource.Clear()
		For Each loOffset As String In SelectedDefinitionModel.CenterlineOffsets
			CenterlineOffsetsSource.Add(loOffset)
		Next
	End Sub

	Private Sub UpdateLiftsForGroup()
		' The query is lazy, so each lookup below re-reads the current groups in this folder that
		' belong to this generator.
		Dim laoGroups As IEnumerable(Of FilterGroup) = LibraryChanges.ProjectLibrary.Groups.Where(Function(item) item.FolderID.GetValue() = "1649ECBF6950445BB3F1F50C257E270C" AndAlso
																														item.GeneratorID.GetValue() = Generator.Key)

		' First remove any lifts that are no longer needed
		For Each loLift As ListItem(Of String) In DataLotLiftsSource.Reverse()
			' Reverse() buffers the items first, so removing lifts inside the loop does not
			' disturb the enumeration.
			Dim lsName As String = loLift.Text
			If laoGroups.None(Function(item) item.Name = lsName) Then
				DataLotLiftsSource.Remove(loLift)
			End If
		Next

		' New lift names are appended after the existing ones; each item's text is the group name
		' and its value is empty.
		For Each loItem As FilterGroup In laoGroups
			Dim lsName As String = loItem.Name
			If DataLotLiftsSource.None(Function(item) item.Text = lsName) Then
				DataLotLiftsSource.Add(New ListItem(Of String)(loItem.Name, ""))
			End If
		Next
	End Sub

	Private Sub UpdateOffsetsForGroup()
		' Offsets come from groups in the data lot folder, whose names are expected to begin with
		' a lift name and a hyphen.
		Dim laoGroups As IEnumerable(Of FilterGroup) = LibraryChanges.ProjectLibrary.Groups.Where(Function(item) item.FolderID.GetValue() = "541595462CCC47D89DE39A9E2B5EDAB5" AndAlso
																														item.GeneratorID.GetValue() = Generator.Key)

		' First remove any offsets that are no longer needed
		For Each loOffset As ListItem(Of String) In DataLotOffsetsSource.Reverse()
			Dim lsName As String = loOffset.Text
			' An offset is kept while any group name ends with it; the comparison is
			' case-sensitive.
			If laoGroups.None(Function(item) item.Name.EndsWith(lsName)) Then
				DataLotOffsetsSource.Remove(loOffset)
			End If
		Next
		' Create a list of unique centerline offsets
		Dim loCenterlineOffsets As New HashSet(Of String)
		For Each loGroup As FilterGroup In laoGroups
			For Each loItem As ListItem(Of String) In DataLotLifts
				Dim lsName As String = loItem.Text + "-"
				' Example: lift "L2" and group "L2-CL5" give offset "CL5"; Replace strips every
				' occurrence of "L2-" in the name, and only the first matching lift is used.
				If loGroup.Name.StartsWith(lsName, StringComparison.CurrentCulture) Then
					loCenterlineOffsets.Add(loGroup.Name.Replace(lsName, ""))
					Exit For
				End If
			Next
		Next

		For Each lsOffset As String In loCenterlineOffsets
			' The HashSet compares case-sensitively but this check ignores case, so of "cl5" and
			' "CL5" only the first one met is added.
			If DataLotOffsets.None(Function(item) String.Equals(lsOffset, item.Text, StringComparison.OrdinalIgnoreCase)) Then
				DataLotOffsetsSource.Add(New ListItem(Of String)(lsOffset, ""))
			End If
		Next
	End Sub

	Private Sub UpdateDataLotNamePreview()
		' Both data lot commands depend on the preview, so their availability is refreshed every
		' time it changes.
		DataLotNamePreview = DataLotInfo.CreateName()
		AddDataLot.RaiseCanExecuteChanged()
		ChangeDataLot.RaiseCanExecuteChanged()
	End Sub

	Private Sub UpdateFilterGroupNamePreview()
		' Only the preview is refreshed here; the daily filter commands are re-checked on group
		' changes instead.
		FilterGroupNamePreview = FilterGroupInfo.CreateName()
	End Sub

	Friend Overrides Sub EditGroup(ByVal asGroupKey As String)
		Dim loGroup As FilterGroup = Nothing
		' An unknown key, or a group in neither of the two folder keys checked below, changes
		' nothing.
		If LibraryChanges.ProjectLibrary.Groups.TryGetValue(asGroupKey, loGroup) Then
			If loGroup.FolderID.GetValue() = "541595462CCC47D89DE39A9E2B5EDAB5" Then
				' this is a data lot group
				PreviousDataLotName = loGroup.Name
				' Two independent copies are made: one stays untouched for the generator, and the
				' other is edited through the properties.
				PreviousDataLotInfo = New AashtoDataLotInfo(CType(loGroup.GeneratorSettings, AashtoDataLotInfo))
				DataLotInfo = New AashtoDataLotInfo(CType(loGroup.GeneratorSettings, AashtoDataLotInfo))

				' Each setter writes its lookup result back into DataLotInfo, so a value missing
				' from the current definition's lists is replaced by Nothing.
				SelectedRouteSystem = RouteSystemList.SingleOrDefault(Function(item) item = DataLotInfo.RouteSystem)
				RouteNumber = DataLotInfo.RouteName

				SelectedMaterial = MaterialList.SingleOrDefault(Function(item) item = DataLotInfo.Material)
				LiftNumber = $"{DataLotInfo.LiftNumber}"
				' The selection is set before the text, so when the text is not a listed offset
				' the CenterlineOffset setter clears the selection again.
				SelectedCenterlineOffset = CenterlineOffsets.SingleOrDefault(Function(item) item = DataLotInfo.CenterlineOffset)
				CenterlineOffset = DataLotInfo.CenterlineOffset

				' An empty stored direction selects the first item, the None direction, rather
				' than looking up an empty text.
				If String.IsNullOrEmpty(DataLotInfo.TravelDirection) Then
					SelectedTravelDirection = TravelDirections.First()
				Else
					SelectedTravelDirection = TravelDirections.SingleOrDefault(Function(item) item.Text = DataLotInfo.TravelDirection)
				End If

			ElseIf loGroup.FolderID.GetValue() = "3363BC5ED724437287C205E58D10A277" Then
				' this is a daily filter group
				PreviousFilterGroupName = loGroup.Name
				FilterGroupInfo = New AashtoFilterGroupInfo(CType(loGroup.GeneratorSettings, AashtoFilterGroupInfo))
				LotNumber = FilterGroupInfo.Number
				SelectedDate = FilterGroupInfo.SelectedDate
				Dim lsLift As String = FilterGroupInfo.Lift
				' Lift and offset are matched by text against the current lists; an unmatched
				' value leaves the selection empty, and the setter then stores an empty string in
				' FilterGroupInfo.
				SelectedDataLotLift = DataLotLifts.SingleOrDefault(Function(item) item.Text = lsLift)
				lsLift = FilterGroupInfo.CenterlineOffset
				SelectedDataLotOffset = DataLotOffsets.SingleOrDefault(Function(item) item.Text = lsLift)
			End If
		End If
	End Sub

End Class
