' A view model that lists the imported files of every machine project in a project and shows the
' selected file's data on a set of maps. Each model file collection is mirrored into one
' observable list through CollectionChanged handlers, and every update is marshalled to the UI
' dispatcher. Picking exactly one file builds a filter on that file's lookup ID. That filter
' yields a data view, which is pushed to every map child together with a data source and a legend.
' Map settings are saved and loaded through the map parent, and Dispose removes the handlers that
' the constructor and AddMachineProject attach.
Imports Norrilia.Reports
Imports Norrilia.Common
Imports Norrilia.Readers
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Windows
Imports LORDATIX.Properties

Public NotInheritable Class FileManagerVM
	Inherits Norrilia.Reports.ContentVM
	Implements IDisposable

#Region "'IDisposable Support"
	Private disposedValue As Boolean

	'This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

	''' <summary>
	''' Cleanup runs only once, guarded by disposedValue. Removing the handlers stops the project's
	''' collections from calling back into this instance after it is disposed.
	''' </summary>
	Private Sub Dispose(ByVal disposing As Boolean)
		If Not disposedValue Then
			If disposing Then
				If MapVM IsNot Nothing Then
					MapVM.Dispose()
				End If

				If CurrentProject IsNot Nothing Then
					RemoveHandler CurrentProject.MachineProjects.CollectionChanged, AddressOf MachineProjects_CollectionChanged
					For Each loMachineProject In CurrentProject.MachineProjects
						RemoveHandler loMachineProject.ImportedFiles.CollectionChanged, AddressOf ImportedFiles_CollectionChanged
					Next
				End If
			End If

			Me.disposedValue = True
		End If
	End Sub
#End Region

