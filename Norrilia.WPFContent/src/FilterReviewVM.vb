' Keeps a filter review's settings and results in step between a FilterReview model, owned by the
' machine project, and a WPF view. UpdateData fills the bindable properties and one
' FilterReviewGroupSettingsVM per model group, converting stations and coordinates into display
' form. Edits flow back through GroupSettingsItemChangedHandler, which parses or converts each
' changed value before writing it to the group model. The Verify command runs the model's review
' and rebuilds the two result lists. The copy and paste commands move tab-separated tables through
' the clipboard, and the paste maps columns by header text rather than by position.
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf
Imports System.Text
Imports System.IO
Imports System.Windows
Imports System.Collections.ObjectModel
Imports Norrilia.Common
Imports LORDATIX.Collections
Imports LORDATIX.UI
Imports LORDATIX.UI.Win
Imports LORDATIX.Properties
Imports LORDATIX.GeoFramework
Imports LORDATIX.Units
Imports Norrilia.Languages
Imports Norrilia.Reports
Imports System.Globalization

''' <summary>
''' View model for one filter review screen. It holds no review logic of its own: it reads and
''' writes the FilterReview model and reshapes values for display and for the clipboard.
''' </summary>
Public NotInheritable Class FilterReviewVM
    Inherits Norrilia.Reports.ContentVM

#Region "Fields"

    ''' <summary>
    ''' The review being edited, taken from the machine project in the constructor; every setter
    ''' that pushes a value goes into this object.
    ''' </summary>
    Private _Model As FilterReview
    ''' <summary>
    ''' Source of the filter library, units, station interval and display spatial reference used for
    ''' every conversion here.
    ''' </summary>
    Private _CurrentProject As Norrilia.Common.Project
    Private _MachineProject As MachineProject
    ''' <summary>
    ''' Fixed six-entry list of exclusion types built in the constructor; the paste and AddViewModel
    ''' look up entries in it by display text or by value.
    ''' </summary>
    Private _ExclusionTypeList As ReadOnlyCollection(Of LORDATIX.UI.Win.ListItem(Of ExclusionTypeValue))
    ''' <summary>
    ''' Kept in step with Workspace.Options.FilterDefaults by LoadFilterDefaults; each entry's Value
    ''' is the key stored in the model.
    ''' </summary>
    Private _FilterDefaultsList As ObservableCollection(Of ListItem(Of String))
    ''' <summary>
    ''' One view model per model group; its ItemPropertyChanged event is wired once in the
    ''' constructor so edits to any member reach the model.
    ''' </summary>
    Private _GroupSettings As ObservableItemCollection(Of FilterReviewGroupSettingsVM)
    ''' <summary>
    ''' Rebuilt by LoadResults after each review, one entry per model result, in the same order as
    ''' BoundaryResults.
    ''' </summary>
    Private _IssuesResults As ObservableCollection(Of FilterReviewIssuesResultVM)
    Private _BoundaryResults As ObservableCollection(Of FilterReviewBoundaryResultVM)

    Private mUseStations As Boolean
    Private mUseCoordinates As Boolean
    ''' <summary>
    ''' Caption fields start empty and are filled by UpdateData with a unit suffix; the settings
    ''' copy uses the coordinate ones as column headers.
    ''' </summary>
    Private mMaxLocationDifferenceCaption As String = String.Empty
    ''' <summary>
    ''' Held as text so the view can show what the user typed even when it does not parse; only
    ''' parsable text reaches the model.
    ''' </summary>
    Private mMaxLocationDifference As String
    Private mSelectedFilterDefaults As ListItem(Of String)

    Private mStartStationCaption As String = String.Empty
    Private mStartNorthingCaption As String = String.Empty
    Private mStartEastingCaption As String = String.Empty
    Private mStopStationCaption As String = String.Empty
    Private mStopNorthingCaption As String = String.Empty
    Private mStopEastingCaption As String = String.Empty
    Private mExclusionStartStationCaption As String = String.Empty
    Private mExclusionStartNorthingCaption As String = String.Empty
    Private mExclusionStartEastingCaption As String = String.Empty
    Private mExclusionStopStationCaption As String = String.Empty
    Private mExclusionStopNorthingCaption As String = String.Empty
    Private mExclusionStopEastingCaption As String = String.Empty
    Private mInclusionStartDifferenceCaption As String = String.Empty
    Private mInclusionStopDifferenceCaption As String = String.Empty
    Private mExclusionStartDifferenceCaption As String = String.Empty
    Private mExclusionStopDifferenceCaption As String = String.Empty

#End Region

