' Wraps one SpotTest record so it can be edited in a WPF grid. The constructor copies the model's
' name, pass, timestamp, value and stored keys into bindable properties, matching each key against
' the supplied alignment-file, alignment, line and region items. Refresh and RefreshStation
' convert the stored coordinates, station and offset into the display SRS and unit, and keep the
' interval and unit they used. UpdateModel reuses that interval and unit to write everything back
' in reverse. Parent selectors pick their lone child automatically, and every property change
' except Tooltip rebuilds the tooltip text.
Imports System.IO
Imports LORDATIX
Imports LORDATIX.Geoframework
Imports LORDATIX.ProgressHandler
Imports LORDATIX.UI.Win
Imports Norrilia.Reports
Imports Norrilia.Common

Public NotInheritable Class SpotTestVM
    Inherits ObservableObject

#Region "Fields"
    Private mName As String = String.Empty
    Private _ValueUnit As String = ""
#End Region

#Region "Properties"
    ''' <summary>
    ''' Copied from the model in the constructor and never reassigned afterwards.
    ''' </summary>
    Public ReadOnly Property Key As String
    ''' <summary>
    ''' The record that UpdateModel writes into. Apart from UpdateModel, it is read only by the
    ''' constructor, RefreshCoordinates and RefreshStation.
    ''' </summary>
    Friend ReadOnly Property Model As SpotTest
    ''' <summary>
    ''' Stays zero until Refresh runs, so Refresh must come before RefreshStation and UpdateModel.
    ''' The same interval both formats the station text and parses it back.
    ''' </summary>
    Private Property StationInterval As Integer
    ''' <summary>
    ''' Set by RefreshStation. UpdateModel writes Station and StationOffset in this unit, so values
    ''' go back in the unit they were read in.
    ''' </summary>
    Private Property DisplayDistanceUnit As Units.eUnit

    Public Property SelectedAlignmentFileVM As AlignmentFileVM
        Get
            Return mSelectedAlignmentFileVM
        End Get
        Set
            ' [Set] is True only when the value actually changed. A file holding exactly one
            ' alignment then selects it, which can cascade on to SelectedLineVM. With zero or
            ' several alignments, the previous SelectedAlignmentVM is left as it was, not cleared.
            If [Set](mSelectedAlignmentFileVM, Value) AndAlso Value IsNot Nothing Then
                If Value.Alignments.Count = 1 Then
                    SelectedAlignmentVM = Value.Alignments.First()
                End If
            End If
        End Set
    End Property
    Private mSelectedAlignmentFileVM As AlignmentFileVM

    Public Property SelectedAlignmentVM As AlignmentVM
        Get
            Return mSelectedAlignmentVM
        End Get
        Set
            If [Set](mSelectedAlignmentVM, Value) AndAlso Value IsNot Nothing Then
                ' An alignment with exactly one line selects it. Otherwise the earlier line
                ' selection stays.
                If Value.Lines.Count = 1 Then
                    SelectedLineVM = Value.Lines.First
                End If
            End If
        End Set
    End Property
    Private mSelectedAlignmentVM As AlignmentVM

    Public Property SelectedLineVM As ListItem(Of String)
        Get
            Return mSelectedLineVM
        End Get
        Set
            [Set](mSelectedLineVM, Value)
        End Set
    End Property
    Private mSelectedLineVM As ListItem(Of String)

    Public Property Name As String
        Get
            Return mName
        End Get
        Set(value As String)
            If [Set](mName, value) Then
                With Model
                End With
            End If
        End Set
    End Property

    Public Property PassNumber As ListItem(Of Integer)
        Get
            Return mPassNumber
        End Get
        Set
            [Set](mPassNumber, Value)
        End Set
    End Property
    Private mPassNumber As ListItem(Of Integer)

    Public Property Timestamp As Date
        Get
            Return mTimestamp
        End Get
        Set
            [Set](mTimestamp, Value)
        End Set
    End Property
    Private mTimestamp As Date

    Public Property TestType As ListItem(Of String)
        Get
            Return mTestType
        End Get
        Set(value As ListItem(Of String))
            SetProperty(mTestType, value)
        End Set
    End Property
    Private mTestType As ListItem(Of String)

    Public Property Status As ListItem(Of String)
        Get
            Return mStatus
        End Get
        Set(value As ListItem(Of String))
            SetProperty(mStatus, value)
        End Set
    End Property
    Private mStatus As ListItem(Of String)

    ''' <summary>Unit of the Value</summary>
    Public Overloads Property ValueUnit As String
        Get
            Return _ValueUnit
        End Get
        Set(value As String)
            SetProperty(_ValueUnit, value)
        End Set
    End Property

    Public Property Value As Single
        Get
            Return mValue
        End Get
        Set
            [Set](mValue, Value)
        End Set
    End Property
    Private mValue As Single

    ''' <summary>
    ''' Holds the display-SRS Y. It changes only when a coordinate conversion succeeds, so it stays
    ''' 0 if the first conversion fails.
    ''' </summary>
    Public Property Northing As Double
        Get
            Return mNorthing
        End Get
        Set
            [Set](mNorthing, Value)
        End Set
    End Property
    Private mNorthing As Double

    ''' <summary>
    ''' Holds the display-SRS X, paired with Northing in RefreshCoordinates and UpdateModel.
    ''' </summary>
    Public Property Easting As Double
        Get
            Return mEasting
        End Get
        Set
            [Set](mEasting, Value)
        End Set
    End Property
    Private mEasting As Double

    Public Property SelectedStationAlignmentFileVM As AlignmentFileVM
        Get
            Return mSelectedStationAlignmentFileVM
        End Get
        Set
            ' Mirrors SelectedAlignmentFileVM for the station reference: a file with one alignment
            ' selects it, which may then select a lone region.
            If [Set](mSelectedStationAlignmentFileVM, Value) AndAlso Value IsNot Nothing Then
                If Value.Alignments.Count = 1 Then
                    SelectedStationAlignmentVM = Value.Alignments.First()
                End If
            End If
        End Set
    End Property
    Private mSelectedStationAlignmentFileVM As AlignmentFileVM

    Public Property SelectedStationAlignmentVM As AlignmentVM
        Get
            Return mSelectedStationAlignmentVM
        End Get
        Set
            If [Set](mSelectedStationAlignmentVM, Value) AndAlso Value IsNot Nothing Then
                ' The station alignment cascades to a lone region rather than to a line as
                ' SelectedAlignmentVM does.
                If Value.Regions.Count = 1 Then
                    StationRegion = Value.Regions.First
                End If
            End If
        End Set
    End Property
    Private mSelectedStationAlignmentVM As AlignmentVM

    Public Property StationRegion As ListItem(Of String)
        Get
            Return mStationRegion
        End Get
        Set
            [Set](mStationRegion, Value)
        End Set
    End Property
    Private mStationRegion As ListItem(Of String)

    ''' <summary>
    ''' Formatted station text in DisplayDistanceUnit, parsed back by UpdateModel. Text that does
    ''' not parse leaves the model station untouched.
    ''' </summary>
    Public Property StationValue As String
        Get
            Return mStationValue
        End Get
        Set(value As String)
            If [Set](mStationValue, value) Then
                With Model
                End With
            End If
        End Set
    End Property
    Private mStationValue As String

    Public Property StationOffset As Single
        Get
            Return mStationOffset
        End Get
        Set(value As Single)
            If [Set](mStationOffset, value) Then
                With Model
                End With
            End If
        End Set
    End Property
    Private mStationOffset As Single

    Public Property Tooltip As String
        Get
            Return mTooltip
        End Get
        Set(value As String)
            If [Set](mTooltip, value) Then
                With Model
                End With
            End If
        End Set
    End Property
    Private mTooltip As String

#End Region

#Region "Constructors"
    Public Sub New(aoSpotTest As SpotTest,
                   aTestType As ListItem(Of String),
                   aStatus As ListItem(Of String),
                   aoAlignmentFiles As IEnumerable(Of AlignmentFileVM),
                   aoPasses As IEnumerable(Of ListItem(Of Integer)),
                   aoProject As Project)

        ' Both Model and Key are read-only auto properties, so they can only be assigned here
        ' through their backing fields.
        _Model = aoSpotTest
        Key = aoSpotTest.Key

        Name = aoSpotTest.Name.GetValue()

        ' Takes the first pass item whose value equals the model's pass number. If none matches,
        ' PassNumber stays Nothing, and UpdateModel would then store 0.
        For Each lo_pass In aoPasses
            If lo_pass.Value = aoSpotTest.PassNumber.GetValue() Then
                PassNumber = lo_pass
                Exit For
            End If
        Next

        TestType = aTestType
        Status = aStatus

        Timestamp = aoSpotTest.Timestamp.GetValue()

        Value = aoSpotTest.Value.GetValue()

        ' Without a test type item, or with a key missing from SpotTestTypes, lo_test_type stays
        ' Nothing and SetUnit clears ValueUnit.
        Dim lo_test_type As SpotTestType = Nothing
        If aTestType IsNot Nothing Then
            aoProject.SpotTestTypes.Items.TryGetValue(aTestType.Value, lo_test_type)
        End If
        ' Must run before RefreshStation below, because it stores the StationInterval that formats
        ' the station text.
        Refresh(aoProject.DisplaySRS.PrimarySRS,
                aoProject.SpotTests.SpatialReference,
                CInt(aoProject.StationInterval.GetValue()),
                lo_test_type)

        ' Nested search: file by key, then alignment within that file, then line within that
        ' alignment, each stopping at the first match. An empty or unmatched key leaves that level
        ' at whatever the cascading setters picked. For example, a file with one alignment gets it
        ' selected at 274 even when AlignmentKey is empty.
        If aoSpotTest.AlignmentFileKey.Length > 0 Then
            'Test original Key
            'Retrieve the File VM
            For Each lo_filevm In aoAlignmentFiles
                ' Assigning the file can already auto-select a lone alignment and line. The
                ' explicit loops below then overwrite those with the stored keys.
                If lo_filevm.Value = aoSpotTest.AlignmentFileKey.GetValue() Then
                    SelectedAlignmentFileVM = lo_filevm
                    If aoSpotTest.AlignmentKey.Length > 0 Then
                        'Retrieve the Alignment VM
                        For Each lo_alignmentvm In lo_filevm.Alignments
                            If aoSpotTest.AlignmentKey.GetValue() = lo_alignmentvm.Value Then
                                SelectedAlignmentVM = lo_alignmentvm
                                If aoSpotTest.AlignmentLineKey.Length > 0 Then
                                    'Retrieve the Line VM
                                    For Each lo_linevm In lo_alignmentvm.Lines
                                        If lo_linevm.Value = aoSpotTest.AlignmentLineKey.GetValue() Then
                                            SelectedLineVM = lo_linevm
                                            Exit For
                                        End If
                                    Next
                                End If
                                Exit For
                            End If
                        Next
                    End If
                    Exit For
                End If
            Next
        End If

        ' Same three-level search for the station reference, ending at a station region instead of
        ' a line.
        If aoSpotTest.StationFileKey.Length > 0 Then
            'Test original Key
            'Retrieve the File VM
            For Each lo_filevm In aoAlignmentFiles
                If lo_filevm.Value = aoSpotTest.StationFileKey.GetValue() Then
                    SelectedStationAlignmentFileVM = lo_filevm
                    If aoSpotTest.StationAlignmentKey.Length > 0 Then
                        'Retrieve the Alignment VM
                        For Each lo_alignmentvm In lo_filevm.Alignments
                            If aoSpotTest.StationAlignmentKey.GetValue() = lo_alignmentvm.Value Then
                                SelectedStationAlignmentVM = lo_alignmentvm
                                If aoSpotTest.StationRegionKey.Length > 0 Then
                                    'Retrieve the Region VM
                                    For Each lo_region In lo_alignmentvm.Regions
                                        If lo_region.Value = aoSpotTest.StationRegionKey.GetValue() Then
                                            StationRegion = lo_region
                                            Exit For
                                        End If
                                    Next
                                End If
                                Exit For
                            End If
                        Next
                    End If
                    Exit For
                End If
            Next
        End If

        ' The station is read here in the project location unit, the unit the grid captions show.
        ' RefreshStation keeps that unit, so UpdateModel writes it back in the same unit.
        RefreshStation(aoProject.CurrentUnits.LocationUnit)
        ' The tooltip is built once here, because the change handler is not attached yet.
        UpdateTooltip()

        ' Attached last so that the many assignments above do not each rebuild the tooltip.
        AddHandler PropertyChanged, AddressOf PropertyChangedHandler
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Updates the interval, then the value unit, then Northing and Easting. The station text is
    ''' not reformatted here, so callers that change the interval also need RefreshStation.
    ''' </summary>
    Public Sub Refresh(aoDisplaySRS As SpatialReferenceSystem,
                       aoStoredSRS As SpatialReferenceSystem,
                       aiStationInterval As Integer,
                       aoTestType As SpotTestType)
        ' The interval is kept so UpdateModel parses stations with the same settings used for
        ' display.
        StationInterval = aiStationInterval
        SetUnit(aoTestType)
        RefreshCoordinates(aoDisplaySRS, aoStoredSRS)
    End Sub

    Friend Sub RefreshCoordinates(aoDisplaySRS As SpatialReferenceSystem,
                                  aoStoredSRS As SpatialReferenceSystem)
        ' Converts from the stored SRS to the display SRS. On failure, Northing and Easting keep
        ' their previous values.
        Dim lo_result As ScalarResult = Common.Utils.ConvertLocation(Model.X.GetValue(),
                                                                     Model.Y.GetValue(),
                                                                     aoStoredSRS,
                                                                     aoDisplaySRS)
        If lo_result.Result = eConversionResult.Success Then
            Northing = lo_result.Y
            Easting = lo_result.X
        End If
    End Sub

    ''' <summary>
    ''' Reads station and offset from the model converted into aoDisplayUnit, and remembers that
    ''' unit for UpdateModel.
    ''' </summary>
    Friend Sub RefreshStation(aoDisplayUnit As Units.eUnit)
        DisplayDistanceUnit = aoDisplayUnit
        StationValue = ReportUtils.ToStationString(Model.Station.GetValue(aoDisplayUnit),
                                                   StationInterval)
        StationOffset = Model.StationOffset.GetValue(aoDisplayUnit)
    End Sub

    ''' <summary>
    ''' Reverse of the constructor and the Refresh methods. Each selection writes its key, or
    ''' String.Empty when nothing is selected. Coordinates go from the display SRS back to the
    ''' stored SRS, and the station is written only when its text parses.
    ''' </summary>
    Friend Sub UpdateModel(aoDisplaySRS As SpatialReferenceSystem,
                           aoStoredSRS As SpatialReferenceSystem)
        If SelectedAlignmentFileVM Is Nothing Then
            Model.AlignmentFileKey.SetValue(String.Empty)
        Else
            Model.AlignmentFileKey.SetValue(SelectedAlignmentFileVM.Value)
        End If

        If SelectedAlignmentVM Is Nothing Then
            Model.AlignmentKey.SetValue(String.Empty)
        Else
            Model.AlignmentKey.SetValue(SelectedAlignmentVM.Value)
        End If

        If SelectedLineVM Is Nothing Then
            Model.AlignmentLineKey.SetValue(String.Empty)
        Else
            Model.AlignmentLineKey.SetValue(SelectedLineVM.Value)
        End If
        Model.Name.SetValue(Name)
        ' With no pass selected, the model receives 0.
        If PassNumber Is Nothing Then
            Model.PassNumber.SetValue(0)
        Else
            Model.PassNumber.SetValue(PassNumber.Value)
        End If

        If SelectedStationAlignmentVM Is Nothing Then
            Model.StationAlignmentKey.SetValue(String.Empty)
        Else
            Model.StationAlignmentKey.SetValue(SelectedStationAlignmentVM.Value)
        End If

        If SelectedStationAlignmentFileVM Is Nothing Then
            Model.StationFileKey.SetValue(String.Empty)
        Else
            Model.StationFileKey.SetValue(SelectedStationAlignmentFileVM.Value)
        End If

        If StationRegion Is Nothing Then
            Model.StationRegionKey.SetValue(String.Empty)
        Else
            Model.StationRegionKey.SetValue(StationRegion.Value)
        End If

        Model.StationOffset.SetValue(StationOffset, DisplayDistanceUnit)

        If TestType Is Nothing Then
            Model.TestTypeKey.SetValue(String.Empty)
        Else
            Model.TestTypeKey.SetValue(TestType.Value)
        End If

        Model.StatusKey.SetValue(Status.Value)

        Model.Timestamp.SetValue(Timestamp)

        Model.Value.SetValue(Value)

        ' Easting is passed as X and Northing as Y, mirroring RefreshCoordinates. If the
        ' conversion fails, the model keeps its old X and Y.
        Dim lo_result As ScalarResult = Common.Utils.ConvertLocation(Easting,
                                                                     Northing,
                                                                     aoDisplaySRS,
                                                                     aoStoredSRS)
        If lo_result.Result = eConversionResult.Success Then
            Model.X.SetValue(lo_result.X)
            Model.Y.SetValue(lo_result.Y)
        End If

        ' A NaN result means the text did not parse, and the stored station is then left
        ' unchanged.
        Dim lf_station As Single = ReportUtils.FromStationString(StationValue, StationInterval)
        If Not Single.IsNaN(lf_station) Then
            'If you tell the user the unit and assume the user is able to convert it.
            'Change the unit of the station to the unit of the grid, this should prevent issues.

            Model.Station.SetValue(lf_station, DisplayDistanceUnit)
        End If
    End Sub

    Private Sub PropertyChangedHandler(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Tooltip is excluded so that assigning Tooltip inside UpdateTooltip does not trigger
        ' another rebuild.
        If e.PropertyName <> NameOf(SpotTestVM.Tooltip) Then
            UpdateTooltip()
        End If
    End Sub

    ''' <summary>
    ''' No type gives an empty unit. A custom unit uses its text as is, and otherwise the predefined
    ''' unit's entry in UnitConversion.Units is turned into text.
    ''' </summary>
    Friend Sub SetUnit(aTestType As SpotTestType)
        If aTestType Is Nothing Then
            ValueUnit = ""
            Return
        End If

        If aTestType.UseCustomUnit Then
            ValueUnit = aTestType.CustomUnit
        Else
            ValueUnit = Units.UnitConversion.Units(aTestType.PredefinedUnit).ToString
        End If
    End Sub

    ''' <summary>
    ''' Builds ID, then pass and test type only when set, then value. The last line uses Append, so
    ''' the text has no trailing newline.
    ''' </summary>
    Private Sub UpdateTooltip()
        Dim lo_tooltip As New Text.StringBuilder
        lo_tooltip.AppendLine($"{Languages.Strings.ID}: {Name}")
        If PassNumber IsNot Nothing Then
            lo_tooltip.AppendLine($"{Languages.Strings.Pass}: {PassNumber}")
        End If
        If TestType IsNot Nothing Then
            lo_tooltip.AppendLine($"{Languages.Strings.TestType}: {TestType.Text}")
        End If
        lo_tooltip.Append($"{Languages.Strings.Value}: {Value}")
        Tooltip = lo_tooltip.ToString
    End Sub
#End Region

End Class
