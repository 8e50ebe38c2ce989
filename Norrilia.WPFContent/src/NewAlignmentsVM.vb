' Drives the alignment import dialog. The constructor gathers coordinate system choices (the
' project's existing ones and a grouped list of known ones) and three distance units, then presets
' selections from the headers of the first file. The SRS and mode setters rerun RefreshState,
' which shows or hides the unit picker, and ValidateInputs, which sets CanOk; the unit setter
' reruns only ValidateInputs. ImportFiles reads every file into Results and builds ResultsSummary.
' Ok_Execute must follow it to add the successful alignments to the project, while Cancel_Execute
' clears Results.
Imports System.Collections.ObjectModel
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports LORDATIX.GeoFramework
Imports LORDATIX.Properties
Imports LORDATIX.UI.Win
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Readers

Public NotInheritable Class NewAlignmentsVM
    Inherits LORDATIX.ObservableObject

#Region "Constructors"

    Public Sub New(aoFiles As IList(Of String), aoProject As Project)

        ProjectModel = aoProject
        Dim loReader As AlignmentReaderBase
        'Existing Coordinate Systems
        Dim loExistingCoordinateSystems As New List(Of SpatialReferenceSystem)
        For Each ltItem In ProjectModel.AvailableSRS
            loExistingCoordinateSystems.Add(ltItem)
        Next
        ' The items are copied into a new list first, so later changes to
        ' ProjectModel.AvailableSRS do not alter this collection.
        _ExistingCoordinateSystems = New Collection(Of SpatialReferenceSystem)(loExistingCoordinateSystems)

        'All Coordinate Systems
        _AllCoordinateSystems = New Collection(Of ListItem(Of SpatialReferenceSystem))
        ' Each entry gets a Group label and is appended in this order: the two general systems,
        ' then the Australia, Minnesota, Oregon, State Plane and UTM zone sets.
        AddToCoordinateSystems(KnownSpatialReferences.GRS80, Strings.Misc)
        AddToCoordinateSystems(KnownSpatialReferences.WebMercator, Strings.Misc)

        For Each ltItem In KnownSpatialReferences.AustraliaZones
            AddToCoordinateSystems(ltItem, Strings.LocationAustralia)
        Next
        For Each ltItem In KnownSpatialReferences.MinnesotaZones
            AddToCoordinateSystems(ltItem, Strings.LocationMN)
        Next
        For Each ltItem In KnownSpatialReferences.OregonZones
            AddToCoordinateSystems(ltItem, Strings.LocationOregonCRS)
        Next
        For Each ltItem In KnownSpatialReferences.StatePlaneZones
            AddToCoordinateSystems(ltItem, Strings.LocationStatePlane)
        Next
        For Each ltItem In KnownSpatialReferences.UTMZones
            AddToCoordinateSystems(ltItem, Strings.LocationUTM)
        Next

        'Distance Units
        LocationUnitList = New ObjectModel.ObservableCollection(Of LORDATIX.UI.Win.ListItem(Of eUnit))
        ' Only these three units can be chosen. A header unit outside them leaves
        ' SelectedLocationUnit as Nothing further down.
        LocationUnitList.Add(New ListItem(Of eUnit)(UnitConversion.Units(eUnit.METERS).LongName, UnitConversion.Units(eUnit.METERS).ID))
        LocationUnitList.Add(New ListItem(Of eUnit)(UnitConversion.Units(eUnit.INTFT).LongName, UnitConversion.Units(eUnit.INTFT).ID))
        LocationUnitList.Add(New ListItem(Of eUnit)(UnitConversion.Units(eUnit.XCHFT).LongName, UnitConversion.Units(eUnit.XCHFT).ID))

        'Get default values
        Using loManager As New FileSourceManagerAlignment(aoFiles)
            ' If there are no files, or no alignment reader exists for the first one,
            ' AlignmentParameters stays Nothing and falls back to new defaults below.
            If loManager.FileSources.Count > 0 Then
                loReader = TryCast(loManager.CreateReader(0), AlignmentReaderBase)
                If loReader IsNot Nothing Then
                    'Only reading first file.  Other files may be different
                    'Still need to be validated when imported
                    AlignmentParameters = loReader.ParseHeaders(loManager, 0)
                End If
            End If
        End Using

        'Set inital values
        If AlignmentParameters Is Nothing Then AlignmentParameters = New AlignmentImportParameters

        ' Both pickers are preset when the header names an SRS. SingleOrDefault gives Nothing when
        ' no entry compares equal and throws if more than one does. Both mode flags are still
        ' False here, so the setters' RefreshState finds no current selection and changes nothing.
        If AlignmentParameters.SpatialReference IsNot Nothing Then
            'Try to get SpatialReferenceSystem from existing
            SelectedExistingSRS = ExistingCoordinateSystems.SingleOrDefault(Function(item) item.CompareTo(AlignmentParameters.SpatialReference) = 0)

            'Try to get SpatialReferenceSystem from all
            SelectedNewSRS = AllCoordinateSystems.SingleOrDefault(Function(item) item.Value.CompareTo(AlignmentParameters.SpatialReference) = 0)

        End If

        If AlignmentParameters.DistanceUnit <> eUnit.UNKNOWN Then
            SelectedLocationUnit = LocationUnitList.SingleOrDefault(Function(item) item.Value = AlignmentParameters.DistanceUnit)
        End If

        ' Switching to existing-SRS mode last makes RefreshState and ValidateInputs run with the
        ' preset selections. Both read AlignmentParameters, which is non-null by now.
        UseExistingSRS = True
        _Files = aoFiles
        ' This sets capacity only: Results stays empty until ImportFiles runs, so an earlier
        ' Ok_Execute adds nothing.
        _Results = New Collections.Generic.List(Of AlignmentImportResult)(Me.Files.Count)
        ' Sets the initial CanOk from the preset selections.
        ValidateInputs()
        ProjectModel = aoProject
    End Sub

