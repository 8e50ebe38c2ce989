' View model for a dialog that imports a set of data files into the workspace's project and shows
' where they landed on a map. The constructor builds the unit and coordinate system pick lists,
' then probes the files to pre-fill the import settings and selections. AddFilesExecute copies the
' user's choices into those settings and runs the project's import on a background task, with a
' cancellation source that the cancel command signals. After the import it updates the project
' name, map centre, results text and OK/Cancel flags, and raises AddFilesComplete. Setters that
' affect validity re-run AddFilesCanExecute, and Status also follows StatusMessage broadcasts.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports GalaSoft.MvvmLight.CommandWpf
Imports GalaSoft.MvvmLight.Messaging
Imports Telerik.Windows.Controls.Map
Imports LORDATIX
Imports LORDATIX.GeoFramework
Imports LORDATIX.Units
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Readers

''' <summary>
''' Owns the cancellation source and the current map view model, and releases both in Dispose.
''' </summary>
Public NotInheritable Class AddFilesVM
	Inherits ViewModelBase2
	Implements IDisposable

#Region "Declarations"
	''' <summary>
	''' Raised at the end of every AddFilesExecute run, whether or not any file imported.
	''' </summary>
	Friend Event AddFilesComplete()
#End Region 'Declarations

#Region "Properties"
	''' <summary>
	''' Fixed in the constructor: True when the workspace had no project then. It decides whether a
	''' project is created and closed around probing and import, and whether the save option is
	''' shown.
	''' </summary>
	Friend ReadOnly Property IsNewProject As Boolean
	Public ReadOnly Property CurrentWorkspace As Workspace
	Public ReadOnly Property SourceFilePaths As ReadOnlyCollection(Of String)
	''' <summary>
	''' Holds the settings from the first reader that produced any, or a default FileInitialization.
	''' AddFilesExecute writes the user's choices into it before importing.
	''' </summary>
	Private ReadOnly Property ImportParameters As FileInitialization
	Private ReadOnly _MapParentViewModelFactory As Map.MapParentViewModelFactory

	''' <summary>
	''' Assigning Nothing disposes the previous source, while assigning a new source does not. Every
	''' change refreshes the cancel command, so it can execute only while an import is running.
	''' </summary>
	Private Property CancelSource As CancellationTokenSource
		Get
			Return _mCancelSource
		End Get
		Set(ByVal value As CancellationTokenSource)
			If value Is Nothing AndAlso _mCancelSource IsNot Nothing Then
				_mCancelSource.Dispose()
			End If
			_mCancelSource = value
			CancelCommand.RaiseCanExecuteChanged()
		End Set
	End Property
	''' <summary>
	''' Changing the unit re-checks whether Add can run.
	''' </summary>
	Public Property SelectedLocationUnit As ListItem(Of eUnit)
		Get
			Return _mSelectedLocationUnit
		End Get
		Set(ByVal value As ListItem(Of eUnit))
			If [Set](_mSelectedLocationUnit, value) Then
				AddFilesCanExecute()
			End If
		End Set
	End Property
	Public Property CompactionWidthLabel As String
		Get
			Return _mCompactionWidthLabel
		End Get
		Set(ByVal value As String)
			[Set](_mCompactionWidthLabel, value)
		End Set
	End Property
	Public Property CompactionWidthVisibility As Visibility
		Get
			Return _mCompactionWidthVisibility
		End Get
		Set(ByVal value As Visibility)
			[Set](_mCompactionWidthVisibility, value)
		End Set
	End Property
	Public Property LocationUnitVisibility As Visibility
		Get
			Return _mLocationUnitVisibility
		End Get
		Set(ByVal value As Visibility)
			[Set](_mLocationUnitVisibility, value)
		End Set
	End Property
	Public Property SaveVisibility As Visibility
		Get
			Return _mSaveVisibility
		End Get
		Set(ByVal value As Visibility)
			[Set](_mSaveVisibility, value)
		End Set
	End Property
	Public Property LocationUnitList As ObservableCollection(Of ListItem(Of eUnit))
		Get
			Return _mLocationUnitList
		End Get
		Private Set(ByVal value As ObservableCollection(Of ListItem(Of eUnit)))
			[Set](_mLocationUnitList, value)
		End Set
	End Property
	Public Property Status As String
		Get
			Return _mStatus
		End Get
		Set(ByVal value As String)
			[Set](_mStatus, value)
		End Set
	End Property
	Public Property Results As String
		Get
			Return _mResults
		End Get
		Set(ByVal value As String)
			[Set](_mResults, value)
		End Set
	End Property
	Public Property MapVM As MapParentVM
		Get
			Return _mMapVM
		End Get
		Private Set(ByVal value As MapParentVM)
			[Set](_mMapVM, value)
		End Set
	End Property
	Public Property SaveProject As Boolean
		Get
			Return _mbSaveProject
		End Get
		Set(ByVal value As Boolean)
			[Set](_mbSaveProject, value)
		End Set
	End Property
	Public Property OkEnabled As Boolean
		Get
			Return _mOkEnabled
		End Get
		Private Set(ByVal value As Boolean)
			[Set](_mOkEnabled, value)
		End Set
	End Property
	Public Property CancelEnabled As Boolean
		Get
			Return _mCancelEnabled
		End Get
		Private Set(ByVal value As Boolean)
			[Set](_mCancelEnabled, value)
		End Set
	End Property
	Public Property AddEnabled As Boolean
		Get
			Return _mAddEnabled
		End Get
		Private Set(ByVal value As Boolean)
			[Set](_mAddEnabled, value)
		End Set
	End Property
	Public Property Canceled As Boolean
		Get
			Return _mCanceled
		End Get
		Set(ByVal value As Boolean)
			[Set](_mCanceled, value)
		End Set
	End Property
	''' <summary>
	''' The error text is built the same way for adding and removing, so the two match.
	''' AllowDecimalPoint alone rejects signs and spaces: "-1" and " 2" fail to parse, "0" parses
	''' but is not positive, and "2.5" passes where '.' is the decimal separator.
	''' </summary>
	Public Property CompactionWidth As String
		Get
			Return _mCompactionWidth
		End Get
		Set(ByVal value As String)
			If [Set](_mCompactionWidth, value) Then
				Dim sErr = CompactionWidthLabel & " must be greater than 0."
				Dim fValue As Single
				If Single.TryParse(CompactionWidth, NumberStyles.AllowDecimalPoint, CultureInfo.CurrentCulture, fValue) Then
					If fValue > 0 Then
						RemoveError(sErr, NameOf(CompactionWidth))
					Else
						AddError(sErr, NameOf(CompactionWidth))
					End If
				Else
					AddError(sErr, NameOf(CompactionWidth))
				End If
				AddFilesCanExecute()
			End If
		End Set
	End Property
	Public ReadOnly Property CoordinateSystems As Collection(Of ListItem(Of SpatialReferenceSystem))
	''' <summary>
	''' A geographic system hides the unit picker. A projected one shows it, and AddFilesCanExecute
	''' then requires a unit. Clearing the selection leaves the visibility as it was.
	''' </summary>
	Public Property SelectedCoordinateSystem As ListItem(Of SpatialReferenceSystem)
		Get
			Return _mSelectedCoordinateSystem
		End Get
		Set(ByVal Value As ListItem(Of SpatialReferenceSystem))
			If [Set](_mSelectedCoordinateSystem, Value) Then
				AddFilesCanExecute()
				If Value IsNot Nothing Then
					If Value.Value.IsGeographic Then
						LocationUnitVisibility = Visibility.Collapsed
					Else
						LocationUnitVisibility = Visibility.Visible
					End If
				End If
			End If
		End Set
	End Property
	Public ReadOnly Property AddFiles As RelayCommand
		Get
			Return _AddFiles
		End Get
	End Property
	''' <summary>
	''' Requires a coordinate system, a unit when the picker is visible, a positive width when that
	''' field is visible, no running import and OK not yet enabled. For example, a projected system
	''' with a unit chosen, width hidden, idle and OK off gives True. The result is also copied into
	''' AddEnabled.
	''' </summary>
	Public Function AddFilesCanExecute() As Boolean
		Dim ret = (SelectedCoordinateSystem IsNot Nothing)

		If ret AndAlso LocationUnitVisibility = Visibility.Visible AndAlso SelectedLocationUnit Is Nothing Then
			ret = False
		End If
		If ret AndAlso CompactionWidthVisibility = Visibility.Visible Then
			Dim fWidth As Single
			ret = Single.TryParse(CompactionWidth, NumberStyles.AllowDecimalPoint, CultureInfo.CurrentCulture, fWidth) AndAlso fWidth > 0
		End If

		If ret Then
			ret = (CancelSource Is Nothing)
		End If
		If ret Then
			ret = Not OkEnabled
		End If
		AddEnabled = ret
		Return ret
	End Function
	Public ReadOnly Property CancelCommand As RelayCommand
		Get
			Return _CancelCommand
		End Get
	End Property
	Public Function Cancel_CanExecute() As Boolean
		Return CancelSource IsNot Nothing
	End Function
	''' <summary>
	''' The token is passed to the project's AddFiles, which can stop on it. Status shows Canceling
	''' even when nothing is running.
	''' </summary>
	Public Sub Cancel_Execute()
		If CancelSource IsNot Nothing Then
			CancelSource.Cancel()
		End If
		Status = Strings.Canceling
	End Sub
#End Region 'Properties

#Region "Methods and Sub"
	Public Sub New(ByVal aMapParentViewModelFactory As Map.MapParentViewModelFactory, ByVal aoWorkspace As Workspace, ByVal aoFiles As IList(Of String))
		_MapParentViewModelFactory = aMapParentViewModelFactory
		_CurrentWorkspace = aoWorkspace
		' Evaluated before any project is created below, so it records the state as the caller
		' passed it in.
		_IsNewProject = CurrentWorkspace.Project Is Nothing

		If IsNewProject Then
			SaveProject = True
			SaveVisibility = Visibility.Visible
		Else
			SaveVisibility = Visibility.Collapsed
		End If

		LocationUnitList = New ObservableCollection(Of ListItem(Of eUnit))
		' Only these three distance units are offered. The preselection below finds nothing if the
		' probed unit is another one.
		LocationUnitList.Add(New ListItem(Of eUnit)(UnitConversion.Units(eUnit.InternationalFoot).LongName, UnitConversion.Units(eUnit.InternationalFoot).ID))
		LocationUnitList.Add(New ListItem(Of eUnit)(UnitConversion.Units(eUnit.Meter).LongName, UnitConversion.Units(eUnit.Meter).ID))
		LocationUnitList.Add(New ListItem(Of eUnit)(UnitConversion.Units(eUnit.USSurveyFoot).LongName, UnitConversion.Units(eUnit.USSurveyFoot).ID))

		_CoordinateSystems = New Collection(Of ListItem(Of SpatialReferenceSystem))()
		' Each entry carries a group label, so the list can be shown grouped by region.
		AddToCoordinateSystems(KnownSpatialReferences.GRS80, Strings.Misc)
		AddToCoordinateSystems(KnownSpatialReferences.WebMercator, Strings.Misc)
		For Each oSpatialReference In KnownSpatialReferences.AustraliaZones
			AddToCoordinateSystems(oSpatialReference, Strings.LocationAustralia)
		Next
		For Each oSpatialReference In KnownSpatialReferences.MinnesotaZones
			AddToCoordinateSystems(oSpatialReference, Strings.LocationMN)
		Next
		For Each oSpatialReference In KnownSpatialReferences.OregonZones
			AddToCoordinateSystems(oSpatialReference, Strings.LocationOregonCRS)
		Next
		For Each oSpatialReference In KnownSpatialReferences.StatePlaneZones
			AddToCoordinateSystems(oSpatialReference, Strings.LocationStatePlane)
		Next
		For Each oSpatialReference In KnownSpatialReferences.UTMZones
			AddToCoordinateSystems(oSpatialReference, Strings.LocationUTM)
		Next
		' Sorts a copy, so the caller's list is left unchanged.
		Dim oSortedList = New List(Of String)(aoFiles)
		oSortedList.Sort()
		_SourceFilePaths = New ReadOnlyCollection(Of String)(oSortedList)

		Dim lMatThickness = False
		' Probing needs the project's Servers, so a temporary project is created here for a new
		' workspace and closed again after probing.
		If IsNewProject Then
			CurrentWorkspace.CreateProject()
		End If
		Using oFileSourceManager = New FileSourceManagerDataFile(SourceFilePaths, Workspace.TempPath, CurrentWorkspace.Project.Servers)
			oFileSourceManager.DetermineFileTypes()
			' Stops at the first file source whose reader is a DataFileReaderBase and returns
			' non-null settings. Later files do not affect the defaults.
			For Each oFS In oFileSourceManager.FileSources
				Dim oReader = TryCast(oFileSourceManager.CreateReader(oFS), DataFileReaderBase)
				If oReader IsNot Nothing Then
					_ImportParameters = oReader.CreateImportSettings(oFileSourceManager, oFS)
					If ImportParameters IsNot Nothing Then
						If TypeOf oReader Is BomagReader Then
							' For this reader the drum width field is shown only when the
							' manager's FileTypeCount(1, 1) is above zero.
							lMatThickness = (oFileSourceManager.FileTypeCount(1, 1) > 0)
						End If
						Exit For
					End If
				End If
			Next
		End Using
		If IsNewProject Then
			CurrentWorkspace.CloseProject()
		End If

		' No reader gave settings, so defaults are used and nothing is preselected.
		If ImportParameters Is Nothing Then
			_ImportParameters = New FileInitialization()
		Else
			If ImportParameters.PrimarySRS IsNot Nothing Then
				' Preselects the listed system that CompareTo reports equal to the probed one.
				' Going through the setter also sets unit visibility.
				For Each oCS In CoordinateSystems
					If oCS.Value.CompareTo(ImportParameters.PrimarySRS) = 0 Then
						SelectedCoordinateSystem = oCS
						Exit For
					End If
				Next
			End If
			If lMatThickness Then
				CompactionWidthVisibility = Visibility.Visible
				' Appends the unit symbol of the drum width to the label.
				CompactionWidthLabel = Strings.DrumWidth & ImportParameters.DrumWidth.NumericInfo.Unit.ToString(UnitFormat.Symbol)
			End If

			' SingleOrDefault gives Nothing when the probed unit is not among the three listed.
			SelectedLocationUnit = LocationUnitList.SingleOrDefault(Function(item) item.Value = ImportParameters.DistanceUnit)

		End If

		' NaN for both coordinates builds the map without setting a centre.
		UpdateMap(Double.NaN, Double.NaN)

		Messenger.Default.Register(Of StatusMessage)(Me, AddressOf ReceiveMessage)

	End Sub
#End Region ' Methods and Sub

#Region "Overrides"
#Region " IDisposable Support "
	Private disposedValue As Boolean ' To detect redundant calls

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Sub Dispose() Implements IDisposable.Dispose
		Me.Dispose(True)
	End Sub

	''' <summary>
	''' disposedValue is set on every call, so a second call does nothing.
	''' </summary>
	Private Sub Dispose(ByVal disposing As Boolean)
		If Me.disposedValue = False Then
			If disposing Then
				If CancelSource IsNot Nothing Then
					CancelSource.Dispose()
				End If
				If MapVM IsNot Nothing Then
					MapVM.Dispose()
				End If
			End If
		End If
		Me.disposedValue = True
	End Sub
