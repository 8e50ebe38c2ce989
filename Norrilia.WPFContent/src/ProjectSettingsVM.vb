' Lets a settings view edit a copy of a project's settings and then write the edits back. The
' constructor copies values from the Project model into bindable properties and builds the culture
' list, the checked coordinate-system catalogue and the SRS dropdown list, then sets Ready to
' True. Each setter records validation errors and calls CheckForChanges, which does nothing until
' Ready is True and then compares every edited value with the model. Checking or unchecking a
' catalogue entry adds or removes its system in SRSList, and choosing a UTM zone limits the
' location units to meters. UpdateModel writes the edited values back into the Project and the
' workspace options.
Imports System.Collections.ObjectModel
Imports GalaSoft.MvvmLight
Imports LORDATIX.Units
Imports LORDATIX.GeoFramework
Imports Norrilia.Common
Imports LORDATIX.UI.Win
Imports Norrilia.Languages
Imports LORDATIX.Collections

Public NotInheritable Class ProjectSettingsVM
    Inherits ViewModelBase2

#Region "Properties"

    ''' <summary>
    ''' The project being edited. The constructor and CheckForChanges only read it; only UpdateModel
    ''' writes to it.
    ''' </summary>
    Private ReadOnly Property ProjectModel As Norrilia.Common.Project

#Region "Data Settings"

    Public Property UseMetric As Boolean
        Get
            Return mUseMetric
        End Get
        Set
            If SetProperty(mUseMetric, Value) Then
                CheckForChanges()
            End If
        End Set
    End Property
    Private mUseMetric As Boolean


    ''' <summary>
    ''' LoadUnitList runs only when the value really changes. The required-selection error and
    ''' CheckForChanges run on every assignment. The message text is the error's key, so AddError
    ''' and RemoveError must build the same string.
    ''' </summary>
    Public Property SelectedSRS As SpatialReferenceSystem
        Get
            Return mSelectedSRS
        End Get
        Set
            Dim sSRSError As String = Norrilia.Languages.Strings.CoordinateSystem + " must be selected."

            If SetProperty(mSelectedSRS, Value) Then
                LoadUnitList()
            End If

            If mSelectedSRS Is Nothing Then
                AddError(sSRSError, NameOf(SelectedSRS))
            Else
                RemoveError(sSRSError, NameOf(SelectedSRS))
            End If
            CheckForChanges()
        End Set
    End Property
    Private mSelectedSRS As SpatialReferenceSystem

    ''' <summary>
    ''' The full catalogue, with a group name on each entry for display. An entry's Checked flag
    ''' decides whether its system is in SRSList.
    ''' </summary>
    Public ReadOnly Property AllCoordinateSystems As ObservableItemCollection(Of CheckedListItem(Of SpatialReferenceSystem))

    ''' <summary>
    ''' Starts as a copy of ProjectModel.AvailableSRS. After that,
    ''' AllCoordinateSystems_ItemPropertyChanged keeps it in step with the Checked flags.
    ''' </summary>
    Public ReadOnly Property SRSList As ObservableCollection(Of SpatialReferenceSystem)

    Public ReadOnly Property CultureList As List(Of ListItem(Of String))

    ''' <summary>
    ''' The wrapper ViewModel for the Project's SpotTestTypes
    ''' </summary>
    Public ReadOnly Property SpotTestTypes As ProjectSpotTestTypesVM

    ''' <summary>
    ''' On a real change, the new unit goes to StationIntervalNumber.SetUnit.
    ''' UpdateStationIntervalVM then rebuilds the label and the interval text from that number, so
    ''' the shown interval follows the unit.
    ''' </summary>
    Public Property SelectedLocationUnit As ListItem(Of eUnit)
        Get
            Return mSelectedLocationUnit
        End Get
        Set
            If SetProperty(mSelectedLocationUnit, Value) Then
                StationIntervalNumber.SetUnit(SelectedLocationUnit.Value, True)
                UpdateStationIntervalVM()
                CheckForChanges()
            End If
        End Set
    End Property
    Private mSelectedLocationUnit As ListItem(Of eUnit)

    ''' <summary>
    ''' Holds Meter alone while a UTM zone is selected, and Meter, Feet and SurveyFoot otherwise.
    ''' LoadUnitList tells the two states apart by the counts 1 and 3.
    ''' </summary>
    Public Property LocationUnitList As ObservableCollection(Of ListItem(Of eUnit))
        Get
            Return mLocationUnitList
        End Get
        Private Set(value As ObservableCollection(Of ListItem(Of eUnit)))
            SetProperty(mLocationUnitList, value)
        End Set
    End Property
    Private mLocationUnitList As ObservableCollection(Of ListItem(Of eUnit))

    Public Property StationIntervalLabelText As String
        Get
            Return mStationIntervalLabelText
        End Get
        Private Set(value As String)
            SetProperty(mStationIntervalLabelText, value)
        End Set
    End Property

    Private mStationIntervalLabelText As String

    ''' <summary>
    ''' Holds the interval's parsed value and unit. StationInterval is the text form that the user
    ''' edits.
    ''' </summary>
    Private Property StationIntervalNumber As LORDATIX.Properties.TGSingle
        Get
            Return _StationIntervalNumber
        End Get
        Set
            _StationIntervalNumber = Value
        End Set
    End Property

    Private _StationIntervalNumber As LORDATIX.Properties.TGSingle

    ''' <summary>
    ''' Text is accepted only if it parses as an Integer above zero. For example, "25" is stored as
    ''' 25.0, while "2.5", "0" or "" add the error and leave StationIntervalNumber at its last valid
    ''' value.
    ''' </summary>
    Public Property StationInterval As String
        Get
            Return mStationInterval
        End Get
        Set
            If SetProperty(mStationInterval, Value) Then
                Dim liStationInterval As Integer
                Dim stationIntervalErrorMessage As String = StationIntervalLabelText & " must be a number greater than 0 with no decimals."

                ' AndAlso makes sure CInt runs only on text that TryParse has already accepted.
                If Integer.TryParse(StationInterval, liStationInterval) AndAlso CInt(StationInterval) > 0 Then
                    StationIntervalNumber.SetValue(CSng(StationInterval))
                    RemoveError(stationIntervalErrorMessage, NameOf(StationInterval))
                Else
                    AddError(stationIntervalErrorMessage, NameOf(StationInterval))
                End If

                CheckForChanges()
            End If
        End Set
    End Property
    Private mStationInterval As String

    Public Property ProjectName As String
        Get
            Return mProjectName
        End Get
        Set
            If SetProperty(mProjectName, Value) Then
                CheckForChanges()
            End If
        End Set
    End Property
    Private mProjectName As String


    Public Property Comments As String
        Get
            Return mComments
        End Get
        Set
            If SetProperty(mComments, Value) Then
                CheckForChanges()
            End If
        End Set
    End Property
    Private mComments As String

    ''' <summary>
    ''' Stays Nothing if the project's culture name matches no specific culture. CheckForChanges and
    ''' UpdateModel then skip the culture.
    ''' </summary>
    Public Property SelectedCultureName As ListItem(Of String)
        Get
            Return mSelectedCulture
        End Get
        Set(value As ListItem(Of String))
            If SetProperty(mSelectedCulture, value) Then
                CheckForChanges()
            End If
        End Set
    End Property
    Private mSelectedCulture As ListItem(Of String)


