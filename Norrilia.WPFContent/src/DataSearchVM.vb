' A view model that takes a circle centre and radius typed as text, validates them, and on the
' Search command runs a circular filter over machine data views and, optionally, the project's
' spot tests. It fills Results with one entry per source that returned data. The constructor fixes
' the captions, the display precision and the radius unit from the display spatial reference, then
' seeds the inputs so their validation errors exist from the start. Search_Execute builds one
' CircleFilter and awaits SearchMachine on a worker task for each view; SearchMachine also fills
' the shared HeatLossData dictionary, which later becomes a heat-loss result. Spot tests are
' searched last without Task.Run, and Searching stops overlapping runs.
Imports GalaSoft.MvvmLight.CommandWpf
Imports LORDATIX.GeoFramework
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports System.Globalization
Imports LORDATIX.Properties
Imports Norrilia.Readers
Imports LORDATIX.Collections
Imports System.Collections.ObjectModel


''' <summary>
''' This is responsible for doing a search and populating the results collection.
''' </summary>
Public NotInheritable Class DataSearchVM
	Inherits ViewModelBase2
	Implements IDisposable


#Region " Fields "

	''' <summary>
	''' The inputs are kept as raw text so that invalid entries can stay on screen while being
	''' flagged through AddError.
	''' </summary>
	Private mCenterY As String = String.Empty
	Private mCenterX As String = String.Empty
	Private mRadius As String = String.Empty
	Private mUseFiltered As Boolean
	Private mStatus As String = String.Empty
	Private mSelectedResult As SearchResult

#End Region

#Region " Properties "

	Private ReadOnly Property DisplaySRS As SpatialReferenceSystem

	Private ReadOnly Property CurrentProject As Project

	Public Property SpotTestGroupKey As String
	Public Property IncludeSpotTests As Boolean

	''' <summary>
	''' True for the whole of Search_Execute; Search_CanExecute returns False while it is set, and
	''' Search_Execute returns at once if it is already set.
	''' </summary>
	Private Property Searching As Boolean

	Public ReadOnly Property XCaption As String

	Public ReadOnly Property YCaption As String

	Public ReadOnly Property RadiusCaption As String

	''' <summary>
	''' Set only in the constructor, to meters or feet, so the Radius setter always hits one of its
	''' two range checks.
	''' </summary>
	Private ReadOnly Property RadiusUnit As LORDATIX.Units.Unit

	Public ReadOnly Property Title As String

	Public ReadOnly Property SearchCaption As String

	Public ReadOnly Property UseFilteredVisibility As System.Windows.Visibility

	''' <summary>
	''' Set this to only search this machine view.  If set to null then search all.
	''' </summary>
	Private ReadOnly Property SourceView As MachineDataView

	Public ReadOnly Property Search As RelayCommand = New RelayCommand(AddressOf Search_Execute, AddressOf Search_CanExecute, False)


	Public ReadOnly Property Results As New ObservableCollection(Of SearchResult)
	''' <summary>
	''' Keyed by machine category and filled by SearchMachine; Dictionary.Add throws on a repeated
	''' key, so it is cleared at the start of each search.
	''' </summary>
	Private ReadOnly Property HeatLossData As New Dictionary(Of Norrilia.Readers.eMachineCategory, HeatLossCurveData)

	Public Property CenterY As String
		Get
			Return Me.mCenterY
		End Get
		Set(abValue As String)
			Const osError As String = " must be a valid number."
			Dim osTitle As String
			Dim bInBounds As Boolean
			' Validation runs only when Set reports a change, so assigning the same text again
			' leaves the error state as it was; the caption plus the message is the key used by
			' both AddError and RemoveError.
			If Me.Set(Of String)(Me.mCenterY, abValue) Then
				osTitle = Me.YCaption & osError
				' Checked with the current culture, matching the Double.Parse with CurrentInfo in
				' Search_Execute, so text that passes here also parses there.
				If LORDATIX.Math.IsNumeric(Me.CenterY, CultureInfo.CurrentCulture) Then
					bInBounds = True
				End If
				If bInBounds Then
					Me.RemoveError(osTitle, NameOf(Me.CenterY))
				Else
					Me.AddError(osTitle, NameOf(Me.CenterY))
				End If
			End If

		End Set
	End Property
	Public Property CenterX As String
		Get
			Return Me.mCenterX
		End Get
		Set(aoValue As String)
			Const osError As String = " must be a valid number."
			Dim osTitle As String
			Dim bInBounds As Boolean
			If Me.Set(Of String)(Me.mCenterX, aoValue) Then
				osTitle = Me.XCaption & osError
				If LORDATIX.Math.IsNumeric(Me.CenterX, CultureInfo.CurrentCulture) Then
					bInBounds = True
				End If
				If bInBounds Then
					Me.RemoveError(osTitle, NameOf(Me.CenterX))
				Else
					Me.AddError(osTitle, NameOf(Me.CenterX))
				End If
			End If

		End Set
	End Property
	Public Property Radius As String
		Get
			Return Me.mRadius
		End Get
		Set(aoValue As String)
			Dim osRadiusMessage As String
			Dim sValue As Single
			Dim bInBounds As Boolean
			If Me.Set(Of String)(Me.mRadius, aoValue) Then
				' The message depends on the unit, because AddError and RemoveError must receive
				' the same text for a given unit to pair up.
				If Me.RadiusUnit.ID = LORDATIX.Units.eUnit.U_FOOT Then
					osRadiusMessage = "Radius must be between 1 and 15 feet."
				ElseIf Me.RadiusUnit.ID = LORDATIX.Units.eUnit.U_METER Then
					osRadiusMessage = "Radius must be between 0.3 and 5 meters."
				Else
					osRadiusMessage = ""
				End If
				' Examples in feet: "0.5" parses but falls below 1, and "abc" fails to parse; both
				' leave bInBounds False and add the error. In meters, "5" passes and "5.1" fails.
				If Single.TryParse(Me.Radius, sValue) Then
					If Me.RadiusUnit.ID = LORDATIX.Units.eUnit.U_FOOT Then
						If sValue >= 1 AndAlso sValue <= 15 Then
							bInBounds = True
						End If
					ElseIf Me.RadiusUnit.ID = LORDATIX.Units.eUnit.U_METER Then
						If sValue >= 0.3 AndAlso sValue <= 5 Then
							bInBounds = True
						End If
					End If
				End If

				If bInBounds Then
					Me.RemoveError(osRadiusMessage, NameOf(Me.Radius))
				Else
					Me.AddError(osRadiusMessage, NameOf(Me.Radius))
				End If
			End If
		End Set
	End Property
	Public Property UseFiltered As Boolean
		Get
			Return Me.mUseFiltered
		End Get
		Set(value As Boolean)
			MyBase.Set(Of Boolean)(Me.mUseFiltered, value)
		End Set
	End Property

	Public Property Status As String
		Get
			Return Me.mStatus
		End Get
		Set(value As String)
			MyBase.Set(Of String)(Me.mStatus, value)
		End Set
	End Property


	Public Property SelectedResult As SearchResult
		Get
			Return Me.mSelectedResult
		End Get
		Set(value As SearchResult)
			MyBase.Set(Of SearchResult)(Me.mSelectedResult, value)
		End Set
	End Property