#End Region

#Region "Properties"

    Private _AllCoordinateSystems As Collection(Of ListItem(Of SpatialReferenceSystem))
    Private _ExistingCoordinateSystems As Collection(Of SpatialReferenceSystem)

    Public ReadOnly Property AllCoordinateSystems As Collection(Of ListItem(Of SpatialReferenceSystem))
        Get
            Return _AllCoordinateSystems
        End Get
    End Property

    Public ReadOnly Property ExistingCoordinateSystems As Collection(Of SpatialReferenceSystem)
        Get
            Return _ExistingCoordinateSystems
        End Get
    End Property

    Public Property SelectedExistingSRS As SpatialReferenceSystem
        Get
            Return mSelectedExistingSRS
        End Get
        Set(value As SpatialReferenceSystem)
            ' The refresh and validation run only when Set returns True.
            If Me.Set(mSelectedExistingSRS, value, "SelectedExistingSRS") Then
                RefreshState()
                ValidateInputs()
            End If
        End Set
    End Property
    Private mSelectedExistingSRS As SpatialReferenceSystem

    Public Property SelectedNewSRS As ListItem(Of SpatialReferenceSystem)
        Get
            Return mSelectedNewSRS
        End Get
        Set(value As ListItem(Of SpatialReferenceSystem))
            If Me.Set(mSelectedNewSRS, value, "SelectedNewSRS") Then
                RefreshState()
                ValidateInputs()
            End If
        End Set
    End Property
    Private mSelectedNewSRS As ListItem(Of SpatialReferenceSystem)

    Public Property SelectedLocationUnit As ListItem(Of eUnit)
        Get
            Return mSelectedLocationUnit
        End Get
        Set(value As ListItem(Of eUnit))
            If Me.Set(mSelectedLocationUnit, value, "SelectedLocationUnit") Then
                ValidateInputs()
            End If
        End Set
    End Property
    Private mSelectedLocationUnit As ListItem(Of eUnit)

    Public Property LocationUnitVisibility As System.Windows.Visibility
        Get
            Return mLocationUnitVisibility
        End Get
        Set(value As System.Windows.Visibility)
            Me.Set(mLocationUnitVisibility, value, "LocationUnitVisibility")
        End Set
    End Property
    ''' <summary>
    ''' Starts collapsed; RefreshState shows it for a projected system or when the file requires a
    ''' distance unit.
    ''' </summary>
    Private mLocationUnitVisibility As Visibility = Visibility.Collapsed

    Public Property LocationUnitList As ObjectModel.ObservableCollection(Of LORDATIX.UI.Win.ListItem(Of eUnit))
        Get
            Return mLocationUnitList
        End Get
        Private Set(value As ObjectModel.ObservableCollection(Of LORDATIX.UI.Win.ListItem(Of eUnit)))
            Me.Set(mLocationUnitList, value, "LocationUnitList")
        End Set
    End Property
    Private mLocationUnitList As Collections.ObjectModel.ObservableCollection(Of ListItem(Of eUnit))

    ''' <summary>
    ''' ValidateInputs computes this value, and any direct assignment is overwritten by the next
    ''' validation.
    ''' </summary>
    Public Property CanOk As Boolean
        Get
            Return mCanOk
        End Get
        Set(value As Boolean)
            Me.Set(mCanOk, value, "CanOk")
        End Set
    End Property
    Private mCanOk As Boolean

    Public Property UseExistingSRS As Boolean
        Get
            Return mUseExistingSRS
        End Get
        Set(value As Boolean)
            ' Setting this does not clear UseNewSRS. If both flags end up True, the Xor in
            ' ValidateInputs makes CanOk False.
            If Me.Set(mUseExistingSRS, value, "UseExistingSRS") Then
                RefreshState()
                ValidateInputs()
            End If
        End Set
    End Property
    Private mUseExistingSRS As Boolean

    Public Property UseNewSRS As Boolean
        Get
            Return mUseNewSRS
        End Get
        Set(value As Boolean)
            If Me.Set(mUseNewSRS, value, "UseNewSRS") Then
                RefreshState()
                ValidateInputs()
            End If
        End Set
    End Property
    Private mUseNewSRS As Boolean

    Public ReadOnly Property Files As Generic.IList(Of String)

    ''' <summary>
    ''' Alignment Parameters used on import
    ''' </summary>
    Private Property AlignmentParameters As AlignmentImportParameters

    ''' <summary>
    ''' The Project the alignments are imported into
    ''' </summary>
    Private Property ProjectModel As Project

    ''' <summary>
    ''' Results for all Alignment files
    ''' </summary>
    Private ReadOnly Property Results As List(Of AlignmentImportResult)

    Public Property ResultsSummary As String
        Get
            Return mResultsSummary
        End Get
        Set(value As String)
            Me.Set(mResultsSummary, value, "ResultsSummary")
        End Set
    End Property
    Private mResultsSummary As String

#End Region

#Region "Methods"

#Region "Event Handlers"

    ''' <summary>
    ''' Nothing reaches the project before Ok_Execute, so clearing Results drops every pending
    ''' import.
    ''' </summary>
    Friend Sub Cancel_Execute()
        Results.Clear()
    End Sub

    Friend Sub Ok_Execute()

        ' A fresh manager over the same Files lets Results(lnIndex) pair with
        ' FileSources(lnIndex). This holds because ImportFiles adds one result per file, in order.
        ' Files whose result is not Success are skipped.
        Using loManager As New FileSourceManagerAlignment(Files)
            For lnIndex = 0 To Results.Count - 1
                Dim loResult = Results(lnIndex)
                If (loResult.Result = eFileImportResult.Success) Then
                    ' The file source ID becomes the alignment's ImportedFileKey. The same key is
                    ' recorded on the ImportedAlignmentFile below, which links the stored
                    ' alignment to its import record.
                    loResult.Alignment.ImportedFileKey.SetValue(loManager.FileSources(lnIndex).ID)
                    ProjectModel.AlignmentFiles.Add(loResult.Alignment)

                    'Store csv files in Sqlite file
                    ProjectModel.AlignmentFiles.StoreAlignmentFile(loManager, lnIndex)

                    ' Passes AlignmentParameters as ImportFiles last set it, including the chosen
                    ' SRS and distance unit.
                    Dim loIAF = New ImportedAlignmentFile(loResult.Filename, loResult.Alignment.ImportedFileKey.GetValue, AlignmentParameters)
                    loIAF.ImporterVersion.SetValue(loResult.ImporterVersion)
                    ProjectModel.ImportedAlignments.Add(loIAF)
                End If

            Next

        End Using
    End Sub

    ''' <summary>
    ''' The list shows the system's FriendlyShortName and carries the system itself as the item
    ''' value.
    ''' </summary>
    Private Sub AddToCoordinateSystems(aoSpatialReference As SpatialReferenceSystem, asGroup As String)
        Dim loNew As New ListItem(Of SpatialReferenceSystem)(aoSpatialReference.FriendlyShortName, aoSpatialReference)
        loNew.Group = asGroup
        AllCoordinateSystems.Add(loNew)
    End Sub

    Friend Function ImportFiles() As Boolean

        ' Validating again before reading means a stale CanOk cannot let an incomplete selection
        ' through. On failure, Results stays empty.
        Results.Clear()
        ValidateInputs()
        If Not CanOk Then
            Me.ResultsSummary = "Could not add files. Please check inputs."
            Return False
        End If

        Dim loResultsBuilder As New StringBuilder

        Using loManager As New FileSourceManagerAlignment(Files)
            ' A result is added for each file before reading, so Results lines up with Files by
            ' index, unreadable files included.
            For lnIndex = 0 To Files.Count - 1
                Dim loResult As New AlignmentImportResult
                Results.Add(loResult)
                Dim loReader = TryCast(loManager.CreateReader(lnIndex), AlignmentReaderBase)

                If loReader Is Nothing Then
                    loResult.Result = eFileImportResult.UnableToRead
                Else

                    'Get new Selected SRS
                    If Me.UseExistingSRS Then
                        AlignmentParameters.SpatialReference = SelectedExistingSRS
                    ElseIf Me.UseNewSRS Then
                        AlignmentParameters.SpatialReference = SelectedNewSRS.Value
                    End If
                    ' A projected system always takes the chosen unit and is rebuilt with it. A
                    ' geographic one takes the unit only when the parameters require one. In both
                    ' cases ValidateInputs has already made sure SelectedLocationUnit is set.
                    If AlignmentParameters.SpatialReference.IsGeographic = False Then
                        AlignmentParameters.DistanceUnit = SelectedLocationUnit.Value
                        AlignmentParameters.SpatialReference = New SpatialReferenceSystem(AlignmentParameters.SpatialReference, AlignmentParameters.DistanceUnit)
                    ElseIf AlignmentParameters.DistanceUnitRequired Then
                        AlignmentParameters.DistanceUnit = SelectedLocationUnit.Value
                    End If

                    'Import
                    loReader.ImportData(loManager, lnIndex, AlignmentParameters, loResult, CancellationToken.None)

                End If

                ' Adds one summary line per file, for example the file name, " - ", then
                ' ResultToString.
                loResultsBuilder.Append(IO.Path.GetFileName(Files(lnIndex)))
                loResultsBuilder.Append(" - ")
                loResultsBuilder.AppendLine(loResult.ResultToString)

            Next

        End Using

        ResultsSummary = loResultsBuilder.ToString

        ' True only when every file succeeded. An empty Files list gives True, because All holds
        ' for an empty sequence.
        Return Results.All(Function(item) item.Result = eFileImportResult.Success)
    End Function

#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' The unit picker is shown when the current selection is projected or the file requires a
    ''' distance unit. With no current selection, the visibility stays as it was.
    ''' </summary>
    Private Sub RefreshState()
        Dim loSelectedSrs As SpatialReferenceSystem = Nothing

        If UseExistingSRS Then
            loSelectedSrs = SelectedExistingSRS
        ElseIf UseNewSRS AndAlso SelectedNewSRS IsNot Nothing Then
            loSelectedSrs = SelectedNewSRS.Value
        End If

        If loSelectedSrs IsNot Nothing Then
            If loSelectedSrs.IsGeographic = False OrElse AlignmentParameters.DistanceUnitRequired Then
                Me.LocationUnitVisibility = Visibility.Visible
            Else
                Me.LocationUnitVisibility = Visibility.Collapsed
            End If
        End If

    End Sub

    ''' <summary>
    ''' CanOk is True only when exactly one mode is on, that mode has a selection, and a unit is
    ''' chosen whenever the file requires one or the selected system is projected. For example,
    ''' UseNewSRS True with a projected system chosen and no unit gives CanOk False.
    ''' </summary>
    Private Sub ValidateInputs()
        Dim lbReturn As Boolean
        Dim loCurrentSrs As SpatialReferenceSystem = Nothing

        'Check that only one input is set either existing or new 
        lbReturn = UseExistingSRS Xor UseNewSRS

        'Check that at least one input is set and capture it. 
        If lbReturn Then
            If UseExistingSRS Then
                If SelectedExistingSRS Is Nothing Then
                    lbReturn = False
                Else
                    loCurrentSrs = SelectedExistingSRS
                End If
            ElseIf UseNewSRS Then
                lbReturn = SelectedNewSRS IsNot Nothing
                If lbReturn Then loCurrentSrs = SelectedNewSRS.Value
            End If
        End If

        'If LocationUnitRequired then Location unit must be set
        If lbReturn Then
            If AlignmentParameters.DistanceUnitRequired OrElse (loCurrentSrs IsNot Nothing AndAlso (Not loCurrentSrs.IsGeographic)) Then
                lbReturn = SelectedLocationUnit IsNot Nothing
            End If
        End If

        CanOk = lbReturn

    End Sub
#End Region

#End Region

End Class