#End Region


#Region "Changed Properties"

    ''' <summary>
    ''' True when any edited value differs from the model, including the name, comments and SRS
    ''' list. The guard in CheckForChanges forces it to False while any error exists or the
    ''' selections are incomplete.
    ''' </summary>
    Public Property Changed As Boolean
        Get
            Return mChanged
        End Get
        Private Set(value As Boolean)
            SetProperty(mChanged, value)
        End Set
    End Property
    Private mChanged As Boolean

    ''' <summary>
    ''' Covers units, SRS, location unit, station interval, culture and spot test types only. Name,
    ''' comments and the available-SRS list are left out.
    ''' </summary>
    Public Property DataSettingsChanged As Boolean
        Get
            Return mDataSettingsChanged
        End Get
        Private Set(value As Boolean)
            SetProperty(mDataSettingsChanged, value)
        End Set
    End Property
    Private mDataSettingsChanged As Boolean

#End Region


#End Region


#Region "Constructor"

    Public Sub New(aoProject As Norrilia.Common.Project)
        ' While Ready is False, CheckForChanges returns at once. The setters below can therefore
        ' load initial values without comparing against a half-built state.
        Me.Ready = False

        ' Store the Project
        Me._ProjectModel = aoProject

        StationIntervalNumber = New LORDATIX.Properties.TGSingle
        StationIntervalNumber.NumericInfo.InitializeUnits(ProjectModel.StationInterval.NumericInfo)
        StationIntervalNumber.SetValue(ProjectModel.StationInterval.GetValue)

        ' Starts with Meter only. LoadUnitList adds the foot units unless the selected SRS is a
        ' UTM zone.
        LocationUnitList = New ObservableCollection(Of ListItem(Of eUnit))
        ' Always have Meter as a possible selection.
        LocationUnitList.Add(New ListItem(Of eUnit)(UnitConversion.Units(eUnit.Meter).LongName, UnitConversion.Units(eUnit.Meter).ID))

        ' Culture
        Dim preferredCulture As String = ProjectModel.CultureName.GetValue

        Dim allCultures As System.Globalization.CultureInfo() = system.Globalization.CultureInfo.GetCultures(system.Globalization.CultureTypes.SpecificCultures)
        _CultureList = New List(Of ListItem(Of String))(allCultures.Length)
        For Each culture As System.Globalization.CultureInfo In allCultures
            Dim listCulture As New ListItem(Of String)(culture.DisplayName, culture.Name)
            CultureList.Add(listCulture)
            If culture.Name = preferredCulture Then
                ' Ready is still False here, so this assignment does not trigger a comparison.
                SelectedCultureName = listCulture
            End If
        Next

        ' Sorting happens after the selection is made. The selection holds the item object, not
        ' its position, so sorting does not disturb it.
        CultureList.Sort()


        ' Spot Tests
        _SpotTestTypes = New ProjectSpotTestTypesVM(ProjectModel.SpotTestTypes)

        ' Only a change to the spot test types' Changed property triggers a re-check.
        AddHandler SpotTestTypes.PropertyChanged, AddressOf SpotTestTypesChangedHandler


        ' All the known Spatial Reference Systems. ONly the checked ones are included in the dropdown.
        _AllCoordinateSystems = New ObservableItemCollection(Of CheckedListItem(Of SpatialReferenceSystem))
        ' Each call pre-checks the entry when the project already lists a matching system. The
        ' call order sets the display order.
        AddToCoordinateSystems(KnownSpatialReferences.GRS80, Strings.Misc)
        AddToCoordinateSystems(KnownSpatialReferences.WebMercator, Strings.Misc)

        For Each item In KnownSpatialReferences.AustraliaZones
            AddToCoordinateSystems(item, Strings.LocationAustralia)
        Next

        For Each item In KnownSpatialReferences.MinnesotaZones
            AddToCoordinateSystems(item, Strings.LocationMN)
        Next

        For Each item In KnownSpatialReferences.OregonZones
            AddToCoordinateSystems(item, Strings.LocationOregonCRS)
        Next

        For Each item In KnownSpatialReferences.StatePlaneZones
            AddToCoordinateSystems(item, Strings.LocationStatePlane)
        Next

        For Each item In KnownSpatialReferences.UTMZones
            AddToCoordinateSystems(item, Strings.LocationUTM)
        Next

        ' The handler is attached only after every entry is added and pre-checked. The initial
        ' checks therefore do not append to SRSList, which is built from AvailableSRS below.
        AddHandler AllCoordinateSystems.ItemPropertyChanged, AddressOf AllCoordinateSystems_ItemPropertyChanged

        Dim referenceList As New List(Of SpatialReferenceSystem)
        For Each item In ProjectModel.AvailableSRS
            referenceList.Add(item)
        Next

        _SRSList = New ObservableCollection(Of SpatialReferenceSystem)(referenceList)

        If ProjectModel.DisplaySRS.PrimarySRS IsNot Nothing Then
            ' An entry matches when CompareTo returns 0. SingleOrDefault gives Nothing if nothing
            ' matches and throws if more than one does. With no primary SRS the setter never runs,
            ' so no required-selection error is recorded at load.
            SelectedSRS = SRSList.SingleOrDefault(Function(item As SpatialReferenceSystem) As Boolean
                                                      Return item.CompareTo(ProjectModel.DisplaySRS.PrimarySRS) = 0
                                                  End Function)
        End If

        ' Called directly because the SelectedSRS setter calls it only on a change. For example,
        ' with no primary SRS the list still has just Meter; this call adds the foot units and
        ' selects the model's distance unit.
        LoadUnitList()


        UseMetric = ProjectModel.CurrentUnits.UsingMetric
        ProjectName = ProjectModel.ProjectName.GetValue()
        Comments = ProjectModel.Comments.GetValue

        UpdateStationIntervalVM()


        Me.Ready = True

        ' First real comparison, made once every value is loaded.
        CheckForChanges()
    End Sub


    Private Sub SpotTestTypesChangedHandler(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = NameOf(SpotTestTypes.Changed) Then
            CheckForChanges()
        End If
    End Sub

    Private Sub AllCoordinateSystems_ItemPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' NameOf gives "Checked" whatever the type argument is, so the String argument stands for
        ' any CheckedListItem.
        If e.PropertyName = NameOf(CheckedListItem(Of String).Checked) Then
            Dim changedItem = CType(sender, CheckedListItem(Of SpatialReferenceSystem))
            If changedItem.Checked Then
                SRSList.Add(changedItem.Value)
            Else
                SRSList.Remove(changedItem.Value)
            End If
            CheckForChanges()
        End If
    End Sub

    Private Sub AddToCoordinateSystems(aoSpatialReference As SpatialReferenceSystem, asGroup As String)
        ' FriendlyShortName is the display text, and the system itself is the value.
        Dim listItem = New CheckedListItem(Of SpatialReferenceSystem)(aoSpatialReference.FriendlyShortName, aoSpatialReference)
        listItem.Group = asGroup


        If KnownSpatialReferences.ContainsMatch(ProjectModel.AvailableSRS, aoSpatialReference, False) Then
            listItem.Checked = True
        End If
        AllCoordinateSystems.Add(listItem)
    End Sub

    ''' <summary>
    ''' Nothing is not a UTM zone, so a missing selection takes the non-UTM branch. Any remaining
    ''' gap falls back to index 0, which is always Meter.
    ''' </summary>
    Private Sub LoadUnitList()
        If KnownSpatialReferences.UTMZones.Contains(SelectedSRS) Then
            ' Meter is selected before the list is trimmed, so the selection survives. Index 2 is
            ' removed before index 1 so that the indices stay valid.
            SelectedLocationUnit = Me.LocationUnitList.SingleOrDefault(Function(item) item.Value = eUnit.Meter)
            If LocationUnitList.Count = 3 Then
                LocationUnitList.RemoveAt(2)
                LocationUnitList.RemoveAt(1)
            End If
        Else
            'Was UTM, but we selected something else. Add other locations units
            If LocationUnitList.Count = 1 Then
                LocationUnitList.Add(New ListItem(Of eUnit)(UnitConversion.Units(eUnit.Feet).LongName, UnitConversion.Units(eUnit.Feet).ID))
                LocationUnitList.Add(New ListItem(Of eUnit)(UnitConversion.Units(eUnit.SurveyFoot).LongName, UnitConversion.Units(eUnit.SurveyFoot).ID))
            End If
            If SelectedLocationUnit Is Nothing Then
                ' Used only when no unit is selected yet. It picks the model's display distance
                ' unit, if that unit is in the list.
                SelectedLocationUnit = Me.LocationUnitList.SingleOrDefault(Function(item) item.Value = ProjectModel.DisplaySRS.DistanceUnit)
            End If
        End If
        If SelectedLocationUnit Is Nothing Then
            SelectedLocationUnit = Me.LocationUnitList(0)
        End If
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order, each only while Changed is still False, so the first difference
    ''' found decides the result. DataSettingsChanged is captured partway through. If the guard
    ''' fails, only Changed is reset and DataSettingsChanged keeps its last value.
    ''' </summary>
    Private Sub CheckForChanges()
        If Ready = False Then Return

        If Not HasErrors AndAlso AllCoordinateSystems.Any(Function(item) item.Checked) AndAlso SelectedLocationUnit IsNot Nothing AndAlso SelectedSRS IsNot Nothing Then
            Changed = (ProjectModel.CurrentUnits.UsingMetric <> UseMetric)

            If Changed = False Then
                If ProjectModel.DisplaySRS.PrimarySRS Is Nothing Then
                    ' The guard above means SelectedSRS is never Nothing here. So a model with no
                    ' primary SRS always counts as changed.
                    Changed = SelectedSRS IsNot Nothing
                Else
                    Changed = Not (ProjectModel.DisplaySRS.PrimarySRS.Matches(SelectedSRS, False))
                End If
            End If

            If Changed = False Then
                If ProjectModel.DisplaySRS.PrimarySRS Is Nothing Then
                    Changed = SelectedLocationUnit IsNot Nothing
                Else
                    Changed = ProjectModel.DisplaySRS.DistanceUnit <> SelectedLocationUnit.Value
                End If
            End If

            If Changed = False Then
                ' Compares the model's StationInterval.ToString with the edited text exactly, as
                ' strings.
                Changed = Not String.Equals(ProjectModel.StationInterval.ToString, StationInterval)
            End If

            If Changed = False AndAlso SelectedCultureName IsNot Nothing Then
                Changed = Not String.Equals(ProjectModel.CultureName.GetValue, SelectedCultureName.Value)
            End If

            If Changed = False Then
                Changed = SpotTestTypes.Changed
            End If
            DataSettingsChanged = Changed

            ' AVALIBALBE SRS

            If Changed = False Then
                Changed = Not String.Equals(ProjectModel.ProjectName.GetValue, Me.ProjectName)
            End If

            If Changed = False Then
                Changed = Not String.Equals(ProjectModel.Comments.GetValue, Me.Comments)
            End If


            ' Equal counts can still hide a swapped system. The two loops below therefore search
            ' for unmatched items in both directions.
            If Changed = False Then
                ' See if any spatial references were added.
                Changed = (SRSList.Count <> ProjectModel.AvailableSRS.Count)
            End If

            If Changed = False Then
                ' Not added, spatial refs might be removed
                ' Loop through and see if there are any we didn't add
                For Each newSRSItem As LORDATIX.GeoFramework.SpatialReferenceSystem In SRSList
                    If Not ProjectModel.AvailableSRS.Any(Function(item) item.Matches(newSRSItem, False)) Then
                        'We found one that was not one of the original
                        Changed = True
                        Exit For
                    End If
                Next
            End If

            ' Do we need to look more? Changed will be true if we found a difference.
            If Changed = False Then
                For Each origSRSItem As LORDATIX.GeoFramework.SpatialReferenceSystem In ProjectModel.AvailableSRS
                    If Not SRSList.Any(Function(item) item.Matches(origSRSItem, False)) Then
                        Changed = True
                        Exit For
                    End If
                Next
            End If

        Else
            Me.Changed = False
        End If
    End Sub

    ''' <summary>
    ''' Expects a valid form. SelectedLocationUnit must be set, and Integer.Parse throws on interval
    ''' text that fails validation.
    ''' </summary>
    Public Sub UpdateModel()
        If SelectedSRS IsNot Nothing Then
            ' Systems in the Oregon-defined unit are stored as selected. Any other system is
            ' rebuilt with the chosen location unit.
            If SelectedSRS.Unit = eUnit.OregonDefinedUnit Then
                ProjectModel.DisplaySRS.PrimarySRS = SelectedSRS
            Else
                ProjectModel.DisplaySRS.PrimarySRS = New SpatialReferenceSystem(SelectedSRS, SelectedLocationUnit.Value)
            End If
        End If

        'All Coordinate Systems that are checked should be in the Available SRSs
        For Each crs In AllCoordinateSystems.Where(Function(item) item.Checked)
            'Make sure it's not already in the Available SRS list.
            If ProjectModel.AvailableSRS.Any(Function(item) item.Matches(crs.Value, False)) = False Then
                ' Adds only systems that have no match yet, so saving twice creates no duplicates.
                ProjectModel.AvailableSRS.Add(crs.Value)
            End If
        Next

        'Coordinate Systems that are unchecked should not be in the Available SRSs
        For Each crs In AllCoordinateSystems.Where(Function(item) Not item.Checked)
            ' The matches are copied to a list first, because removing items while enumerating a
            ' Where over the same collection would disturb the enumeration.
            Dim matchingSRS = ProjectModel.AvailableSRS.Where(Function(item) item.Matches(crs.Value, False)).ToList()
            For Each srs In matchingSRS
                ProjectModel.AvailableSRS.Remove(srs)
            Next
        Next


        ProjectModel.SetUnitSystem(UseMetric, SelectedLocationUnit.Value)
        ProjectModel.ProjectName.SetValue(ProjectName)
        ProjectModel.Comments.SetValue(Comments)
        If SelectedCultureName IsNot Nothing Then
            ProjectModel.CultureName.SetValue(SelectedCultureName.Value)
        End If

        ' Parsed with the current culture and stored together with the selected location unit.
        ProjectModel.StationInterval.SetValue(CSng(Integer.Parse(StationInterval, Globalization.CultureInfo.CurrentCulture)), SelectedLocationUnit.Value)

        SpotTestTypes.UpdateModel()

        If SelectedCultureName IsNot Nothing Then
            ' The chosen culture also becomes the workspace-wide option, beyond this project.
            Norrilia.Common.Workspace.Options.CultureName = SelectedCultureName.Value
        End If
    End Sub

    ''' <summary>
    ''' Clearing mStationInterval makes SetProperty always see a change. The setter then
    ''' re-validates and calls CheckForChanges even when the formatted text is unchanged. "f0"
    ''' formats the number with no decimals.
    ''' </summary>
    Private Sub UpdateStationIntervalVM()
        ' The message is built from the current label, so it is removed before the label changes.
        RemoveError(StationIntervalLabelText & " must be a number greater than 0 with no decimals.", NameOf(StationInterval))
        StationIntervalLabelText = Strings.StationInterval & StationIntervalNumber.NumericInfo.Unit.ToString(UnitFormat.Standard)
        mStationInterval = Nothing
        StationInterval = StationIntervalNumber.ToString("f0")
    End Sub

#End Region


End Class