#End Region

#Region " Construction "
	Public Sub New(ByVal aoProject As Project, ByVal aoDisplaySRS As SpatialReferenceSystem, ByVal aoSettings As MapSearchSettings, ByVal aoDataView As MachineDataView)
		' The captions are assigned before CenterX and CenterY, and RadiusUnit before Radius,
		' because those setters read them to build their error text.
		MyBase.New(4)

		Me._DisplaySRS = aoDisplaySRS
		Me._CurrentProject = aoProject

		Me._SearchCaption = Norrilia.Languages.Strings.Search
		Me._Title = Norrilia.Languages.Strings.Search

		Me.IncludeSpotTests = aoSettings.IncludeSpotTests
		Me.SpotTestGroupKey = aoSettings.SpotTestGroupKey

		' Geographic coordinates are shown in degrees with six decimals, for example 12.3456789
		' becomes "12.345679"; projected ones use the reference system's unit name with three
		' decimals.
		If aoDisplaySRS.IsGeographic Then
			Me._XCaption = Norrilia.Languages.Strings.Longitude & " (°)"
			Me._YCaption = Norrilia.Languages.Strings.Latitude & " (°)"
			Me.CenterX = aoSettings.InitialEasting.ToString("f6", System.Globalization.NumberFormatInfo.CurrentInfo)
			Me.CenterY = aoSettings.InitialNorthing.ToString("f6", System.Globalization.NumberFormatInfo.CurrentInfo)
		Else
			Dim osUnit As String = LORDATIX.Units.UnitConversion.Units(aoDisplaySRS.Unit).ToString
			Me._XCaption = String.Format(System.Globalization.CultureInfo.CurrentCulture, "{0} ({1})", Norrilia.Languages.Strings.Easting, osUnit)
			Me._YCaption = String.Format(System.Globalization.CultureInfo.CurrentCulture, "{0} ({1})", Norrilia.Languages.Strings.Northing, osUnit)
			Me.CenterX = aoSettings.InitialEasting.ToString("f3", System.Globalization.NumberFormatInfo.CurrentInfo)
			Me.CenterY = aoSettings.InitialNorthing.ToString("f3", System.Globalization.NumberFormatInfo.CurrentInfo)
		End If
		' The defaults, 0.3 m and 1 ft, are the lower bounds of their ranges, so the initial
		' radius passes validation.
		If aoDisplaySRS.Unit = LORDATIX.Units.eUnit.U_METER Then
			Me._RadiusUnit = LORDATIX.Units.UnitConversion.Units(LORDATIX.Units.eUnit.U_METER)
			Me.Radius = (0.3).ToString("f1", System.Globalization.NumberFormatInfo.CurrentInfo)
		Else
			Me._RadiusUnit = LORDATIX.Units.UnitConversion.Units(LORDATIX.Units.eUnit.U_FOOT)
			Me.Radius = (1.0).ToString("f1", System.Globalization.NumberFormatInfo.CurrentInfo)
		End If
		Me._RadiusCaption = String.Format(System.Globalization.CultureInfo.CurrentCulture, "{0} ({1})", Norrilia.Languages.Strings.Radius, Me.RadiusUnit.ToString)
		Me._SourceView = aoDataView
		' With no SourceView every machine is searched and UseFiltered starts True with its
		' control shown; the single-view branch of Search_Execute never reads UseFiltered, so the
		' control is hidden there.
		If aoDataView Is Nothing Then
			Me.UseFiltered = True
			Me._UseFilteredVisibility = System.Windows.Visibility.Visible
		Else
			Me._UseFilteredVisibility = System.Windows.Visibility.Collapsed
		End If
	End Sub