#Region "Constructor"
	''' <summary>
	''' The map children are set to show only filtered data, with their data source pickers hidden,
	''' because SetDataSource chooses the source itself. CanRemoveFile starts False because no file
	''' is selected yet.
	''' </summary>
	Public Sub New(ByVal aMapParentViewModel As MapParentVM, ByVal aoProject As Project)
		Me.CurrentProject = aoProject
		_MapVM = aMapParentViewModel
		MapVM.ViewFilterOptionsVisibility = Visibility.Collapsed

		For Each loMapChild In MapVM.MapViewModels
			loMapChild.ViewFilteredDataOnly = True
			loMapChild.ShowDataSources = False
			loMapChild.DataSourcesVisibility = Visibility.Collapsed
		Next

		' This must exist before AddMachineProject runs below, since that method adds to it.
		_ImportedFilesInternal = New ObservableCollection(Of ImportedFileVM)

		For Each loMachineProject In CurrentProject.MachineProjects
			AddMachineProject(loMachineProject)
		Next

		' The read-only wrapper is a live view, so later additions to the internal list show
		' through it.
		_ImportedFiles = New ReadOnlyObservableCollection(Of ImportedFileVM)(ImportedFilesInternal)

		' The handler is attached only after the loop, so the existing machine projects are not
		' added twice.
		AddHandler CurrentProject.MachineProjects.CollectionChanged, New System.Collections.Specialized.NotifyCollectionChangedEventHandler(AddressOf MachineProjects_CollectionChanged)

		CanRemoveFile = Me.SelectedFile IsNot Nothing
	End Sub
#End Region

#Region "Properties"
	Private _MapVM As MapParentVM
	Public ReadOnly Property MapVM As MapParentVM
		Get
			Return _MapVM
		End Get
	End Property

	Private _CurrentProject As Common.Project
	Private Property CurrentProject As Common.Project
		Get
			Return _CurrentProject
		End Get
		Set(value As Common.Project)
			_CurrentProject = value
		End Set
	End Property

	Private _CurrentMachineProject As MachineProject
	''' <summary>
	''' Only the SelectedFile setter assigns this. It stays Nothing until a file is first selected
	''' and keeps its last value when the selection is cleared, so RemoveFile and SetDataSource act
	''' on the last selected file's project.
	''' </summary>
	Private Property CurrentMachineProject As MachineProject
		Get
			Return _CurrentMachineProject
		End Get
		Set(value As MachineProject)
			_CurrentMachineProject = value
		End Set
	End Property

	Private _Visible As Boolean
	Public Property Visible As Boolean
		Get
			Return _Visible
		End Get
		Set(value As Boolean)
			_Visible = value
		End Set
	End Property

	Private _ImportedFilesInternal As ObservableCollection(Of ImportedFileVM)
	Private ReadOnly Property ImportedFilesInternal As ObservableCollection(Of ImportedFileVM)
		Get
			Return _ImportedFilesInternal
		End Get
	End Property

	Private _ImportedFiles As ReadOnlyObservableCollection(Of ImportedFileVM)
	Public ReadOnly Property ImportedFiles As ReadOnlyObservableCollection(Of ImportedFileVM)
		Get
			Return _ImportedFiles
		End Get
	End Property

	Private mSelectionCount As Integer
	''' <summary>
	''' The view sets this. The map shows a file's data only when the count is exactly 1, so any
	''' change rebuilds the map state and refreshes CanExport.
	''' </summary>
	Public Property SelectionCount As Integer
		Get
			Return mSelectionCount
		End Get
		Set(value As Integer)
			If [Set](mSelectionCount, value) Then
				SetDataSource()
				RaisePropertyChanged(NameOf(CanExport))
			End If
		End Set
	End Property

	' The context menu's Export needs at least one selected file.
	Public ReadOnly Property CanExport As Boolean
		Get
			Return SelectionCount > 0
		End Get
	End Property

	Private mCanRemoveFile As Boolean
	Public Property CanRemoveFile As Boolean
		Get
			Return mCanRemoveFile
		End Get
		Set(value As Boolean)
			[Set](mCanRemoveFile, value)
		End Set
	End Property

	Private mCanRemoveFiles As Boolean
	Public Property CanRemoveFiles As Boolean
		Get
			Return mCanRemoveFiles
		End Get
		Set(value As Boolean)
			[Set](mCanRemoveFiles, value)
		End Set
	End Property

	Private mSelectedFile As ImportedFileVM
	''' <summary>
	''' The setter resolves the file's machine project by category and shows the file's headers only
	''' if the model still holds that key. It then rebuilds the map, so setting SelectionCount and
	''' SelectedFile together calls SetDataSource twice.
	''' </summary>
	Public Property SelectedFile As ImportedFileVM
		Get
			Return mSelectedFile
		End Get
		Set(value As ImportedFileVM)
			If [Set](mSelectedFile, value) Then
				If SelectedFile Is Nothing Then
					FileHeaders = String.Empty
				Else
					CurrentMachineProject = CurrentProject.MachineProjects.ItemByCategory(SelectedFile.MachineCategory)

					Dim loImportedFile As ImportedFile = Nothing
					If CurrentMachineProject.ImportedFiles.TryGetValue(SelectedFile.Key, loImportedFile) Then
						FileHeaders = loImportedFile.Headers.GetValue()
					Else
						FileHeaders = String.Empty
					End If
				End If

				SetDataSource()
			End If
		End Set
	End Property

	Private mFileHeaders As String = String.Empty
	Public Property FileHeaders As String
		Get
			Return mFileHeaders
		End Get
		Set(value As String)
			[Set](mFileHeaders, value)
		End Set
	End Property
#End Region

#Region "Methods"
#Region "Read/Write"
	''' <summary>
	''' Map view settings are taken from the MapView node in Editor.xml and the FileManager child of
	''' the parent node. Either one is passed to MapVM.Read as Nothing when it is missing.
	''' </summary>
	Public Overrides Sub Read(aoReader As IProjectReader2, aoParentNode As System.Xml.XPath.XPathNavigator)
		Dim loSettingsNode As System.Xml.XPath.XPathNavigator = Nothing
		Dim loEditorNode As System.Xml.XPath.XPathNavigator = aoReader.OpenXPathNavigator("Editor.xml")
		If loEditorNode IsNot Nothing Then
			loEditorNode = loEditorNode.SelectSingleNode("MapView")
		End If

		If aoParentNode IsNot Nothing Then
			loSettingsNode = aoParentNode.SelectSingleNode("FileManager")
		End If

		MapVM.Read(loSettingsNode, loEditorNode)
	End Sub

	''' <summary>
	''' The element name matches the FileManager node that Read looks for.
	''' </summary>
	Public Overrides Sub Write(aoWriter As System.Xml.XmlWriter)
		aoWriter.WriteStartElement("FileManager")
		aoWriter.WriteAttributeString("Version", "1")
		' Write the map settings.
		MapVM.Write(aoWriter)
		aoWriter.WriteEndElement()
	End Sub