#Region "Public Properties"

    Private ReadOnly Property Model() As FilterReview
        Get
            Return _Model
        End Get
    End Property
    Private ReadOnly Property CurrentProject() As Norrilia.Common.Project
        Get
            Return Me._CurrentProject
        End Get
    End Property
    Private ReadOnly Property MachineProject() As MachineProject
        Get
            Return Me._MachineProject
        End Get
    End Property
    Public ReadOnly Property ExclusionTypeList() As ReadOnlyCollection(Of LORDATIX.UI.Win.ListItem(Of ExclusionTypeValue))
        Get
            Return _ExclusionTypeList
        End Get
    End Property
    Public ReadOnly Property FilterDefaultsList() As ObservableCollection(Of ListItem(Of String))
        Get
            Return _FilterDefaultsList
        End Get
    End Property
    Public ReadOnly Property GroupSettings() As ObservableItemCollection(Of FilterReviewGroupSettingsVM)
        Get
            Return _GroupSettings
        End Get
    End Property
    Public ReadOnly Property IssuesResults() As ObservableCollection(Of FilterReviewIssuesResultVM)
        Get
            Return _IssuesResults
        End Get
    End Property
    Public ReadOnly Property BoundaryResults() As ObservableCollection(Of FilterReviewBoundaryResultVM)
        Get
            Return _BoundaryResults
        End Get
    End Property

    Public Property UseStations() As Boolean
        Get
            Return mUseStations
        End Get
        Set(ByVal value As Boolean)
            ' Set returns True only when the value actually changes, so the model is written only
            ' on a real change; loading an equal value from the model does not write it back.
            If MyBase.Set(Of Boolean)(mUseStations, value, "UseStations") Then
                Model.UseStations.SetValue(value)
            End If
        End Set
    End Property
    Public Property UseCoordinates() As Boolean
        Get
            Return mUseCoordinates
        End Get
        Set(ByVal value As Boolean)
            If MyBase.Set(Of Boolean)(mUseCoordinates, value, "UseCoordinates") Then
                Model.UseCoordinates.SetValue(value)
            End If
        End Set
    End Property
    Public Property MaxLocationDifferenceCaption() As String
        Get
            Return mMaxLocationDifferenceCaption
        End Get
        Set(ByVal value As String)
            MyBase.Set(Of String)(mMaxLocationDifferenceCaption, value, "MaxLocationDifferenceCaption")
        End Set
    End Property
    Public Property MaxLocationDifference() As String
        Get
            Return mMaxLocationDifference
        End Get
        Set(ByVal value As String)
            ' Text is stored for the view on every change, but is parsed and pushed only once the
            ' base reports Ready. Single.TryParse uses the current culture, so text that fails to
            ' parse leaves the model's previous value in place.
            If MyBase.Set(Of String)(mMaxLocationDifference, value, "MaxLocationDifference") AndAlso _
                    MyBase.Ready Then
                Dim loValue As Single
                If Single.TryParse(value, loValue) Then Model.MaxLocationDifference.SetValue(loValue)
            End If
        End Set
    End Property
    Public Property SelectedFilterDefaults() As ListItem(Of String)
        Get
            Return mSelectedFilterDefaults
        End Get
        Set(ByVal value As ListItem(Of String))
            If MyBase.Set(Of ListItem(Of String))(mSelectedFilterDefaults, value, "SelectedFilterDefaults") Then
                ' Clearing the selection stores an empty key in the model rather than leaving the
                ' old key behind.
                If value Is Nothing Then
                    Model.FilterDefaultsKey.SetValue("")
                Else
                    Model.FilterDefaultsKey.SetValue(value.Value)
                End If
            End If
        End Set
    End Property
    Public Property StartStationCaption() As String
        Get
            Return mStartStationCaption
        End Get
        Set(ByVal value As String)
            MyBase.Set(Of String)(mStartStationCaption, value, "StartStationCaption")
        End Set
    End Property
    Public Property StartNorthingCaption() As String
        Get
            Return mStartNorthingCaption
        End Get
        Set(ByVal value As String)
            MyBase.Set(Of String)(mStartNorthingCaption, value, "StartNorthingCaption")
        End Set
    End Property
    Public Property StartEastingCaption() As String
        Get
            Return mStartEastingCaption
        End Get
        Set(ByVal value As String)
            MyBase.Set(Of String)(mStartEastingCaption, value, "StartEastingCaption")
        End Set
    End Property
    Public Property StopStationCaption() As String
        Get
            Return mStopStationCaption
        End Get
        Set(ByVal value As String)
            MyBase.Set(Of String)(mStopStationCaption, value, "StopStationCaption")
        End Set
    End Property
    Public Property StopNorthingCaption() As String
        Get
            Return mStopNorthingCaption
        End Get
        Set(ByVal value As String)
            MyBase.Set(Of String)(mStopNorthingCaption, value, "StopNorthingCaption")
        End Set
    End Property
    Public Property StopEastingCaption() As String
        Get
            Return mStopEastingCaption
        End Get
        Set(ByVal value As String)
            MyBase.Set(Of String)(mStopEastingCaption, value, "StopEastingCaption")
        End Set
    End Property
    Public Property ExclusionStartStationCaption() As String
        Get
            Return mExclusionStartStationCaption
        End Get
        Set(ByVal value As String)
            MyBase.Set(Of String)(mExclusionStartStationCaption, value, "ExclusionStartStationCaption")
        End Set
    End Property
    Public Property ExclusionStartNorthingCaption() As String
        Get
            Return mExclusionStartNorthingCaption
        End Get
        Set(ByVal value As String)
            MyBase.Set(Of String)(mExclusionStartNorthingCaption, value, "ExclusionStartNorthingCaption")
        End Set
    End Property
    Public Property ExclusionStartEastingCaption() As String
        Get
            Return mExclusionStartEastingCaption
        End Get
        Set(ByVal value As String)
            MyBase.Set(Of String)(mExclusionStartEastingCaption, value, "ExclusionStartEastingCaption")
        End Set
    End Property
    Public Property ExclusionStopStationCaption() As String
        Get
            Return mExclusionStopStationCaption
        End Get
        Set(ByVal value As String)
            MyBase.Set(Of String)(mExclusionStopStationCaption, value, "ExclusionStopStationCaption")
        End Set
    End Property
    Public Property ExclusionStopNorthingCaption() As String
        Get
            Return mExclusionStopNorthingCaption
        End Get
        Set(ByVal value As String)
            MyBase.Set(Of String)(mExclusionStopNorthingCaption, value, "ExclusionStopNorthingCaption")
        End Set
    End Property
    Public Property ExclusionStopEastingCaption() As String
        Get
            Return mExclusionStopEastingCaption
        End Get
        Set(ByVal value As String)
            MyBase.Set(Of String)(mExclusionStopEastingCaption, value, "ExclusionStopEastingCaption")
        End Set
    End Property
    Public Property InclusionStartDifferenceCaption() As String
        Get
            Return mInclusionStartDifferenceCaption
        End Get
        Set(ByVal value As String)
            MyBase.Set(Of String)(mInclusionStartDifferenceCaption, value, "InclusionStartDifferenceCaption")
        End Set
    End Property
    Public Property InclusionStopDifferenceCaption() As String
        Get
            Return mInclusionStopDifferenceCaption
        End Get
        Set(ByVal value As String)
            MyBase.Set(Of String)(mInclusionStopDifferenceCaption, value, "InclusionStopDifferenceCaption")
        End Set
    End Property
    Public Property ExclusionStartDifferenceCaption() As String
        Get
            Return mExclusionStartDifferenceCaption
        End Get
        Set(ByVal value As String)
            MyBase.Set(Of String)(mExclusionStartDifferenceCaption, value, "ExclusionStartDifferenceCaption")
        End Set
    End Property
    Public Property ExclusionStopDifferenceCaption() As String
        Get
            Return mExclusionStopDifferenceCaption
        End Get
        Set(ByVal value As String)
            MyBase.Set(Of String)(mExclusionStopDifferenceCaption, value, "ExclusionStopDifferenceCaption")
        End Set
    End Property

#End Region

