' View model for a dialog that chooses where a location filter takes its location from, and, for
' alignment-based sources, an alignment file, an alignment and a line out of the supplied
' collection. The constructor seeds the check states and lists from the LocationFilter model.
' Selections then cascade: picking a file item resolves the file and rebuilds the alignment list,
' and picking an alignment rebuilds the line list. Each step ends in Validate, which drives
' OkEnabled. The model is only written by UpdateModel, which also sets IsChanged.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports LORDATIX.Collections
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports Norrilia.Languages

Public NotInheritable Class LocationFilterSourceVM : Inherits ViewModelBase2
  Private ReadOnly Property AlignmentFiles As AlignmentFileCollection
  Private Property SelectedAlignmentFile As AlignmentFile
  Private Property SelectedAlignment As Alignment
  Private Property SelectedLine As Line
  Private ReadOnly Property Model As LocationFilter

  ''' <summary>
  ''' One checkable item per eLocationFilterSource value, keyed by that value;
  ''' Sources_PropertyChanged makes them act as a radio group, and Validate requires exactly one to
  ''' be checked.
  ''' </summary>
  Public ReadOnly Property Sources As ObservableKeyedCollection(Of eLocationFilterSource, CheckableItemWPF(Of eLocationFilterSource))
  ''' <summary>
  ''' Set only by UpdateModel, through a plain field assignment, so unlike the other properties it
  ''' raises no change notification.
  ''' </summary>
  Public Property IsChanged As Boolean
    Get
      Return mIsChanged
    End Get
    Private Set
      mIsChanged = value
    End Set
  End Property
  Private mIsChanged As Boolean
  ''' <summary>
  ''' Recomputed by every Validate call and raised through MyBase.Set so the bound button follows
  ''' it.
  ''' </summary>
  Public Property OkEnabled As Boolean
    Get
      Return mOkEnabled
    End Get
    Private Set
      MyBase.Set(mOkEnabled, value, "OkEnabled")
    End Set
  End Property
  Private mOkEnabled As Boolean

  Public ReadOnly Property AlignmentFileList As ReadOnlyCollection(Of ListItem(Of String))
  Public Property AlignmentList As ReadOnlyCollection(Of ListItem(Of String))
    Get
      Return mAlignmentList
    End Get
    Private Set
      MyBase.Set(mAlignmentList, value, "AlignmentList")
    End Set
  End Property
  Private mAlignmentList As ReadOnlyCollection(Of ListItem(Of String))
  Public Property LineList As ReadOnlyCollection(Of ListItem(Of String))
    Get
      Return mLineList
    End Get
    Private Set
      MyBase.Set(mLineList, value, "LineList")
    End Set
  End Property
  Private mLineList As ReadOnlyCollection(Of ListItem(Of String))
  Public ReadOnly Property PositionList As ReadOnlyCollection(Of ListItem(Of eOffsetPosition))

  Public Property AlignmentVisibility As Visibility
    Get
      Return mAlignmentVisibility
    End Get
    Set
      MyBase.Set(mAlignmentVisibility, value, "AlignmentVisibility")
    End Set
  End Property
  Private mAlignmentVisibility As Visibility
  Public Property AlignmentFileVisibility As Visibility
    Get
      Return mAlignmentFileVisibility
    End Get
    Set
      MyBase.Set(mAlignmentFileVisibility, value, "AlignmentFileVisibility")
    End Set
  End Property
  Private mAlignmentFileVisibility As Visibility
  Public Property LineVisibility As Visibility
    Get
      Return mLineVisibility
    End Get
    Set
      MyBase.Set(mLineVisibility, value, "LineVisibility")
    End Set
  End Property
  Private mLineVisibility As Visibility

  ''' <summary>
  ''' Its body runs only when MyBase.Set reports a new value. It then resolves the file by the
  ''' item's key, and LoadAlignments may auto-select a single alignment, which in turn rebuilds the
  ''' lines.
  ''' </summary>
  Public Property SelectedAlignmentFileListItem As ListItem(Of String)
    Get
      Return mSelectedAlignmentFileListItem
    End Get
    Set
      If MyBase.Set(mSelectedAlignmentFileListItem, value, "SelectedAlignmentFileListItem") Then
        AlignmentFiles.TryGetValue(mSelectedAlignmentFileListItem.Value, SelectedAlignmentFile)
        LoadAlignments()
        Validate()
      End If
    End Set
  End Property
  Private mSelectedAlignmentFileListItem As ListItem(Of String)
  Public Property SelectedAlignmentListItem As ListItem(Of String)
    Get
      Return mSelectedAlignmentListItem
    End Get
    Set
      If MyBase.Set(mSelectedAlignmentListItem, value, "SelectedAlignmentListItem") Then
        ' Nothing clears the alignment so LoadLines produces an empty line list instead of the
        ' previous alignment's lines.
        If value Is Nothing Then
          SelectedAlignment = Nothing
        Else
          SelectedAlignmentFile.Alignments.TryGetValue(mSelectedAlignmentListItem.Value, SelectedAlignment)
        End If
        LoadLines()
        Validate()
      End If
    End Set
  End Property
  Private mSelectedAlignmentListItem As ListItem(Of String)
  Public Property SelectedLineListItem As ListItem(Of String)
    Get
      Return mSelectedLineListItem
    End Get
    Set
      If MyBase.Set(mSelectedLineListItem, value, "SelectedLineListItem") Then
        ' The line is looked up by key in the current alignment's GeometryCollection, so
        ' SelectedAlignment must already be resolved before a line item is chosen.
        If value Is Nothing Then SelectedLine = Nothing Else SelectedAlignment.GeometryCollection.TryGetValue(SelectedLineListItem.Value, SelectedLine)
        Validate()
      End If
    End Set
  End Property
  Private mSelectedLineListItem As ListItem(Of String)


  ''' <summary>
  ''' Builds everything from the model before attaching the source handler, so none of the setup
  ''' changes run the radio-group logic.
  ''' </summary>
  Public Sub New(ByVal aoAlignmentFiles As AlignmentFileCollection, ByVal aoModel As LocationFilter)
    _AlignmentFiles = aoAlignmentFiles
    _Model = aoModel
    _Sources = New ObservableKeyedCollection(Of eLocationFilterSource, CheckableItemWPF(Of eLocationFilterSource))
    Dim oSource As CheckableItemWPF(Of eLocationFilterSource)
    oSource = New CheckableItemWPF(Of eLocationFilterSource)(Strings.LocationFilterSourceNone, eLocationFilterSource.None)
    ' Each item is checked only when it equals the model's current source, so one model value
    ' yields exactly one checked item.
    oSource.Checked = Model.Source.GetValue = eLocationFilterSource.None
    Sources.Add(oSource)
    oSource = New CheckableItemWPF(Of eLocationFilterSource)(Strings.LocationFilterSourceCustom, eLocationFilterSource.Custom)
    oSource.Checked = Model.Source.GetValue = eLocationFilterSource.Custom
    Sources.Add(oSource)
    oSource = New CheckableItemWPF(Of eLocationFilterSource)(Strings.LocationFilterSourceAlignmentDrawingCopy, eLocationFilterSource.AlignmentDrawingCopy)
    oSource.Checked = Model.Source.GetValue = eLocationFilterSource.AlignmentDrawingCopy
    Sources.Add(oSource)
    oSource = New CheckableItemWPF(Of eLocationFilterSource)(Strings.LocationFilterSourceAlignmentDrawingPortion, eLocationFilterSource.AlignmentDrawingPortion)
    oSource.Checked = Model.Source.GetValue = eLocationFilterSource.AlignmentDrawingPortion
    Sources.Add(oSource)
    oSource = New CheckableItemWPF(Of eLocationFilterSource)(Strings.LocationFilterSourceOffset, eLocationFilterSource.Offset)
    oSource.Checked = Model.Source.GetValue = eLocationFilterSource.Offset
    Sources.Add(oSource)
    ' Visibility is set before the lists exist because it depends only on the check states.
    RefreshControlStates()

    Dim alItems As New List(Of ListItem(Of String))
    For Each aoFile In aoAlignmentFiles
      alItems.Add(New ListItem(Of String)(aoFile.Name.GetValue, aoFile.Key))
    Next
    _AlignmentFileList = New ReadOnlyCollection(Of ListItem(Of String))(alItems)
    ' With one file it is chosen automatically; with several, the one whose key equals the model's
    ' AlignmentFileKey is chosen, or Nothing if none matches; with zero nothing is selected.
    If AlignmentFileList.Count = 1 Then
      SelectedAlignmentFileListItem = AlignmentFileList.First
    ElseIf AlignmentFileList.Count > 1 Then
      SelectedAlignmentFileListItem = AlignmentFileList.SingleOrDefault(Function(item As ListItem(Of String)) item.Value = Model.AlignmentFileKey.GetValue)
    End If
    ' Runs again even after the setter did, so AlignmentList and LineList are never left as
    ' Nothing when no file was selected, which the Count check below would need.
    LoadAlignments()
    LoadLines()
    ' A single alignment was already auto-selected by LoadAlignments, so the model's AlignmentKey
    ' is only matched when there is a real choice.
    If AlignmentList.Count > 1 Then
      SelectedAlignmentListItem = AlignmentList.SingleOrDefault(Function(item As ListItem(Of String)) item.Value = Model.AlignmentKey.GetValue)
    End If
    AddHandler Sources.PropertyChanged, AddressOf Sources_PropertyChanged
  End Sub

  ''' <summary>
  ''' Reacts only when an item becomes checked. Unchecking the others re-enters this handler with
  ''' Checked False and falls through. Example: with None checked, checking Offset unchecks None,
  ''' shows all three pickers and revalidates. The cast relies on the collection reporting the item
  ''' itself as sender.
  ''' </summary>
  Private Sub Sources_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
    If e.PropertyName = "Checked" Then
      Dim setting As CheckableItemWPF(Of eLocationFilterSource) = DirectCast(sender, CheckableItemWPF(Of eLocationFilterSource))
      If setting.Checked Then
        For Each item As CheckableItemWPF(Of eLocationFilterSource) In Sources
          If item.Checked AndAlso item.Key <> setting.Key Then item.Checked = False
        Next
        RefreshControlStates()
        Validate()
      End If
    End If
  End Sub
  ''' <summary>
  ''' Replaces the alignment list from the selected file, or with an empty list when there is none.
  ''' Assigning the list does not clear SelectedAlignmentListItem; only a single alignment is
  ''' auto-selected, which cascades into LoadLines through the setter.
  ''' </summary>
  Private Sub LoadAlignments()
    Dim alItems As List(Of ListItem(Of String))
    If SelectedAlignmentFile Is Nothing Then
      alItems = New List(Of ListItem(Of String))(0)
    Else
      alItems = New List(Of ListItem(Of String))(SelectedAlignmentFile.Alignments.Count)
      For Each oItem In SelectedAlignmentFile.Alignments
        alItems.Add(New ListItem(Of String)(oItem.Name.GetValue, oItem.Key))
      Next
    End If
    AlignmentList = New ReadOnlyCollection(Of ListItem(Of String))(alItems)
    If AlignmentList.Count = 1 Then SelectedAlignmentListItem = AlignmentList.First
  End Sub
  ''' <summary>
  ''' Rebuilds the line list from the selected alignment's geometry. One line is auto-selected; with
  ''' several, the model's LineKey is matched, giving Nothing when absent.
  ''' </summary>
  Private Sub LoadLines()
    Dim alItems As List(Of ListItem(Of String))
    If SelectedAlignment Is Nothing Then
      alItems = New List(Of ListItem(Of String))(0)
    Else
      alItems = New List(Of ListItem(Of String))(SelectedAlignment.GeometryCollection.Count)
      For Each oLine In SelectedAlignment.GeometryCollection.Values
        alItems.Add(New ListItem(Of String)(oLine.Name.GetValue, oLine.Key))
      Next
    End If
    LineList = New ReadOnlyCollection(Of ListItem(Of String))(alItems)
    If LineList.Count = 1 Then
      SelectedLineListItem = LineList.First
    ElseIf LineList.Count > 1 Then
      SelectedLineListItem = LineList.SingleOrDefault(Function(item As ListItem(Of String)) item.Value = Model.LineKey.GetValue)
    End If
  End Sub
  ''' <summary>
  ''' Copy, Offset and Portion show all three pickers, while Custom and None collapse them. Only the
  ''' first checked source in this order is considered.
  ''' </summary>
  Private Sub RefreshControlStates()
    If Sources(eLocationFilterSource.AlignmentDrawingCopy).Checked Then
      AlignmentFileVisibility = Visibility.Visible
      AlignmentVisibility = Visibility.Visible
      LineVisibility = Visibility.Visible
    ElseIf Sources(eLocationFilterSource.Custom).Checked Then
      AlignmentFileVisibility = Visibility.Collapsed
      AlignmentVisibility = Visibility.Collapsed
      LineVisibility = Visibility.Collapsed
    ElseIf Sources(eLocationFilterSource.Offset).Checked Then
      AlignmentFileVisibility = Visibility.Visible
      AlignmentVisibility = Visibility.Visible
      LineVisibility = Visibility.Visible
    ElseIf Sources(eLocationFilterSource.AlignmentDrawingPortion).Checked Then
      AlignmentFileVisibility = Visibility.Visible
      AlignmentVisibility = Visibility.Visible
      LineVisibility = Visibility.Visible
    ElseIf Sources(eLocationFilterSource.None).Checked Then
      AlignmentFileVisibility = Visibility.Collapsed
      AlignmentVisibility = Visibility.Collapsed
      LineVisibility = Visibility.Collapsed
    End If
  End Sub
  ''' <summary>
  ''' OK is enabled only when the choice differs from the model and the location is complete.
  ''' Example: model holds Offset with lines A, B, C; keeping Offset and choosing line D makes the
  ''' key comparison differ, so OkEnabled is True, and reselecting C turns it back to False.
  ''' </summary>
  Private Sub Validate()
    ' Single requires exactly one checked source, which the radio-group handler and the
    ' constructor seeding keep true.
    Dim sourceChanged As Boolean = Sources.Single(Function(item As CheckableItemWPF(Of eLocationFilterSource)) item.Checked).Key <> Model.Source.GetValue
    Dim locationOK As Boolean
    If Sources(eLocationFilterSource.AlignmentDrawingCopy).Checked OrElse Sources(eLocationFilterSource.AlignmentDrawingPortion).Checked Then
      locationOK = SelectedAlignmentFile IsNot Nothing AndAlso SelectedAlignment IsNot Nothing AndAlso SelectedLine IsNot Nothing
      ' Keys are compared only when the source itself is unchanged and all three selections exist,
      ' so the Key accesses never see Nothing.
      If locationOK AndAlso Not sourceChanged Then
        sourceChanged = Not Model.AlignmentFileKey.GetValue = SelectedAlignmentFile.Key OrElse
                        Not Model.AlignmentKey.GetValue = SelectedAlignment.Key OrElse
                        Not Model.LineKey.GetValue = SelectedLine.Key
      End If
    ElseIf Sources(eLocationFilterSource.Offset).Checked Then
      locationOK = SelectedAlignmentFile IsNot Nothing AndAlso SelectedAlignment IsNot Nothing AndAlso SelectedLine IsNot Nothing
      If locationOK AndAlso Not sourceChanged Then
        sourceChanged = Not Model.AlignmentFileKey.GetValue = SelectedAlignmentFile.Key OrElse
                        Not Model.AlignmentKey.GetValue = SelectedAlignment.Key OrElse
                        Not Model.LineKey.GetValue = SelectedLine.Key
      End If
    ElseIf Sources(eLocationFilterSource.Custom).Checked Then
      ' Custom and None need no alignment selection, so they are complete as soon as they are
      ' checked.
      locationOK = True
    ElseIf Sources(eLocationFilterSource.None).Checked Then
      locationOK = True
    End If
    OkEnabled = sourceChanged AndAlso locationOK
  End Sub
  ''' <summary>
  ''' Writes the checked source and then every selected key, even for sources that do not use them,
  ''' so switching back later can restore those selections.
  ''' </summary>
  Friend Sub UpdateModel()
    If Sources(eLocationFilterSource.AlignmentDrawingCopy).Checked Then
      Model.Source.SetValue(eLocationFilterSource.AlignmentDrawingCopy)
    ElseIf Sources(eLocationFilterSource.Custom).Checked Then
      Model.Source.SetValue(eLocationFilterSource.Custom)
    ElseIf Sources(eLocationFilterSource.Offset).Checked Then
      Model.Source.SetValue(eLocationFilterSource.Offset)
    ElseIf Sources(eLocationFilterSource.AlignmentDrawingPortion).Checked Then
      Model.Source.SetValue(eLocationFilterSource.AlignmentDrawingPortion)
    ElseIf Sources(eLocationFilterSource.None).Checked Then
      Model.Source.SetValue(eLocationFilterSource.None)
    End If
    If SelectedAlignmentFileListItem IsNot Nothing Then Model.AlignmentFileKey.SetValue(SelectedAlignmentFileListItem.Value)
    If SelectedAlignmentListItem IsNot Nothing Then Model.AlignmentKey.SetValue(SelectedAlignmentListItem.Value)
    If SelectedLineListItem IsNot Nothing Then Model.LineKey.SetValue(SelectedLineListItem.Value)
    ' For Offset the alignment is assumed selected, which Validate requires before OK is enabled.
    ' Station settings are seeded only once, when no station file key is stored yet, using the
    ' first station region as both start and stop.
    If Model.Source.GetValue = eLocationFilterSource.Offset AndAlso
       SelectedAlignment.StationRegions.Count > 0 AndAlso
       String.IsNullOrEmpty(Model.StationAlignmentFileKey.GetValue) Then
      Model.StationAlignmentFileKey.SetValue(SelectedAlignmentFile.Key)
      Model.StationAlignmentKey.SetValue(SelectedAlignment.Key)
      Model.OffsetStartRegionKey.SetValue(SelectedAlignment.StationRegions.First.Key)
      Model.OffsetStopRegionKey.SetValue(SelectedAlignment.StationRegions.First.Key)
    End If
    ' Tells the caller the model was written; nothing else in the class sets this flag.
    IsChanged = True
  End Sub

End Class