#End Region

	''' <summary>
	''' Each existing file is wrapped, and the handler then keeps the list in step with later adds
	''' and removes until Dispose detaches it.
	''' </summary>
	Private Sub AddMachineProject(ByVal aoProject As Common.MachineProject)
		For Each loImportedFile In aoProject.ImportedFiles
			ImportedFilesInternal.Add(New ImportedFileVM(loImportedFile))
		Next
		AddHandler aoProject.ImportedFiles.CollectionChanged, AddressOf ImportedFiles_CollectionChanged
	End Sub

	''' <summary>
	''' This removes the file only from the current machine project. The list entry then disappears
	''' through the Remove case of ImportedFiles_CollectionChanged.
	''' </summary>
	Public Sub RemoveFile(ByVal asFile As String)
		CurrentMachineProject.ImportedFiles.Remove(asFile)
	End Sub

	''' <summary>
	''' File keys are grouped by machine category, and each group is removed from the project of
	''' that category. For example, files A and C (Roller) and B (CrewVibe) give a Roller pass that
	''' removes A and C, then a CrewVibe pass that removes B. The name list is reused and cleared
	''' for each project.
	''' </summary>
	Public Sub RemoveFiles(ByVal aoFiles As IList(Of ImportedFileVM))
		Dim lsImportedFileNames As New List(Of String)

		For Each loMachineProject In CurrentProject.MachineProjects
			lsImportedFileNames.Clear()

			For Each loFileToRemove In aoFiles
				If loFileToRemove.MachineCategory = loMachineProject.Category Then
					lsImportedFileNames.Add(loFileToRemove.Key)
				End If
			Next

			If lsImportedFileNames.Count > 0 Then
				lsImportedFileNames.ForEach(Sub(lsName) loMachineProject.ImportedFiles.Remove(lsName))
			End If
		Next
	End Sub

	''' <summary>
	''' A data view is built only when one file is selected and its key is still found. Otherwise
	''' loDataView stays Nothing and the source enums keep their default values, which are still
	''' used for the legend lookup and data source selection below.
	''' </summary>
	Private Sub SetDataSource()
		Dim loDataView As MachineDataView = Nothing
		Dim loCoverageType As eCoverageType
		Dim leSource As eDataSource
		Dim leDataViewMapSource As MapChildVM.eSource

		Dim loLegendVM As LegendVM = Nothing

		Dim loImportedFile As ImportedFile = Nothing

		If SelectedFile IsNot Nothing AndAlso SelectionCount = 1 AndAlso CurrentMachineProject.ImportedFiles.TryGetValue(SelectedFile.Key, loImportedFile) Then
			loCoverageType = loImportedFile.CoverageType.GetValue()
			Select Case loCoverageType
				Case eCoverageType.IndividualPass
					leSource = eDataSource.SpeedCodeCoverage
					leDataViewMapSource = MapChildVM.eSource.IndividualPasses

				Case eCoverageType.FinalCoverage
					leSource = eDataSource.SpeedCodeCoverage
					leDataViewMapSource = MapChildVM.eSource.FinalCoverage

				Case eCoverageType.RawData
					' When a project has processed individual passes, raw data is shown as
					' individual passes instead. loCoverageType is overwritten so that
					' ObtainDataView asks for that coverage type.
					If CurrentMachineProject.ProcessedFiles.Contains(eCoverageType.IndividualPass) Then
						loCoverageType = eCoverageType.IndividualPass
						leSource = eDataSource.SpeedCodeCoverage
						leDataViewMapSource = MapChildVM.eSource.IndividualPasses

					ElseIf CurrentMachineProject.Category = eMachineCategory.CrewVibe Then
						leSource = eDataSource.RawVibe
						leDataViewMapSource = MapChildVM.eSource.Raw

					ElseIf CurrentMachineProject.Category = eMachineCategory.CrewPacker Then
						leSource = eDataSource.PassingEvents
						leDataViewMapSource = MapChildVM.eSource.Raw

					End If

			End Select

			Dim loImportedFileMachineProject As MachineProject = CurrentProject.MachineProjects.ItemByCategory(SelectedFile.MachineCategory)
			' The file's string key is turned into its integer ID through the ImportedFile lookup
			' table. The filter below then selects just that single file ID.
			Dim lsValue() As Integer = New Integer() {loImportedFileMachineProject.LookupTables(eLookupTable.ImportedFile).KeyOf(SelectedFile.Key)}

			Dim loFilter As New FilterParameterInt32
			loFilter.IsApplicable.SetValue(True)
			loFilter.IsSelected.SetValue(True)
			loFilter.SelectedValues.SetValues(lsValue)

			Dim loFilterGroup As New CombinedFilterGroup
			loFilterGroup.DataFilter.Add(eFilterVariable.FileID, loFilter)

			loDataView = CurrentMachineProject.ObtainDataView(loCoverageType, loFilterGroup, False, True)

		End If

		' The legend is looked up even when no file is selected, using the last machine project
		' and the default source.
		If CurrentMachineProject IsNot Nothing Then
			loLegendVM = MapVM.FindLegend(CurrentMachineProject.Category, leSource)
		End If

		For Each loMapChildVM In MapVM.MapViewModels
			If SelectedFile Is Nothing Then
				loMapChildVM.SelectedDataSource = Nothing
				loMapChildVM.ToolsVisibility = Visibility.Collapsed
			Else
				' SingleOrDefault gives Nothing when no data source carries that value, and it
				' throws if more than one does.
				loMapChildVM.SelectedDataSource = loMapChildVM.DataSourceList.SingleOrDefault(Function(item) item.Value = leDataViewMapSource)
				loMapChildVM.ToolsVisibility = Visibility.Visible
			End If

			loMapChildVM.SelectedDataView = loDataView

			' The legend is replaced only when none is set or its category differs from the
			' current project's, so a legend already chosen for the same category is kept.
			If loMapChildVM.SelectedLegendVM Is Nothing OrElse loMapChildVM.SelectedLegendVM.MachineCategory <> CurrentMachineProject?.Category Then
				loMapChildVM.SelectedLegendVM = loLegendVM
			End If
		Next

		' When hidden, the map state is updated without drawing. Refresh calls SetDataSource again
		' to reapply it later.
		If Visible Then
			MapVM.RedrawMaps()
		End If
	End Sub

	''' <summary>
	''' A predicate for the legend list. It accepts legends of the current project's category,
	''' except SpeedCodeCoverage legends for Roller. With no current project or a Nothing item, it
	''' returns False.
	''' </summary>
	Public Function LegendFilter(aoItem As Object) As Boolean
		If CurrentMachineProject IsNot Nothing AndAlso aoItem IsNot Nothing Then
			Dim loLegendVM As LegendVM = TryCast(aoItem, LegendVM)

			If loLegendVM.MachineCategory = CurrentMachineProject.Category Then
				If CurrentMachineProject.Category = eMachineCategory.Roller Then
					Return (loLegendVM.Measurement <> eDataSource.SpeedCodeCoverage)
				Else
					Return True
				End If
			End If
		End If

		Return False
	End Function