#Region "Commands"

    Private _Verify As New RelayCommand(AddressOf VerifyExecute, AddressOf VerifyCanExecute)
    Public ReadOnly Property Verify() As RelayCommand
        Get
            Return _Verify
        End Get
    End Property
    ''' <summary>
    ''' The command is enabled only when at least one group in the project's filter library has a
    ''' FolderID equal to this fixed identifier string; with no such group, Verify stays disabled.
    ''' </summary>
    Private Function VerifyCanExecute() As Boolean
        Return CurrentProject.FilterLibrary.Groups.Any(Function(item) item.FolderID.GetValue() =
                                                                      "3363BC5ED724437287C205E58D10A277")
    End Function
    Private Sub VerifyExecute()
        ' The review reads the whole filter library plus the machine project; LoadResults must
        ' follow, because the result lists are only copies and do not track the model.
        Model.Review(CurrentProject.FilterLibrary, MachineProject)
        LoadResults()
    End Sub

    Private _CopyBoundarySettings As New RelayCommand(Of Boolean)(AddressOf CopyBoundarySettingsExecute)
    Public ReadOnly Property CopyBoundarySettings() As RelayCommand(Of Boolean)
        Get
            Return _CopyBoundarySettings
        End Get
    End Property
    ''' <summary>
    ''' Builds a tab-separated table of the group settings and puts it on the clipboard. UseStations
    ''' wins over UseCoordinates, so the row layout is one of three: name, type and comments (3
    ''' cells); plus four stations (7 cells); or plus eight northing and easting values (11 cells).
    ''' The header row has the same layout, so PasteSettingsExecute can read this output back.
    ''' </summary>
    Public Sub CopyBoundarySettingsExecute(ByVal abIncludeHeaders As Boolean)
        Dim loSource As New StringBuilder
        If abIncludeHeaders Then
            Dim loHeaders As New List(Of String)
            loHeaders.Add(Strings.FilterCombination)
            ' Station headers use the bare resource strings, while coordinate headers use the
            ' captions carrying a unit suffix. The paste matches both because it compares headers
            ' with StartsWith.
            If UseStations Then
                loHeaders.Add(Strings.StartStation)
                loHeaders.Add(Strings.StopStation)
                loHeaders.Add(Strings.ExclusionStartStation)
                loHeaders.Add(Strings.ExclusionStopStation)
            ElseIf UseCoordinates Then
                loHeaders.Add(StartNorthingCaption)
                loHeaders.Add(StartEastingCaption)
                loHeaders.Add(StopNorthingCaption)
                loHeaders.Add(StopEastingCaption)
                loHeaders.Add(ExclusionStartNorthingCaption)
                loHeaders.Add(ExclusionStartEastingCaption)
                loHeaders.Add(ExclusionStopNorthingCaption)
                loHeaders.Add(ExclusionStopEastingCaption)
            End If
            loHeaders.Add(Strings.ExclusionType)
            loHeaders.Add(Strings.Comments)
            ' The header row gets no line break of its own; the break is added below only when
            ' rows follow, so a headers-only copy holds a single line with no trailing newline.
            loSource.Append(String.Join(Microsoft.VisualBasic.vbTab, loHeaders.ToArray()))
        End If
        ' With no groups the clipboard gets only the header row, or an empty string when headers
        ' are off.
        If GroupSettings.Count > 0 Then
            If abIncludeHeaders Then loSource.AppendLine()
            ' Station values are copied as the display strings held by the view model. Coordinates
            ' are appended as doubles, so StringBuilder formats them in the current culture, the
            ' same culture the paste parses with.
            For Each loItem In GroupSettings
                loSource.Append(loItem.GroupName)
                If UseStations Then
                    loSource.Append(Microsoft.VisualBasic.vbTab)
                    loSource.Append(loItem.InclusionStartStation)
                    loSource.Append(Microsoft.VisualBasic.vbTab)
                    loSource.Append(loItem.InclusionStopStation)
                    loSource.Append(Microsoft.VisualBasic.vbTab)
                    loSource.Append(loItem.ExclusionStartStation)
                    loSource.Append(Microsoft.VisualBasic.vbTab)
                    loSource.Append(loItem.ExclusionStopStation)
                ElseIf UseCoordinates Then
                    loSource.Append(Microsoft.VisualBasic.vbTab)
                    loSource.Append(loItem.InclusionStartNorthing)
                    loSource.Append(Microsoft.VisualBasic.vbTab)
                    loSource.Append(loItem.InclusionStartEasting)
                    loSource.Append(Microsoft.VisualBasic.vbTab)
                    loSource.Append(loItem.InclusionStopNorthing)
                    loSource.Append(Microsoft.VisualBasic.vbTab)
                    loSource.Append(loItem.InclusionStopEasting)
                    loSource.Append(Microsoft.VisualBasic.vbTab)
                    loSource.Append(loItem.ExclusionStartNorthing)
                    loSource.Append(Microsoft.VisualBasic.vbTab)
                    loSource.Append(loItem.ExclusionStartEasting)
                    loSource.Append(Microsoft.VisualBasic.vbTab)
                    loSource.Append(loItem.ExclusionStopNorthing)
                    loSource.Append(Microsoft.VisualBasic.vbTab)
                    loSource.Append(loItem.ExclusionStopEasting)
                End If
                loSource.Append(Microsoft.VisualBasic.vbTab)
                ' The display text of the exclusion type is written, not its enum value; the paste
                ' looks the type up again by this exact text.
                loSource.Append(loItem.ExclusionType.Text)
                loSource.Append(Microsoft.VisualBasic.vbTab)
                loSource.Append(loItem.Comments)
                loSource.AppendLine()
            Next
        End If
        ' Clipboard.SetText replaces whatever the clipboard held. It is called even when the text
        ' is empty, which the WPF Clipboard rejects with an exception.
        Clipboard.SetText(loSource.ToString)
    End Sub
    ''' <summary>
    ''' Keys for the header-to-column map built during a paste. The member order has no meaning:
    ''' actual column positions come only from the header row, so the clipboard columns may appear
    ''' in any order.
    ''' </summary>
    Private Enum SettingsClipboardColumn
        GroupName
        Comments
        InclusionStartStation
        InclusionStartNorthing
        InclusionStartEasting
        InclusionStopStation
        InclusionStopNorthing
        InclusionStopEasting
        ExclusionStartStation
        ExclusionStartNorthing
        ExclusionStartEasting
        ExclusionStopStation
        ExclusionStopNorthing
        ExclusionStopEasting
        ExclusionType
    End Enum

    Private _PasteSettings As New RelayCommand(Of Boolean)(AddressOf PasteSettingsExecute)
    Public ReadOnly Property PasteSettings() As RelayCommand(Of Boolean)
        Get
            Return _PasteSettings
        End Get
    End Property
    ''' <summary>
    ''' Reads a tab-separated table from the clipboard whose first line is headers, then creates or
    ''' updates one group per row whose name cell is not blank. When abReplace is True, all existing
    ''' groups are dropped first. Columns without a recognised header are ignored, and a row's
    ''' missing or unparsable cells leave the group's current values alone.
    ''' </summary>
    Public Sub PasteSettingsExecute(ByVal abReplace As Boolean)
        Dim loStationInterval As Integer = CInt(CurrentProject.StationInterval.GetValue)
        Dim lsLine As String
        Dim loReader As StringReader = Nothing
        Dim loGroup As FilterReviewGroup
        Dim loViewModel As FilterReviewGroupSettingsVM = Nothing
        Try
            ' Arrays for reading and splitting source data:
            Dim laLineValue(19) As String
            ' The splitter fills the 20-slot laLineValue array in place and returns the count of
            ' cells it found, so every read below indexes that shared array from the most recent
            ' Split call.
            Dim loLineSplitter As New LORDATIX.StringSplitter(laLineValue, ControlChars.Tab)

            ' Get the clipboard text and a reader to read it.
            loReader = New StringReader(Clipboard.GetText)

            ' Check the first line for the column headers, and map the columns to properties.
            lsLine = loReader.ReadLine()
            ' The first line is always treated as headers; a table copied without headers loses
            ' its first row here and maps no columns.
            Dim loColumnCount = loLineSplitter.Split(lsLine)
            ' Each key can be added once; a second header matching the same key makes Add throw,
            ' which the empty Catch turns into an end of the whole paste.
            Dim loMap As New Dictionary(Of SettingsClipboardColumn, Integer)(20)
            ' Replacement clears both the model and the view collection before any row is read, so
            ' the clear stands even if the paste then stops early or adds nothing.
            If abReplace Then
                Model.Groups.Clear()
                GroupSettings.Clear()
            End If
            Dim lnIndex As Integer
            ' Create a map of column name to property
            For lnIndex = 0 To loColumnCount - 1
                ' Only Comments and the group-name header must match exactly, ignoring case. The
                ' rest only need to begin with the base resource string, so a header such as
                ' Strings.StartNorthing followed by a unit suffix still maps. Branches are tried
                ' in order, and a header that starts with more than one of these strings maps to
                ' the earliest.
                Dim lsHeader = laLineValue(lnIndex).Trim
                If Not String.IsNullOrWhiteSpace(lsHeader) Then
                    If lsHeader.Equals(Strings.Comments, StringComparison.OrdinalIgnoreCase) Then
                        loMap.Add(SettingsClipboardColumn.Comments, lnIndex)
                    ElseIf lsHeader.Equals(Strings.FilterCombination, StringComparison.OrdinalIgnoreCase) Then
                        loMap.Add(SettingsClipboardColumn.GroupName, lnIndex)
                    ElseIf lsHeader.StartsWith(Strings.StartStation, StringComparison.OrdinalIgnoreCase) Then
                        loMap.Add(SettingsClipboardColumn.InclusionStartStation, lnIndex)
                    ElseIf lsHeader.StartsWith(Strings.StartNorthing, StringComparison.OrdinalIgnoreCase) Then
                        loMap.Add(SettingsClipboardColumn.InclusionStartNorthing, lnIndex)
                    ElseIf lsHeader.StartsWith(Strings.StartEasting, StringComparison.OrdinalIgnoreCase) Then
                        loMap.Add(SettingsClipboardColumn.InclusionStartEasting, lnIndex)
                    ElseIf lsHeader.StartsWith(Strings.StopStation, StringComparison.OrdinalIgnoreCase) Then
                        loMap.Add(SettingsClipboardColumn.InclusionStopStation, lnIndex)
                    ElseIf lsHeader.StartsWith(Strings.StopNorthing, StringComparison.OrdinalIgnoreCase) Then
                        loMap.Add(SettingsClipboardColumn.InclusionStopNorthing, lnIndex)
                    ElseIf lsHeader.StartsWith(Strings.StopEasting, StringComparison.OrdinalIgnoreCase) Then
                        loMap.Add(SettingsClipboardColumn.InclusionStopEasting, lnIndex)
                    ElseIf lsHeader.StartsWith(Strings.ExclusionStartStation, StringComparison.OrdinalIgnoreCase) Then
                        loMap.Add(SettingsClipboardColumn.ExclusionStartStation, lnIndex)
                    ElseIf lsHeader.StartsWith(Strings.ExclusionStartNorthing, StringComparison.OrdinalIgnoreCase) Then
                        loMap.Add(SettingsClipboardColumn.ExclusionStartNorthing, lnIndex)
                    ElseIf lsHeader.StartsWith(Strings.ExclusionStartEasting, StringComparison.OrdinalIgnoreCase) Then
                        loMap.Add(SettingsClipboardColumn.ExclusionStartEasting, lnIndex)
                    ElseIf lsHeader.StartsWith(Strings.ExclusionStopStation, StringComparison.OrdinalIgnoreCase) Then
                        loMap.Add(SettingsClipboardColumn.ExclusionStopStation, lnIndex)
                    ElseIf lsHeader.StartsWith(Strings.ExclusionStopNorthing, StringComparison.OrdinalIgnoreCase) Then
                        loMap.Add(SettingsClipboardColumn.ExclusionStopNorthing, lnIndex)
                    ElseIf lsHeader.StartsWith(Strings.ExclusionStopEasting, StringComparison.OrdinalIgnoreCase) Then
                        loMap.Add(SettingsClipboardColumn.ExclusionStopEasting, lnIndex)
                    ElseIf lsHeader.StartsWith(Strings.ExclusionType, StringComparison.OrdinalIgnoreCase) Then
                        loMap.Add(SettingsClipboardColumn.ExclusionType, lnIndex)
                    End If
                End If
            Next

            Dim lnColumn As Integer
            Dim lsGroupName As String
            Dim lnNumberValue As Double
            lsLine = loReader.ReadLine
            While lsLine IsNot Nothing
                ' Split the line:
                Dim lnCount As Integer = loLineSplitter.Split(lsLine)
                ' An Integer in a VB If is True for any non-zero value, so only a line that splits
                ' into zero cells is skipped.
                If lnCount Then
                    ' See if the item already exists.  We do that by looking for a "Group Name" property:
                    If loMap.TryGetValue(SettingsClipboardColumn.GroupName, lnColumn) Then
                        lsGroupName = laLineValue(lnColumn)
                    Else
                        lsGroupName = String.Empty
                    End If
                    If Not String.IsNullOrWhiteSpace(lsGroupName) Then
                        ' Only deal with names:
                        loViewModel = GroupSettings.SingleOrDefault(Function(item) item.GroupName = lsGroupName)
                        If loViewModel Is Nothing Then
                            ' New groups are built with the project's current units. The view
                            ' model gets a direct handler because it is not yet in GroupSettings,
                            ' so the collection-level handler would not see the sets below, and
                            ' each value must still reach the new model.
                            loGroup = New FilterReviewGroup(CurrentProject.CurrentUnits)
                            loViewModel = New FilterReviewGroupSettingsVM(loGroup)
                            AddHandler loViewModel.PropertyChanged, AddressOf GroupSettingsItemChangedHandler
                            loViewModel.GroupName = lsGroupName
                        Else
                            ' For an existing group, loGroup stays Nothing so it is not added a
                            ' second time. Its view model is already in GroupSettings, so the sets
                            ' below reach its model through ItemPropertyChanged.
                            loGroup = Nothing
                        End If

                        ' Set anything we don't already set from the view model constructor:
                        If loMap.TryGetValue(SettingsClipboardColumn.Comments, lnColumn) Then
                            loViewModel.Comments = laLineValue(lnColumn)
                        End If

                        ' Read the values:
                        If loMap.TryGetValue(SettingsClipboardColumn.InclusionStartStation, lnColumn) Then
                            ' Station cells are kept as text here; the handler parses them with
                            ' FromStationString and drops text that yields NaN.
                            loViewModel.InclusionStartStation = laLineValue(lnColumn)
                        End If
                        If loMap.TryGetValue(SettingsClipboardColumn.InclusionStartNorthing, lnColumn) Then
                            ' Coordinates parse with the current culture and allow thousands
                            ' separators; under en-US, "1,234.5" gives 1234.5. Text that fails to
                            ' parse leaves the previous value, which for a new group is whatever
                            ' its constructor set.
                            If Double.TryParse(laLineValue(lnColumn), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, lnNumberValue) Then
                                ' The handler converts northing and easting as a pair, so after
                                ' setting only the northing it converts using the easting the view
                                ' model holds at that moment; the easting set next triggers a
                                ' second conversion with both new values.
                                loViewModel.InclusionStartNorthing = lnNumberValue
                            End If
                        End If
                        If loMap.TryGetValue(SettingsClipboardColumn.InclusionStartEasting, lnColumn) Then
                            If Double.TryParse(laLineValue(lnColumn), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, lnNumberValue) Then
                                loViewModel.InclusionStartEasting = lnNumberValue
                            End If
                        End If
                        If loMap.TryGetValue(SettingsClipboardColumn.InclusionStopStation, lnColumn) Then
                            loViewModel.InclusionStopStation = laLineValue(lnColumn)
                        End If
                        If loMap.TryGetValue(SettingsClipboardColumn.InclusionStopNorthing, lnColumn) Then
                            If Double.TryParse(laLineValue(lnColumn), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, lnNumberValue) Then
                                loViewModel.InclusionStopNorthing = lnNumberValue
                            End If
                        End If
                        If loMap.TryGetValue(SettingsClipboardColumn.InclusionStopEasting, lnColumn) Then
                            If Double.TryParse(laLineValue(lnColumn), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, lnNumberValue) Then
                                loViewModel.InclusionStopEasting = lnNumberValue
                            End If
                        End If
                        If loMap.TryGetValue(SettingsClipboardColumn.ExclusionStartStation, lnColumn) Then
                            loViewModel.ExclusionStartStation = laLineValue(lnColumn)
                        End If
                        If loMap.TryGetValue(SettingsClipboardColumn.ExclusionStartNorthing, lnColumn) Then
                            If Double.TryParse(laLineValue(lnColumn), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, lnNumberValue) Then
                                loViewModel.ExclusionStartNorthing = lnNumberValue
                            End If
                        End If
                        If loMap.TryGetValue(SettingsClipboardColumn.ExclusionStartEasting, lnColumn) Then
                            If Double.TryParse(laLineValue(lnColumn), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, lnNumberValue) Then
                                loViewModel.ExclusionStartEasting = lnNumberValue
                            End If
                        End If
                        If loMap.TryGetValue(SettingsClipboardColumn.ExclusionStopStation, lnColumn) Then
                            loViewModel.ExclusionStopStation = laLineValue(lnColumn)
                        End If
                        If loMap.TryGetValue(SettingsClipboardColumn.ExclusionStopNorthing, lnColumn) Then
                            If Double.TryParse(laLineValue(lnColumn), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, lnNumberValue) Then
                                loViewModel.ExclusionStopNorthing = lnNumberValue
                            End If
                        End If
                        If loMap.TryGetValue(SettingsClipboardColumn.ExclusionStopEasting, lnColumn) Then
                            If Double.TryParse(laLineValue(lnColumn), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, lnNumberValue) Then
                                loViewModel.ExclusionStopEasting = lnNumberValue
                            End If
                        End If
                        If loMap.TryGetValue(SettingsClipboardColumn.ExclusionType, lnColumn) Then
                            Dim lsExclusionTypeText = laLineValue(lnColumn)
                            ' Matching uses the exact, case-sensitive display text. Unknown text,
                            ' including an empty cell, falls back to the Undefined entry instead
                            ' of leaving the type unset.
                            Dim loListItem = ExclusionTypeList.SingleOrDefault(Function(item) item.Text = lsExclusionTypeText)
                            If loListItem Is Nothing Then loListItem = ExclusionTypeList.SingleOrDefault(Function(item) item.Value = ExclusionTypeValue.Undefined)
                            loViewModel.ExclusionType = loListItem
                        End If

                        If loGroup IsNot Nothing Then
                            ' The model dictionary is keyed by the group's own Key, and the view
                            ' model joins GroupSettings only after all its values are set.
                            Model.Groups.Add(loGroup.Key, loGroup)
                            GroupSettings.Add(loViewModel)
                        End If
                    End If
                End If
                lsLine = loReader.ReadLine()
            End While
        Catch
        Finally
            ' Only the view model touched last has its direct handler detached here; any view
            ' model created earlier in the same paste keeps its handler.
            If loViewModel IsNot Nothing Then
                RemoveHandler loViewModel.PropertyChanged, AddressOf GroupSettingsItemChangedHandler
            End If
            ' Disposal happens in Finally, so the reader is released whether the paste finishes or
            ' stops on an exception.
            If loReader IsNot Nothing Then loReader.Dispose()
        End Try
    End Sub

    Private _CopyBoundaryResults As New RelayCommand(Of Boolean)(AddressOf CopyBoundaryResultsExecute)
    Public ReadOnly Property CopyBoundaryResults() As RelayCommand(Of Boolean)
        Get
            Return _CopyBoundaryResults
        End Get
    End Property
    ''' <summary>
    ''' Copies the boundary results as tab-separated text, one row per result in display order, with
    ''' the same header-row and empty-list rules as the settings copy.
    ''' </summary>
    Private Sub CopyBoundaryResultsExecute(ByVal abIncludeHeaders As Boolean)
        Dim loSource As New StringBuilder
        If abIncludeHeaders Then
            Dim loHeaders As New List(Of String)
            loHeaders.Add(Strings.FilterCombination)
            loHeaders.Add(InclusionStartDifferenceCaption)
            loHeaders.Add(InclusionStopDifferenceCaption)
            loHeaders.Add(ExclusionStartDifferenceCaption)
            loHeaders.Add(ExclusionStopDifferenceCaption)
            loHeaders.Add(Strings.ExclusionType)
            loHeaders.Add(Strings.Comments)
            loSource.Append(String.Join(Microsoft.VisualBasic.vbTab, loHeaders.ToArray()))
        End If
        If BoundaryResults.Count > 0 Then
            If abIncludeHeaders Then loSource.AppendLine()
            For Each loItem In BoundaryResults
                loSource.Append(loItem.GroupName)
                loSource.Append(ControlChars.Tab)
                loSource.Append(loItem.InclusionStartDifferenceDistance)
                loSource.Append(ControlChars.Tab)
                loSource.Append(loItem.InclusionStopDifferenceDistance)
                loSource.Append(ControlChars.Tab)
                loSource.Append(loItem.ExclusionStartDifferenceDistance)
                loSource.Append(ControlChars.Tab)
                loSource.Append(loItem.ExclusionStopDifferenceDistance)
                loSource.Append(ControlChars.Tab)
                ' The header names an exclusion type column, but no value is written for it; the
                ' doubled tab leaves that cell empty so Comments stays in the last column.
                loSource.Append(ControlChars.Tab)
                loSource.Append(loItem.Comments)
                loSource.AppendLine()
            Next
        End If
        Clipboard.SetText(loSource.ToString)
    End Sub

    Private _CopyIssuesResults As New RelayCommand(Of Boolean)(AddressOf CopyIssuesResultsExecute)
    Public ReadOnly Property CopyIssuesResults() As RelayCommand(Of Boolean)
        Get
            Return _CopyIssuesResults
        End Get
    End Property
    ''' <summary>
    ''' Copies the issues results as a three-column table; two of the headers are fixed English text
    ''' rather than resource strings.
    ''' </summary>
    Private Sub CopyIssuesResultsExecute(ByVal abIncludeHeaders As Boolean)
        Dim loSource As New StringBuilder
        If abIncludeHeaders Then
            Dim loHeaders As New List(Of String)
            loHeaders.Add(Strings.FilterCombination)
            loHeaders.Add("Review items")
            loHeaders.Add("Comments")
            loSource.Append(String.Join(Microsoft.VisualBasic.vbTab, loHeaders.ToArray()))
        End If
        If IssuesResults.Count > 0 Then
            If abIncludeHeaders Then loSource.AppendLine()
            For Each loItem In IssuesResults
                loSource.Append(loItem.GroupName)
                loSource.Append(ControlChars.Tab)
                ' The issues text is wrapped in double quotes, so a spreadsheet that honours
                ' quoted fields keeps it in one cell even if it contains tabs or line breaks.
                ' Quotes already inside the text are not doubled.
                loSource.Append(String.Format("""{0}""", loItem.Issues))
                loSource.Append(ControlChars.Tab)
                loSource.Append(loItem.Comments)
                loSource.AppendLine()
            Next
        End If
        Clipboard.SetText(loSource.ToString)
    End Sub

#End Region

    ''' <summary>
    ''' The model is always the machine project's FilterReview, so this view model edits that object
    ''' directly rather than a copy. No data is loaded here; UpdateData must be called to fill the
    ''' properties and group settings.
    ''' </summary>
    Public Sub New(ByVal aoProject As Norrilia.Common.Project, ByVal aoMachine As Norrilia.Common.MachineProject)
        _CurrentProject = aoProject
        _Model = aoMachine.FilterReview
        _MachineProject = aoMachine
        _FilterDefaultsList = New ObservableCollection(Of ListItem(Of String))
        _GroupSettings = New ObservableItemCollection(Of FilterReviewGroupSettingsVM)
        Dim loExclusionTypeList As New List(Of LORDATIX.UI.Win.ListItem(Of ExclusionTypeValue))(6)
        loExclusionTypeList.Add(New LORDATIX.UI.Win.ListItem(Of ExclusionTypeValue)(Strings.FilterReviewExclusionTypeUndefined, ExclusionTypeValue.Undefined))
        loExclusionTypeList.Add(New LORDATIX.UI.Win.ListItem(Of ExclusionTypeValue)(Strings.FilterReviewExclusionTypePermanent, ExclusionTypeValue.Permanent))
        loExclusionTypeList.Add(New LORDATIX.UI.Win.ListItem(Of ExclusionTypeValue)(Strings.FilterReviewExclusionTypeSystemFailure, ExclusionTypeValue.SystemFailure))
        loExclusionTypeList.Add(New LORDATIX.UI.Win.ListItem(Of ExclusionTypeValue)(Strings.FilterReviewExclusionTypeTaper, ExclusionTypeValue.Taper))
        loExclusionTypeList.Add(New LORDATIX.UI.Win.ListItem(Of ExclusionTypeValue)(Strings.FilterReviewExclusionTypeTemporary, ExclusionTypeValue.Temporary))
        loExclusionTypeList.Add(New LORDATIX.UI.Win.ListItem(Of ExclusionTypeValue)(Strings.FilterReviewExclusionTypeWaived, ExclusionTypeValue.Waived))
        ' Wrapping the list in a ReadOnlyCollection keeps the six exclusion types fixed, so
        ' lookups by text or value always search the same set.
        _ExclusionTypeList = New System.Collections.ObjectModel.ReadOnlyCollection(Of LORDATIX.UI.Win.ListItem(Of ExclusionTypeValue))(loExclusionTypeList)
        _IssuesResults = New ObservableCollection(Of FilterReviewIssuesResultVM)
        _BoundaryResults = New ObservableCollection(Of FilterReviewBoundaryResultVM)
        ' Wired once for the whole collection, so any view model added to GroupSettings later, by
        ' UpdateData or the paste, feeds its edits back through the same handler.
        AddHandler GroupSettings.ItemPropertyChanged, AddressOf GroupSettingsItemChangedHandler
    End Sub

    ''' <summary>
    ''' Maps one changed view model property onto its FilterReviewGroup model. Comments, name and
    ''' exclusion type are copied as they are. Station text is parsed with the project's station
    ''' interval, and coordinate pairs are converted from the display spatial reference into the
    ''' model's. Input that fails to parse or convert leaves the model's previous value in place.
    ''' </summary>
    Private Sub GroupSettingsItemChangedHandler(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Dim loViewModel As FilterReviewGroupSettingsVM = DirectCast(sender, FilterReviewGroupSettingsVM)
        Dim loModel As FilterReviewGroup = loViewModel.Model
        Dim lnValue As Single
        Select Case e.PropertyName

            Case NameOf(FilterReviewGroupSettingsVM.Comments)
                loModel.Comments.SetValue(loViewModel.Comments)

            ' Either half of a point triggers conversion of the whole pair, because converting
            ' between spatial references needs both values together; X goes to easting and Y to
            ' northing.
            Case NameOf(FilterReviewGroupSettingsVM.ExclusionStartEasting), NameOf(FilterReviewGroupSettingsVM.ExclusionStartNorthing)
                Dim loPrimaryValue = Utils.ConvertLocation(loViewModel.ExclusionStartEasting, loViewModel.ExclusionStartNorthing, CurrentProject.DisplaySRS.PrimarySRS, Model.SpatialReference)
                If loPrimaryValue.Result = eConversionResult.Successful Then
                    loModel.ExclusionStartEasting.SetValue(loPrimaryValue.X)
                    loModel.ExclusionStartNorthing.SetValue(loPrimaryValue.Y)
                End If

            Case NameOf(FilterReviewGroupSettingsVM.ExclusionStartStation)
                ' FromStationString returns NaN for text it cannot read, so a half-typed station
                ' never overwrites the stored one. A valid value is stored tagged with the
                ' project's location unit.
                lnValue = ReportUtils.FromStationString(loViewModel.ExclusionStartStation, CInt(CurrentProject.StationInterval.GetValue))
                If Not Single.IsNaN(lnValue) Then
                    loModel.ExclusionStartStation.SetValue(lnValue, CurrentProject.CurrentUnits.LocationUnit)
                End If

            Case NameOf(FilterReviewGroupSettingsVM.ExclusionStopEasting), NameOf(FilterReviewGroupSettingsVM.ExclusionStopNorthing)
                Dim loPrimaryValue = Utils.ConvertLocation(loViewModel.ExclusionStopEasting, loViewModel.ExclusionStopNorthing, CurrentProject.DisplaySRS.PrimarySRS, Model.SpatialReference)
                If loPrimaryValue.Result = eConversionResult.Successful Then
                    loModel.ExclusionStopEasting.SetValue(loPrimaryValue.X)
                    loModel.ExclusionStopNorthing.SetValue(loPrimaryValue.Y)
                End If

            Case NameOf(FilterReviewGroupSettingsVM.ExclusionStopStation)
                lnValue = ReportUtils.FromStationString(loViewModel.ExclusionStopStation, CInt(CurrentProject.StationInterval.GetValue))
                If Not Single.IsNaN(lnValue) Then
                    loModel.ExclusionStopStation.SetValue(lnValue, CurrentProject.CurrentUnits.LocationUnit)
                End If

            Case NameOf(FilterReviewGroupSettingsVM.ExclusionType)
                ' This reads the Value of the selected list item, so the view model's exclusion
                ' type must be set before this property change is raised.
                loModel.ExclusionType.SetValue(loViewModel.ExclusionType.Value)

            Case NameOf(FilterReviewGroupSettingsVM.GroupName)
                loModel.GroupName.SetValue(loViewModel.GroupName)

            Case NameOf(FilterReviewGroupSettingsVM.InclusionStartEasting), NameOf(FilterReviewGroupSettingsVM.InclusionStartNorthing)
                Dim loPrimaryValue = Utils.ConvertLocation(loViewModel.InclusionStartEasting, loViewModel.InclusionStartNorthing, CurrentProject.DisplaySRS.PrimarySRS, Model.SpatialReference)
                If loPrimaryValue.Result = eConversionResult.Successful Then
                    loModel.InclusionStartEasting.SetValue(loPrimaryValue.X)
                    loModel.InclusionStartNorthing.SetValue(loPrimaryValue.Y)
                End If

            Case NameOf(FilterReviewGroupSettingsVM.InclusionStartStation)
                lnValue = ReportUtils.FromStationString(loViewModel.InclusionStartStation, CInt(CurrentProject.StationInterval.GetValue))
                If Not Single.IsNaN(lnValue) Then
                    loModel.InclusionStartStation.SetValue(lnValue, CurrentProject.CurrentUnits.LocationUnit)
                End If

            Case NameOf(FilterReviewGroupSettingsVM.InclusionStopEasting), NameOf(FilterReviewGroupSettingsVM.InclusionStopNorthing)
                Dim loPrimaryValue = Utils.ConvertLocation(loViewModel.InclusionStopEasting, loViewModel.InclusionStopNorthing, CurrentProject.DisplaySRS.PrimarySRS, Model.SpatialReference)
                If loPrimaryValue.Result = eConversionResult.Successful Then
                    loModel.InclusionStopEasting.SetValue(loPrimaryValue.X)
                    loModel.InclusionStopNorthing.SetValue(loPrimaryValue.Y)
                End If

            Case NameOf(FilterReviewGroupSettingsVM.InclusionStopStation)
                lnValue = ReportUtils.FromStationString(loViewModel.InclusionStopStation, CInt(CurrentProject.StationInterval.GetValue))
                If Not Single.IsNaN(lnValue) Then
                    loModel.InclusionStopStation.SetValue(lnValue, CurrentProject.CurrentUnits.LocationUnit)
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Brings FilterDefaultsList into line with the workspace's filter defaults: entries whose key
    ''' no longer exists are removed, and keys with no entry are added using the model's name as
    ''' text. Entries that already exist keep their text even if the name has since changed.
    ''' </summary>
    Private Sub LoadFilterDefaults()
        Dim loItem As ListItem(Of String)
        ' Items are removed during this walk, so it goes through CollectionReverseEnumerator
        ' rather than the list's own enumerator, which throws once an ObservableCollection is
        ' changed during enumeration.
        For Each loItem In (New CollectionReverseEnumerator(Of ListItem(Of String))(FilterDefaultsList))
            If Not Workspace.Options.FilterDefaults.ContainsKey(loItem.Value) Then
                FilterDefaultsList.Remove(loItem)
            End If
        Next
        For Each loModel In Workspace.Options.FilterDefaults.Values
            loItem = FilterDefaultsList.SingleOrDefault(Function(item) item.Value = loModel.Key)
            If loItem Is Nothing Then
                FilterDefaultsList.Add(New LORDATIX.UI.Win.ListItem(Of String)(loModel.Name.GetValue, loModel.Key))
            End If
        Next
    End Sub
    ''' <summary>
    ''' Both lists are cleared and rebuilt from Model.Results, one issues entry and one boundary
    ''' entry per result, so the two stay index-aligned with each other and with the model.
    ''' </summary>
    Private Sub LoadResults()
        IssuesResults.Clear()
        BoundaryResults.Clear()
        For Each loModel In Model.Results
            Dim loIssues As New FilterReviewIssuesResultVM(loModel.FilterGroupName.GetValue, loModel)
            IssuesResults.Add(loIssues)
            Dim loBoundary As New FilterReviewBoundaryResultVM(loModel.FilterGroupName.GetValue, loModel.BoundaryResult)
            BoundaryResults.Add(loBoundary)
        Next
    End Sub
    ''' <summary>
    ''' Refreshes every bound value from the model: options, unit-suffixed captions, the filter
    ''' defaults list and its selection, then all group view models. Anything typed but not yet
    ''' pushed to the model is replaced.
    ''' </summary>
    Public Sub UpdateData()

        ' The unit of MaxLocationDifference is also used as the suffix on the station and
        ' difference captions, so all of those show the same unit.
        Dim lsUnit As String = Model.MaxLocationDifference.NumericInfo.Unit.ToString(UnitFormat.DisplayShort)
        Dim lsCoordinateUnit As String
        ' With a geographic primary reference, coordinate captions get no unit suffix; otherwise
        ' they show the project's location unit. A missing primary reference counts as
        ' non-geographic.
        If CurrentProject.DisplaySRS.PrimarySRS IsNot Nothing AndAlso CurrentProject.DisplaySRS.PrimarySRS.IsGeographic Then
            lsCoordinateUnit = ""
        Else
            lsCoordinateUnit = LORDATIX.Units.UnitConversion.Units.Item(CurrentProject.CurrentUnits.LocationUnit).ToString(UnitFormat.DisplayShort)
        End If

        ' These assignments go through the property setters, so a value that differs from the
        ' field is written straight back to the model; the model's value itself is unchanged.
        UseCoordinates = Model.UseCoordinates.GetValue()
        UseStations = Model.UseStations.GetValue()

        ' Set through the property, so the text is parsed and pushed back to the model only if the
        ' base reports Ready at this point.
        MaxLocationDifference = Model.MaxLocationDifference.ToString
        MaxLocationDifferenceCaption = Strings.MaxLocationDifference & lsUnit

        StartStationCaption = Strings.StartStation & lsUnit
        StartEastingCaption = Strings.StartEasting & lsCoordinateUnit
        StartNorthingCaption = Strings.StartNorthing & lsCoordinateUnit
        StopStationCaption = Strings.StopStation & lsUnit
        StopEastingCaption = Strings.StopEasting & lsCoordinateUnit
        StopNorthingCaption = Strings.StopNorthing & lsCoordinateUnit

        ExclusionStartStationCaption = Strings.ExclusionStartStation & lsUnit
        ExclusionStartEastingCaption = Strings.ExclusionStartEasting & lsCoordinateUnit
        ExclusionStartNorthingCaption = Strings.ExclusionStartNorthing & lsCoordinateUnit
        ExclusionStopStationCaption = Strings.ExclusionStopStation & lsUnit
        ExclusionStopEastingCaption = Strings.ExclusionStopEasting & lsCoordinateUnit
        ExclusionStopNorthingCaption = Strings.ExclusionStopNorthing & lsCoordinateUnit

        ' The four difference captions use fixed English text plus the unit, while the other
        ' captions come from resource strings.
        InclusionStartDifferenceCaption = "Start difference" & lsUnit
        InclusionStopDifferenceCaption = "Stop difference" & lsUnit
        ExclusionStartDifferenceCaption = "Exclusion start difference" & lsUnit
        ExclusionStopDifferenceCaption = "Exclusion stop difference" & lsUnit

        LoadFilterDefaults()
        ' The entry matching the stored key is selected. Otherwise the first entry becomes the
        ' default selection, and its key is written into the model.
        If SelectedFilterDefaults Is Nothing Then
            SelectedFilterDefaults = FilterDefaultsList.FirstOrDefault(Function(item) item.Value = Model.FilterDefaultsKey.GetValue())
            ' With an empty list FirstOrDefault returns Nothing; the setter sees no change, and
            ' the stored key is left as it was.
            If SelectedFilterDefaults Is Nothing Then SelectedFilterDefaults = FilterDefaultsList.FirstOrDefault
        End If
        ' Clearing first means the rebuild is not merged: every group view model is recreated, and
        ' references the view held to old items become stale.
        GroupSettings.Clear()
        For Each loModel In Model.Groups.Values
            AddViewModel(loModel)
        Next
    End Sub
    ''' <summary>
    ''' Builds one group view model in display form from a model group and adds it to GroupSettings.
    ''' Nothing is attached to the view model until the Add at the end, so these assignments do not
    ''' run GroupSettingsItemChangedHandler and nothing is written back to the model while loading.
    ''' </summary>
    Private Sub AddViewModel(ByVal aoModel As Common.FilterReviewGroup)
        Dim loViewModel As New FilterReviewGroupSettingsVM(aoModel)
        loViewModel.Comments = aoModel.Comments.GetValue
        loViewModel.GroupName = aoModel.GroupName.GetValue

        ' Stations are read in the project's location unit and formatted with the station
        ' interval, the same unit and interval the handler uses to parse them back.
        loViewModel.InclusionStartStation = ReportUtils.ToStationString(aoModel.InclusionStartStation.GetValue(CurrentProject.CurrentUnits.LocationUnit), CurrentProject.StationInterval.GetValue)
        ' Coordinates are converted from the model's spatial reference into the display one, the
        ' reverse of the handler. If conversion fails, the view model keeps the values its
        ' constructor gave it.
        Dim loLocationValue = Utils.ConvertLocation(aoModel.InclusionStartEasting.GetValue, aoModel.InclusionStartNorthing.GetValue, Model.SpatialReference, CurrentProject.DisplaySRS.PrimarySRS)
        If loLocationValue.Result = eConversionResult.Successful Then
            loViewModel.InclusionStartEasting = loLocationValue.X
            loViewModel.InclusionStartNorthing = loLocationValue.Y
        End If

        loViewModel.InclusionStopStation = ReportUtils.ToStationString(aoModel.InclusionStopStation.GetValue(CurrentProject.CurrentUnits.LocationUnit), CurrentProject.StationInterval.GetValue)
        loLocationValue = Utils.ConvertLocation(aoModel.InclusionStopEasting.GetValue, aoModel.InclusionStopNorthing.GetValue, Model.SpatialReference, CurrentProject.DisplaySRS.PrimarySRS)
        If loLocationValue.Result = eConversionResult.Successful Then
            loViewModel.InclusionStopEasting = loLocationValue.X
            loViewModel.InclusionStopNorthing = loLocationValue.Y
        End If

        loViewModel.ExclusionStartStation = ReportUtils.ToStationString(aoModel.ExclusionStartStation.GetValue(CurrentProject.CurrentUnits.LocationUnit), CurrentProject.StationInterval.GetValue)
        loLocationValue = Utils.ConvertLocation(aoModel.ExclusionStartEasting.GetValue, aoModel.ExclusionStartNorthing.GetValue, Model.SpatialReference, CurrentProject.DisplaySRS.PrimarySRS)
        If loLocationValue.Result = eConversionResult.Successful Then
            loViewModel.ExclusionStartEasting = loLocationValue.X
            loViewModel.ExclusionStartNorthing = loLocationValue.Y
        End If

        loViewModel.ExclusionStopStation = ReportUtils.ToStationString(aoModel.ExclusionStopStation.GetValue(CurrentProject.CurrentUnits.LocationUnit), CurrentProject.StationInterval.GetValue)
        loLocationValue = Utils.ConvertLocation(aoModel.ExclusionStopEasting.GetValue, aoModel.ExclusionStopNorthing.GetValue, Model.SpatialReference, CurrentProject.DisplaySRS.PrimarySRS)
        If loLocationValue.Result = eConversionResult.Successful Then
            loViewModel.ExclusionStopEasting = loLocationValue.X
            loViewModel.ExclusionStopNorthing = loLocationValue.Y
        End If

        ' Matches by enum value. If no list entry matches, the exclusion type is left as the
        ' constructor set it.
        For Each loItem In ExclusionTypeList
            If loItem.Value = aoModel.ExclusionType.GetValue Then
                loViewModel.ExclusionType = loItem
                Exit For
            End If
        Next
        ' Adding it to the collection is what links later edits to GroupSettingsItemChangedHandler
        ' through ItemPropertyChanged.
        GroupSettings.Add(loViewModel)
    End Sub

End Class