#End Region
#End Region 'Overrides

	Private _mCancelSource As System.Threading.CancellationTokenSource
	Private _mSelectedLocationUnit As LORDATIX.UI.Win.ListItem(Of eUnit)
	Private _mCompactionWidthLabel As String = String.Empty
	Private _mCompactionWidthVisibility As Visibility = Visibility.Collapsed
	Private _mLocationUnitVisibility As Visibility = Visibility.Collapsed
	Private _mSaveVisibility As Visibility = Visibility.Visible
	Private _mLocationUnitList As ObservableCollection(Of ListItem(Of eUnit))
	Private _mStatus As String = String.Empty
	Private _mResults As String
	Private _mMapVM As MapParentVM
	Private _mbSaveProject As Boolean
	Private _mOkEnabled As Boolean
	Private _mCancelEnabled As Boolean = True
	Private _mAddEnabled As Boolean
	Private _mCanceled As Boolean
	Private _mCompactionWidth As String = "0"
	Private _mSelectedCoordinateSystem As ListItem(Of SpatialReferenceSystem)
	Private ReadOnly _AddFiles As RelayCommand = New RelayCommand(AddressOf AddFilesExecute, AddressOf AddFilesCanExecute)
	Private ReadOnly _CancelCommand As RelayCommand = New RelayCommand(AddressOf Cancel_Execute, AddressOf Cancel_CanExecute)

	Private Sub ReceiveMessage(obj As StatusMessage)
		Status = obj.Message
	End Sub

	Private Sub AddToCoordinateSystems(ByVal aoSpatialReference As SpatialReferenceSystem, ByVal asGroup As String)
		Dim oValue = New ListItem(Of SpatialReferenceSystem)(aoSpatialReference.FriendlyShortName, aoSpatialReference)
		oValue.Group = asGroup
		CoordinateSystems.Add(oValue)
	End Sub

	''' <summary>
	''' Replaces the map view model on every call and disposes the old one. A project-bound map is
	''' used once a project exists. The map is kept plain: zoom 14, with no tools, legend or
	''' minimap. It is centred only when both coordinates are numbers, with northing first.
	''' </summary>
	Public Sub UpdateMap(ByVal afNorthing As Double, ByVal afEasting As Double)
		If MapVM IsNot Nothing Then
			MapVM.Dispose()
		End If

		If CurrentWorkspace.Project Is Nothing Then
			MapVM = _MapParentViewModelFactory.Create()
		Else
			MapVM = _MapParentViewModelFactory.Create(CurrentWorkspace.Project)
		End If
		MapVM.BaseMapProvidersVisibility = Visibility.Collapsed
		MapVM.AdvancedZoomVisibility = Visibility.Collapsed
		MapVM.AlignmentSelectionVisibility = Visibility.Collapsed
		MapVM.ViewFilterOptionsVisibility = Visibility.Collapsed
		MapVM.LayoutVisibility = Visibility.Collapsed
		MapVM.RulerVisibility = Visibility.Collapsed
		For Each oChild In MapVM.MapViewModels
			oChild.ZoomLevel = 14
			oChild.SelectedLegendVM = Nothing
			oChild.ToolsVisibility = Visibility.Collapsed
			oChild.MiniMapExpanderVisibility = Visibility.Collapsed
		Next
		If Not Double.IsNaN(afNorthing) AndAlso Not Double.IsNaN(afEasting) Then
			MapVM.Center = New Location(afNorthing, afEasting)
		End If
	End Sub

	''' <summary>
	''' Async Sub, so failures are not returned to the caller. OK and Cancel stay disabled until the
	''' import finishes.
	''' </summary>
	Public Async Sub AddFilesExecute()
		OkEnabled = False
		CancelEnabled = False
		' For a new workspace the project is created here and closed below only if no file
		' succeeded.
		If IsNewProject Then
			CurrentWorkspace.CreateProject()
		End If
		If SelectedLocationUnit IsNot Nothing Then
			ImportParameters.DistanceUnit = SelectedLocationUnit.Value
		End If
		' A geographic system is used as is. A projected one is combined with the chosen unit,
		' which the can-execute rule ensures is set.
		If SelectedCoordinateSystem.Value.IsGeographic Then
			ImportParameters.PrimarySRS = SelectedCoordinateSystem.Value
		Else
			ImportParameters.PrimarySRS = New SpatialReferenceSystem(SelectedCoordinateSystem.Value, SelectedLocationUnit.Value)
		End If
		Dim fValue As Single
		' The width is written only if it parses, otherwise the probed value stays.
		If Single.TryParse(CompactionWidth, NumberStyles.AllowDecimalPoint, CultureInfo.CurrentCulture, fValue) Then
			ImportParameters.DrumWidth.SetValue(fValue)
		End If

		' Setting the source enables Cancel and makes AddFilesCanExecute False until it is
		' cleared.
		CancelSource = New CancellationTokenSource
		Dim oResults As FileImportResultCollection
		Using oFileSourceManager As FileSourceManagerDataFile = New FileSourceManagerDataFile(SourceFilePaths, Workspace.TempPath, CurrentWorkspace.Project.Servers)
			' The import runs on the thread pool. Because the Await sits inside the Using, the
			' manager lives until the import ends. ConfigureAwait(True) resumes on the captured
			' context, so the property updates below happen there.
			oResults = Await Task.Run(Function()
										  Return CurrentWorkspace.Project.AddFiles(oFileSourceManager, ImportParameters, CancelSource.Token)
									  End Function).ConfigureAwait(True)
		End Using
		' Clearing the source disables Cancel and lets Add become available again.
		If CancelSource IsNot Nothing Then
			CancelSource.Dispose()
			CancelSource = Nothing
		End If

		' The first successful file drives the project name and the map centre.
		Dim oResult = oResults.FirstOrDefault(Function(item) item.Result = eFileImportResult.Success)
		Dim lOk As Boolean
		If oResult IsNot Nothing Then
			lOk = True
			' Names the project only if it has no name. For example "C:\data\run1.csv" gives
			' "run1".
			If CurrentWorkspace.Project.ProjectName.Length = 0 Then
				CurrentWorkspace.Project.ProjectName.SetValue(Path.GetFileNameWithoutExtension(oResult.Filename))
			End If
			' Web Mercator results leave the map as it is. Other results convert the first easting
			' and northing to GRS80 and recentre the map.
			If Not oResult.SpatialReference.Matches(KnownSpatialReferences.WebMercator, False) Then
				Dim oConv = Utils.ConvertLocation(oResult.FirstEasting, oResult.FirstNorthing, oResult.SpatialReference, KnownSpatialReferences.GRS80)

				UpdateMap(oConv.Y, oConv.X)
			End If
		End If

		Status = String.Empty

		Results = oResults.ResultsToString()
		If Not lOk AndAlso IsNewProject Then
			CurrentWorkspace.CloseProject()
		End If

		' OK needs at least one success and no ProjectCreated result.
		OkEnabled = lOk AndAlso oResults.All(Function(item) item.Result <> eFileImportResult.ProjectCreated)
		' Cancel stays available for a new project, or when nothing succeeded. An existing project
		' that received files cannot be cancelled.
		CancelEnabled = (IsNewProject OrElse oResults.All(Function(item) item.Result <> eFileImportResult.Success))
		RaiseEvent AddFilesComplete()
	End Sub
End Class