#End Region

	''' <summary>
	''' Only Add actions are handled. Each new project is wrapped on the UI thread, so the bound
	''' list is changed on the dispatcher thread.
	''' </summary>
	Private Sub MachineProjects_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
		Select Case e.Action
			Case Specialized.NotifyCollectionChangedAction.Add
				For Each loItem As MachineProject In e.NewItems
					Application.Current.Dispatcher.Invoke(New Action(Of MachineProject)(AddressOf AddMachineProject), loItem)
				Next
		End Select
	End Sub

	Private Sub ImportedFiles_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
		Select Case e.Action

			Case Specialized.NotifyCollectionChangedAction.Add
				' Add the new items to the internal collection, create new ImportedFileVM() objects for them.
				Application.Current.Dispatcher.Invoke(Sub()
														  For Each loItem As ImportedFile In e.NewItems
															  ' The file is fetched again from the sender
															  ' collection by key, rather than the event item
															  ' being used directly.
															  ImportedFilesInternal.Add(New ImportedFileVM(CType(sender, ImportedFileCollection)(loItem.Key)))
														  Next
													  End Sub)

			Case Specialized.NotifyCollectionChangedAction.Remove
				' Remove the corresponding item from the internal collection.
				Application.Current.Dispatcher.Invoke(Sub()
														  For Each loItem As ImportedFile In e.OldItems
															  ' The loop variable is copied into a local so the
															  ' lambda below captures this iteration's file.
															  Dim x As ImportedFile = loItem
															  ' If no list entry has the key, Remove gets Nothing
															  ' and returns False, leaving the list unchanged.
															  ImportedFilesInternal.Remove(ImportedFilesInternal.SingleOrDefault(Function(item) item.Key = x.Key))
														  Next
													  End Sub)

		End Select
	End Sub

	Public Overrides Sub Refresh()
		SetDataSource()
	End Sub

	''' <summary>
	''' Keys are grouped by category as in RemoveFiles, and each project's export is awaited in
	''' turn. Cancellation is checked only between projects, and both cancellation and completion
	''' return True. Because of ConfigureAwait(False), the code after the first export may run off
	''' the UI thread.
	''' </summary>
	Public Async Function ExportFiles(ByVal aoFiles As IList(Of ImportedFileVM), ByVal asTargetPath As String, aoCancelToken As System.Threading.CancellationToken) As Task(Of Boolean)
		Dim lsImportedFileNames As New List(Of String)(aoFiles.Count)

		For Each loMachineProject In CurrentProject.MachineProjects
			If aoCancelToken.IsCancellationRequested Then
				Return True
			End If

			lsImportedFileNames.Clear()

			For Each loFileToRemove In aoFiles
				If loFileToRemove.MachineCategory = loMachineProject.Category Then
					lsImportedFileNames.Add(loFileToRemove.Key)
				End If
			Next

			If lsImportedFileNames.Count > 0 Then
				Await loMachineProject.ExportImportedFiles(lsImportedFileNames.ToArray(), CurrentProject.Servers, asTargetPath, aoCancelToken).ConfigureAwait(False)
			End If
		Next

		Return True
	End Function

End Class