#End Region

#Region " Disposal "

	Public Sub Dispose() Implements IDisposable.Dispose
		Me.Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

	Private disposedValue As Boolean ' This is used to track redundant calls.
	''' <summary>
	''' Each result is disposed before the collection is cleared.
	''' </summary>
	Private Sub Dispose(ByVal disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				For Each oResult As SearchResult In Me.Results
					If oResult IsNot Nothing Then oResult.Dispose()
				Next
				Me.Results.Clear()
			End If
		End If
		Me.disposedValue = True
	End Sub

#End Region

#Region " Methods "

	''' <summary>
	''' Checks to see if the search can be executed.
	''' </summary>
	Public Function Search_CanExecute() As Boolean
		' HasErrors stays True while any AddError entry has not been removed, so Search_Execute
		' can parse the inputs without checking them again.
		Dim bEnable As Boolean = (Not Me.HasErrors)
		If bEnable Then bEnable = (Not Me.Searching)
		Return bEnable
	End Function

	''' <summary>
	''' Returns Nothing for a Nothing view or when the circle leaves no rows; otherwise it returns a
	''' table named after the machine category, with the coverage type appended unless it is the
	''' summary coverage.
	''' </summary>
	Private Function SearchMachine(ByVal aoBaseView As MachineDataView, ByVal aoCombinedGroup As CombinedFilterGroup, ByVal abAddHeatLossData As Boolean) As SearchResult
		Dim oResult As SearchResult = Nothing
		Dim osName As String
		If aoBaseView Is Nothing Then
			Return Nothing
		End If
		Dim oMachine As MachineProject = Me.CurrentProject.MachineProjects.ItemByCategory(aoBaseView.MachineCategory)
		If aoBaseView.CoverageType = eCoverageType.C_SUMMARY Then
			osName = Norrilia.Readers.MachineCategory.ToString(oMachine.Category)
		Else
			osName = Norrilia.Readers.MachineCategory.ToString(oMachine.Category) & " - " & Norrilia.Readers.CoverageType.ToString(aoBaseView.CoverageType)
		End If
		Me.Status = String.Format("Searching {0}...", osName)
		' The filtered view is disposed on leaving the Using block, so the DataTable and the
		' heat-loss data are both built from it inside the block.
		Using oView As New MachineDataView(aoBaseView, aoCombinedGroup, True)
			If oView?.DataLength > 0 Then
				oResult = New SearchResultTable(Norrilia.Reports.FileReports.FileToDataTable(oMachine, oView, Me.DisplaySRS, False), osName)
				If abAddHeatLossData Then
					Dim oData As New HeatLossCurveData(oView)
					If oData.DataLength > 0 Then
						Me.HeatLossData.Add(oView.MachineCategory, oData)
					End If
				End If
			End If
		End Using
		Return oResult
	End Function

	''' <param name="aFilter">A circle filter to use.  I use it because I don't want to create my own filtering algorithm for a circular filter.</param>
	''' <remarks>
	''' Spot tests in user's group can be located outside the circle group but inside the requested circle, so I cannot search them off the spatial index.
	''' </remarks>
	Private Function SearchSpotTests(ByVal aFilter As CircleFilter) As SearchResult
		' Converts every spot test in the user's group into one local projected reference system,
		' narrows them with the circle filter and wraps the survivors in a result; Nothing is
		' returned when none remain.
		Dim oResult As SearchResultSpotTestsVM = Nothing
		Dim aoNorthing As List(Of Double) = Nothing
		Dim aoEasting As List(Of Double) = Nothing
		Dim aosKeys As List(Of String) = Nothing
		Dim oData As IEnumerable(Of SpotTest) = Nothing
		Dim iTestCount As Integer
		Dim oDataSRS As SpatialReferenceSystem = Nothing
		Dim oLocalSRS As SpatialReferenceSystem = Nothing
		Dim oResults As FixedList(Of Integer) = Nothing
		' An empty group key leaves iTestCount at 0, so no local reference system is chosen and
		' the method returns Nothing.
		If Not String.IsNullOrEmpty(Me.SpotTestGroupKey) Then
			oData = Me.CurrentProject.SpotTests.Where(Function(item As SpotTest) item.TestGroupKey.GetValue = Me.SpotTestGroupKey)
			iTestCount = oData.Count
		End If

		If iTestCount > 0 Then
			oDataSRS = Me.CurrentProject.SpotTests.SpatialReference
			If oDataSRS.IsGeographic Then
				' The UTM zone is taken from the first test's latitude and longitude, so all tests
				' in the group are measured in that one zone.
				oLocalSRS = KnownSpatialReferences.UtmZoneFromLatLong(oData(0).Y.GetValue, oData(0).X.GetValue)
			Else
				oLocalSRS = oDataSRS
			End If
		End If

		If oLocalSRS IsNot Nothing Then
			aosKeys = New List(Of String)(iTestCount)
			aoNorthing = New List(Of Double)(iTestCount)
			aoEasting = New List(Of Double)(iTestCount)
			oResults = New FixedList(Of Integer)(iTestCount)
			For Each oTest As SpotTest In oData
				' Tests whose conversion fails are skipped. oResults.Add(oResults.Count) stores
				' each kept test's position in aosKeys; for tests A, B and C with B failing,
				' aosKeys is [A, C] and oResults is [0, 1].
				Dim oP As ScalarResult = Norrilia.Common.Utils.ConvertLocation(oTest.X.GetValue, oTest.Y.GetValue, oDataSRS, oLocalSRS)
				If oP.Result = eConversionResult.Ok Then
					aosKeys.Add(oTest.Key)
					oResults.Add(oResults.Count)
					aoNorthing.Add(oP.Y)
					aoEasting.Add(oP.X)
				End If
			Next
		End If
		If oResults?.Count > 0 Then
			' After Filter returns True, the entries left in oResults are read as indexes into
			' aosKeys, which map back to spot-test keys.
			If aFilter.Filter(aoEasting, aoNorthing, oLocalSRS, oResults) Then
				If oResults.Count > 0 Then
					oResult = New SearchResultSpotTestsVM(Norrilia.Languages.Strings.SpotTests, Me.DisplaySRS.Unit, oResults.Count)
					For Each iIndex As Integer In oResults.AsSegment
						oResult.AddSpotTest(Me.CurrentProject, Me.CurrentProject.SpotTests(aosKeys(iIndex)))
					Next
				End If
			End If
		End If
		' A result is kept only when at least one spot test was added, and it takes the same
		' captions as the search inputs.
		If oResult?.SpotTests.Count > 0 Then
			oResult.NorthingCaption = Me.YCaption
			oResult.EastingCaption = Me.XCaption
		Else
			oResult = Nothing
		End If
		Return oResult
	End Function

	Public Async Sub Search_Execute()
		Dim osTable As SearchResult
		Dim oBaseView As MachineDataView = Nothing
		Dim bIsMetrics As Boolean
		Dim oCombinedGroup As CombinedFilterGroup

		' The old results are disposed and cleared only after the guard, so a second click during
		' a search leaves the current run untouched.
		If Me.Searching Then Return
		Me.Searching = True
		For Each oItem As SearchResult In Me.Results
			oItem?.Dispose()
		Next
		Me.Results.Clear()
		Me.HeatLossData.Clear()
		' This must be reset here because its threaded so if I change it during the loop then a search can be less than it should be.

		Dim oCircleFilter As New CircleFilter(Me.DisplaySRS)
		oCircleFilter.IsApplicable.SetValue(True)
		oCircleFilter.IsSelected.SetValue(True)
		oCircleFilter.CenterEasting.SetValue(
					Double.Parse(Me.CenterX, System.Globalization.NumberFormatInfo.CurrentInfo))
		oCircleFilter.CenterNorthing.SetValue(
			   Double.Parse(Me.CenterY, System.Globalization.NumberFormatInfo.CurrentInfo))
		' The radius value is tagged with RadiusUnit's ID, so the filter receives feet or meters
		' to match the validated range.
		oCircleFilter.Radius.SetValue(Single.Parse(Me.Radius, System.Globalization.NumberFormatInfo.CurrentInfo), Me.RadiusUnit.ID)

		If Me.SourceView IsNot Nothing Then
			'' Only searching one view.
			bIsMetrics = Me.SourceView.MachineCategory = Norrilia.Readers.eMachineCategory.C_MDP AndAlso
					 Me.SourceView.CoverageType = eCoverageType.C_PASSANDCOUNT
			oCombinedGroup = New CombinedFilterGroup
			oCombinedGroup.DataFilter.Add(oCircleFilter)

			osTable = Await Task.Run(Function() As SearchResult
										 Return Me.SearchMachine(Me.SourceView, oCombinedGroup, bIsMetrics)
									 End Function)
			If osTable IsNot Nothing Then
				Me.Results.Add(osTable)
			End If

		Else
			Dim oCopy As CombinedFilterGroup
			' Each machine starts from either the project's processed filter group with its
			' override applied, or an empty group.
			For Each oMachine As MachineProject In Me.CurrentProject.MachineProjects
				If UseFiltered Then
					oCombinedGroup = CurrentProject.FilterLibrary.CreateCombinedGroup(oMachine, CurrentProject.ProcessedFilterGroup)
					oCombinedGroup.ApplyOverride(CurrentProject.ProcessedOverrideFilter)
				Else
					oCombinedGroup = New CombinedFilterGroup
				End If
				' The circle goes only into a deep copy, so the base view is obtained with the
				' project filters alone, while SearchMachine narrows that view with the copy that
				' includes the circle.
				oCopy = oCombinedGroup.DeepCopy
				oCopy.DataFilter.Add(oCircleFilter)
				' MDP machines are searched twice: pass-and-count with heat-loss data collected,
				' then MDP coverage without it.
				If oMachine.Category = Norrilia.Readers.eMachineCategory.C_MDP Then
					bIsMetrics = True
					oBaseView = oMachine.ObtainDataView(eCoverageType.C_PASSANDCOUNT, oCombinedGroup, False, True)
					osTable = Await Task.Run(Function() As SearchResult
												 Return Me.SearchMachine(oBaseView, oCopy, bIsMetrics)
											 End Function)
					If osTable IsNot Nothing Then
						Me.Results.Add(osTable)
					End If

					bIsMetrics = False
					oBaseView = oMachine.ObtainDataView(eCoverageType.C_MDP, oCombinedGroup, False, True)
					osTable = Await Task.Run(Function() As SearchResult
												 Return Me.SearchMachine(oBaseView, oCopy, bIsMetrics)
											 End Function)
					If osTable IsNot Nothing Then
						Me.Results.Add(osTable)
					End If
				Else
					' Other machines use summary coverage; only the metrics category contributes
					' heat-loss data.
					bIsMetrics = oMachine.Category = Norrilia.Readers.eMachineCategory.C_METRICS
					oBaseView = oMachine.ObtainDataView(eCoverageType.C_SUMMARY, oCombinedGroup, False, True)
					osTable = Await Task.Run(Function() As SearchResult
												 Return Me.SearchMachine(oBaseView, oCopy, bIsMetrics)
											 End Function)
					If osTable IsNot Nothing Then
						Me.Results.Add(osTable)
					End If
				End If
			Next
		End If
		'' Heat Loss Curve

		Dim oCurve As HeatLossCurve = HeatLossCurve.Create(Me.HeatLossData, Me.CurrentProject.CurrentUnits.Units(eDataSource.C_GPS), True, False)
		' The curve combines every category collected during this search and is added only when it
		' has elapsed-time points.
		If oCurve.ActualElapsedTime.Length > 0 Then
			Dim oVM As New Norrilia.Reports.HeatLossCurveVM(oCurve)
			Dim oResult As New SearchResultHeatLoss(oVM, Norrilia.Languages.Strings.HeatLoss)
			Me.Results.Add(oResult)
		End If

		If Me.IncludeSpotTests Then
			osTable = Me.SearchSpotTests(oCircleFilter)
			If osTable IsNot Nothing Then Me.Results.Add(osTable)
		End If
		' The first result is selected, or Nothing when the search found nothing.
		Me.SelectedResult = Me.Results.FirstOrDefault
		If Me.Results.Count = 0 Then
			Me.Status = "No data found."
		Else
			Me.Status = ""
		End If

		Me.Searching = False
	End Sub

#End Region

End Class
