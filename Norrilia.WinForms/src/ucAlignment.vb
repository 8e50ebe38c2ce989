' A WinForms control that shows a project's alignment files as a three-level tree of file, drawing
' and line, lists the station regions of the selected drawing, and draws the current selection on
' a hosted WPF map. UpdateData rebuilds the tree from the project and subscribes to the file
' collection, so files added later are appended through AddAlignmentToTree. Each selection change
' goes through SetView, which parses the selected node's name back into the selected file, drawing
' and line, reloads the region list and redraws the map through DrawOverlay. Context menus for
' each tree level offer remove and rename, and renames are checked case-insensitively against
' names at the same level. UpdateViewModel has to run before UpdateData, Show or any selection
' change, because DrawOverlay and UpdateData dereference ViewModel.
Imports LORDATIX.Collections
Imports LORDATIX.Common
Imports LORDATIX.GeoFramework
Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Languages
Imports Norrilia.Readers
Imports Norrilia.Reports
Imports Norrilia.WPFContent
Imports Norrilia.WPFContent.TelemetryHelpers
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.StringComparison
Imports System.Windows.Media
Imports Telerik.Windows.Controls.Map

Friend NotInheritable Class ucAlignment
    Inherits IContentControl
#Region "Fields"
    ''' <summary>
    ''' Prefix for telemetry activity names, for example "ucAlignment.mnuAlignmentRemove_ItemClick".
    ''' </summary>
    Private ReadOnly Property csName As String = NameOf(ucAlignment)

    ''' <summary>
    ''' Backing field for SelectedAlignmentFile; assign through the property so that the region list
    ''' is reloaded.
    ''' </summary>
    Private mSelectedAlignmentFile As AlignmentFile
    Private WithEvents mnuAlignment As New DevExpress.XtraBars.PopupMenu
    Private WithEvents mnuAlignmentRemove As New DevExpress.XtraBars.BarButtonItem
    Private WithEvents mnuAlignmentRename As New DevExpress.XtraBars.BarButtonItem
    Private WithEvents mnuAlignmentExport As New DevExpress.XtraBars.BarButtonItem
    Private WithEvents mnuDrawing As New DevExpress.XtraBars.PopupMenu
    Private WithEvents mnuDrawingRemove As New DevExpress.XtraBars.BarButtonItem
    Private WithEvents mnuDrawingRename As New DevExpress.XtraBars.BarButtonItem
    Private WithEvents mnuObject As New DevExpress.XtraBars.PopupMenu
    Private WithEvents mnuObjectRemove As New DevExpress.XtraBars.BarButtonItem
    Private WithEvents mnuObjectRename As New DevExpress.XtraBars.BarButtonItem
    Private Property SelectedAlignment As Alignment
    Private Property SelectedLine As Line
#End Region

    ''' <summary>
    ''' The setter calls LoadRegions only when the reference changes, so assigning the same file
    ''' again does nothing. LoadRegions reads SelectedAlignment, which SetView assigns after this
    ''' setter, so SetView also calls LoadRegions itself.
    ''' </summary>
    Private Property SelectedAlignmentFile As AlignmentFile
        Get
            Return mSelectedAlignmentFile
        End Get
        Set(ByVal value As AlignmentFile)
            If mSelectedAlignmentFile IsNot value Then
                mSelectedAlignmentFile = value
                LoadRegions()
            End If
        End Set
    End Property

#Region "Constructors"
    Public Sub New()
        MyBase.New()
        ' Ready stays False while the control is built, so tvAlignment_AfterSelect does not call
        ' SetView before CurrentProject and ViewModel exist.
        Ready = False

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        lvRegions.Columns.Add(Strings.Name)
        ' The columns are added in the same order as the eListViewHeader values (Name = 0 through
        ' Change = 4), and SetLanguage and ResizeNameColumn index them by those values.
        lvRegions.Columns.Add(Strings.StationsDirection)
        lvRegions.Columns.Add(Strings.StationPrevious).TextAlign = HorizontalAlignment.Right
        lvRegions.Columns.Add(Strings.StationCurrent).TextAlign = HorizontalAlignment.Right
        lvRegions.Columns.Add(Strings.StationRegionChange).TextAlign = HorizontalAlignment.Right
        ' This sixth, zero-width column is left out of the resizing loop in LoadRegions, which
        ' starts at Count - 2.
        lvRegions.Columns.Add(String.Empty).Width = 0

        ' MapView is a read-only auto-property, so the instance is assigned to its backing field
        ' and then hosted as the child of hostMap.
        _MapView = New MapParentV
        hostMap.Child = MapView
        Ready = True
    End Sub
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' The values are used as column indexes in lvRegions, so their order has to match the order in
    ''' which the constructor adds the columns.
    ''' </summary>
    Private Enum eListViewHeader
        Name
        Direction
        Previous
        Current
        Change
    End Enum
    ''' <summary>
    ''' These values are passed to ReaderUtils.CreateKey to build tree node names, and View
    ''' classifies a node by the prefix its name starts with.
    ''' </summary>
    Private Enum eNodeKeyPrefix
        None
        Alignment
        Drawing
        Line
    End Enum
    Private Enum eView
        Empty = 1
        AlignmentFile = 2
        Alignment = 3
        Line = 4
    End Enum
#End Region

#Region "Properties - Private"
    Private Property ViewModel As AlignmentsVM

    Private Property CurrentProject As Project
    Private ReadOnly Property MapView As MapParentV

    ''' <summary>
    ''' Gives the level of the selected node from its name prefix. An Alignment prefix means a file
    ''' node (eView.AlignmentFile), a Drawing prefix means eView.Alignment, and a Line prefix means
    ''' eView.Line. With no selection or an unmatched prefix, the result is Empty.
    ''' </summary>
    Private ReadOnly Property View As eView
        Get
            Dim loView As eView = eView.Empty
            If tvAlignment.SelectedNode IsNot Nothing Then
                If tvAlignment.SelectedNode.Name.StartsWith(eNodeKeyPrefix.Alignment, Ordinal) Then
                    loView = eView.AlignmentFile
                ElseIf tvAlignment.SelectedNode.Name.StartsWith(eNodeKeyPrefix.Drawing, Ordinal) Then
                    loView = eView.Alignment
                ElseIf tvAlignment.SelectedNode.Name.StartsWith(eNodeKeyPrefix.Line, Ordinal) Then
                    loView = eView.Line
                End If
            End If
            Return loView
        End Get
    End Property
#End Region

#Region "Methods - Private"

#Region "Event Handlers"
    ''' <summary>
    ''' Only Add actions are handled, and only the first item in NewItems. When the event is raised
    ''' off the UI thread, the node is added through Invoke. Removals are not handled here, because
    ''' the remove menu handlers delete their own nodes.
    ''' </summary>
    Private Sub Alignments_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If e.Action = Specialized.NotifyCollectionChangedAction.Add Then
            If InvokeRequired Then
                Invoke(New Action(Of AlignmentFile)(AddressOf AddAlignmentToTree), CType(e.NewItems(0), AlignmentFile))
            Else
                AddAlignmentToTree(CType(e.NewItems(0), AlignmentFile))
            End If
        End If
    End Sub

#Region "Alignment File"
    Private Sub mnuAlignment_BeforePopup(sender As Object, e As CancelEventArgs) Handles mnuAlignment.BeforePopup
        'determine whether the context-menu item is enabled
        mnuAlignmentRemove.Enabled = tvAlignment.SelectedNode IsNot Nothing
        mnuAlignmentRename.Enabled = tvAlignment.SelectedNode IsNot Nothing
        ' Export is enabled only when the selected file's ImportedFileKey matches an entry still
        ' present in the project's ImportedAlignments. SelectedAlignmentFile has to be set when
        ' the popup opens.
        mnuAlignmentExport.Enabled = CurrentProject.ImportedAlignments.Any(Function(item As ImportedAlignmentFile) item.Key = SelectedAlignmentFile.ImportedFileKey.GetValue)
    End Sub

    Private Sub mnuAlignmentRemove_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles mnuAlignmentRemove.ItemClick
        Dim lsMessage As String

        lsMessage = String.Format(CultureInfo.CurrentCulture, "Remove '{0}'?", tvAlignment.SelectedNode.Text)
        If LORDATIX.UI.Win.WindowsUtils.ShowMessageBox(ParentForm, lsMessage, Strings.AppName, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
            Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(mnuAlignmentRemove_ItemClick)}")
                ' The key is read before the selection is cleared. Setting SelectedAlignmentFile
                ' to Nothing triggers LoadRegions through the setter.
                Dim lsKey = SelectedAlignmentFile.Key
                SelectedAlignmentFile = Nothing
                CurrentProject.AlignmentFiles.Remove(lsKey)

                ' The node is found by rebuilding its name with the same CreateKey call used in
                ' AddAlignmentToTree, so the two key formats must stay identical.
                tvAlignment.Nodes.Item(ReaderUtils.CreateKey(eNodeKeyPrefix.Alignment, lsKey)).Remove()

                ' If the tree is left with no selected node, SetView is called here so the state
                ' falls back to Empty and the map overlay is cleared.
                If tvAlignment.SelectedNode Is Nothing Then
                    SetView()
                End If
            End Using
        End If
    End Sub

    Private Sub mnuAlignmentRename_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles mnuAlignmentRename.ItemClick
        Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(mnuAlignmentRename_ItemClick)}")
            ' Starts in-place editing; the new name is validated and stored in
            ' tvAlignment_AfterLabelEdit.
            tvAlignment.SelectedNode.BeginEdit()
        End Using
    End Sub

    Private Sub mnuAlignmentExport_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles mnuAlignmentExport.ItemClick
        Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(mnuAlignmentExport_ItemClick)}")
            ' The imported file is looked up by the selected file's ImportedFileKey. Its extension
            ' sets the dialog filter; for example, a name of "route.xml" gives ".xml" and the
            ' filter "Alignment|*.xml".
            Dim loFile = CurrentProject.ImportedAlignments(SelectedAlignmentFile.ImportedFileKey.GetValue)
            Dim lsExtension = Path.GetExtension(loFile.Name.GetValue)

            Dim folderPath As String = Utils.AskFileSaveName(ParentForm, lsExtension,
                                                                 String.Format(CultureInfo.CurrentCulture, "Alignment|*{0}", lsExtension),
                                                                 loFile.Name.GetValue)

            ' Nothing is exported when the returned path is null or empty.
            If Not String.IsNullOrEmpty(folderPath) Then
                Dim lbResult = CurrentProject.AlignmentFiles.ExportFile(SelectedAlignmentFile.ImportedFileKey.GetValue, folderPath)
                If Not lbResult Then
                    LORDATIX.UI.Win.WindowsUtils.ShowMessageBox(ParentForm, "", Strings.AppName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            End If
        End Using
    End Sub

#End Region

#Region "Alignment"
    Private Sub mnuDrawing_BeforePopup(sender As Object, e As CancelEventArgs) Handles mnuDrawing.BeforePopup
        mnuDrawingRemove.Enabled = tvAlignment.SelectedNode IsNot Nothing
        mnuDrawingRename.Enabled = tvAlignment.SelectedNode IsNot Nothing
    End Sub

    Private Sub mnuDrawingRemove_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles mnuDrawingRemove.ItemClick
        Dim lsMessage As String

        lsMessage = String.Format(CultureInfo.CurrentCulture, "Remove '{0}'?", tvAlignment.SelectedNode.Text)
        If LORDATIX.UI.Win.WindowsUtils.ShowMessageBox(ParentForm, lsMessage, Strings.AppName, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
            Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(mnuDrawingRemove_ItemClick)}")
                ' The key is read before SelectedAlignment is cleared. Removing the selected node
                ' also removes its child line nodes.
                Dim lsKey As String = SelectedAlignment.Key
                SelectedAlignment = Nothing
                SelectedAlignmentFile.Alignments.Remove(lsKey)

                tvAlignment.SelectedNode.Remove()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Renaming is finished in tvAlignment_AfterLabelEdit, which checks the name against the other
    ''' drawings in the same file.
    ''' </summary>
    Private Sub mnuDrawingRename_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles mnuDrawingRename.ItemClick
        Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(mnuDrawingRename_ItemClick)}")
            tvAlignment.SelectedNode.BeginEdit()
        End Using
    End Sub

#End Region

#Region "Line"
    Private Sub mnuObject_BeforePopup(sender As Object, e As CancelEventArgs) Handles mnuObject.BeforePopup
        mnuObjectRemove.Enabled = tvAlignment.SelectedNode IsNot Nothing
        mnuObjectRename.Enabled = tvAlignment.SelectedNode IsNot Nothing
    End Sub

    Private Sub mnuObjectRemove_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles mnuObjectRemove.ItemClick
        Dim lsMessage As String
        Dim lsKey As String

        lsMessage = String.Format(CultureInfo.CurrentCulture, "Remove '{0}'?", tvAlignment.SelectedNode.Text)
        If LORDATIX.UI.Win.WindowsUtils.ShowMessageBox(ParentForm, lsMessage, Strings.AppName, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
            Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(mnuObjectRemove_ItemClick)}")
                ' Same order as the other remove handlers: the key is captured, the selection is
                ' cleared, the line is removed from the drawing's GeometryCollection, and then the
                ' selected node is deleted.
                lsKey = SelectedLine.Key
                SelectedLine = Nothing
                SelectedAlignment.GeometryCollection.Remove(lsKey)

                tvAlignment.SelectedNode.Remove()
            End Using
        End If
    End Sub

    Private Sub mnuObjectRename_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles mnuObjectRename.ItemClick
        Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(mnuObjectRename_ItemClick)}")
            tvAlignment.SelectedNode.BeginEdit()
        End Using
    End Sub
#End Region

#Region "Tree"


    ''' <summary>
    ''' The dummy strip is attached only so that the tree raises this event. Its opening is always
    ''' cancelled, and the DevExpress popup for the selected level is shown at the dummy strip's
    ''' Left and Top instead. Nothing is shown for Empty.
    ''' </summary>
    Private Sub mnuTreeViewContextDummy_Opening(sender As Object, e As CancelEventArgs) Handles mnuTreeViewContextDummy.Opening
        e.Cancel = True

        Select Case View
            Case eView.AlignmentFile
                mnuAlignment.ShowPopup(New Point(mnuTreeViewContextDummy.Left, mnuTreeViewContextDummy.Top))
            Case eView.Alignment
                mnuDrawing.ShowPopup(New Point(mnuTreeViewContextDummy.Left, mnuTreeViewContextDummy.Top))
            Case eView.Line
                mnuObject.ShowPopup(New Point(mnuTreeViewContextDummy.Left, mnuTreeViewContextDummy.Top))
        End Select
    End Sub

    ''' <summary>
    ''' A blank label cancels the edit. Otherwise the trimmed name is compared case-insensitively
    ''' with every name at the same level, including the item's own name, so a case-only rename such
    ''' as "main" to "Main" is cancelled. The model is renamed only when no match is found.
    ''' </summary>
    Private Sub tvAlignment_AfterLabelEdit(sender As Object, e As NodeLabelEditEventArgs) Handles tvAlignment.AfterLabelEdit
        If String.IsNullOrWhiteSpace(e.Label) Then
            e.CancelEdit = True
        Else

            Dim lsName As String = e.Label.Trim
            Select Case View
                Case eView.AlignmentFile
                    If AlignmentNameExists(lsName) Then
                        e.CancelEdit = True
                    Else
                        SelectedAlignmentFile.Name.SetValue(lsName)
                    End If
                Case eView.Alignment
                    If DrawingNameExists(lsName) Then
                        e.CancelEdit = True
                    Else
                        SelectedAlignment.Name.SetValue(lsName)
                    End If
                Case eView.Line
                    If LineNameExists(lsName) Then
                        e.CancelEdit = True
                    Else
                        SelectedLine.Name.SetValue(lsName)
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' The Ready guard stops SetView while the tree is rebuilt in UpdateData, which calls SetView
    ''' itself when the control is visible.
    ''' </summary>
    Private Sub tvAlignment_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvAlignment.AfterSelect
        If Ready AndAlso CurrentProject IsNot Nothing Then
            SetView()
        End If
    End Sub

    Private Sub tvAlignment_KeyDown(sender As Object, e As KeyEventArgs) Handles tvAlignment.KeyDown
        If e.KeyData = Keys.F2 AndAlso tvAlignment.SelectedNode IsNot Nothing Then
            Me.tvAlignment.SelectedNode.BeginEdit()
        End If
    End Sub
    ''' <summary>
    ''' A right-click first ends any label edit in progress with EndEdit(False), which keeps the
    ''' edit. It then selects the node under the pointer so that the context menu acts on that node.
    ''' Clicking empty space sets SelectedNode to Nothing.
    ''' </summary>
    Private Sub tvAlignment_MouseDown(sender As Object, e As MouseEventArgs) Handles tvAlignment.MouseDown
        If e.Button = MouseButtons.Right Then
            If tvAlignment.SelectedNode IsNot Nothing Then
                If tvAlignment.SelectedNode.IsEditing Then
                    tvAlignment.SelectedNode.EndEdit(False)
                End If
            End If
            tvAlignment.SelectedNode = tvAlignment.GetNodeAt(e.X, e.Y)
        End If
    End Sub
    ''' <summary>
    ''' e.Item is used directly as an index into StationRegions. This relies on LoadRegions adding
    ''' list items in the same order as StationRegions enumerates them.
    ''' </summary>
    Private Sub lvRegions_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.LabelEditEventArgs) Handles lvRegions.AfterLabelEdit
        Using TelemetryHelpers.Instrumentation.StartActivity($"{csName}.{NameOf(lvRegions_AfterLabelEdit)}")
            If String.IsNullOrWhiteSpace(e.Label) Then
                e.CancelEdit = True
            Else
                SelectedAlignment.StationRegions.Item(e.Item).Name.SetValue(e.Label)
                ' The resize is deferred with BeginInvoke so that the column is sized after the
                ' list view has applied the new label text.
                lvRegions.BeginInvoke(New Action(AddressOf ResizeNameColumn))
            End If
        End Using
    End Sub

    ''' <summary>
    ''' F2 edits the name of the first selected region, and Handled stops further processing of the
    ''' key.
    ''' </summary>
    Private Sub lvRegions_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lvRegions.KeyDown
        If e.KeyCode = Keys.F2 AndAlso lvRegions.SelectedItems.Count > 0 Then
            lvRegions.SelectedItems(0).BeginEdit()
            e.Handled = True
        End If
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' Each node name extends its parent's key: the prefix plus the file key, then the drawing key,
    ''' then the line key. SetView uses this to recover each object from the parts at indexes 1 to 3
    ''' of SplitKey. BeginUpdate and EndUpdate suppress repainting while the nodes are added.
    ''' </summary>
    Private Sub AddAlignmentToTree(ByVal aoAlignment As AlignmentFile)
        Dim lsKey As String
        Dim loAlignmentNode As TreeNode
        Dim loDrawingNode As TreeNode

        tvAlignment.BeginUpdate()
        lsKey = ReaderUtils.CreateKey(eNodeKeyPrefix.Alignment, aoAlignment.Key)
        loAlignmentNode = tvAlignment.Nodes.Add(lsKey, aoAlignment.Name.GetValue)
        For Each loDrawing In aoAlignment.Alignments
            lsKey = ReaderUtils.CreateKey(eNodeKeyPrefix.Drawing, aoAlignment.Key, loDrawing.Key)
            loDrawingNode = loAlignmentNode.Nodes.Add(lsKey, loDrawing.Name.GetValue)

            For Each loLine In loDrawing.GeometryCollection.Values
                lsKey = ReaderUtils.CreateKey(eNodeKeyPrefix.Line, aoAlignment.Key, loDrawing.Key, loLine.Key)
                loDrawingNode.Nodes.Add(lsKey, loLine.Name.GetValue)
            Next
        Next
        loAlignmentNode.Expand()
        tvAlignment.EndUpdate()
    End Sub

    ''' <summary>
    ''' Searches every file in the project, so file names are unique across the project; the
    ''' comparison is case-insensitive, so "Main" matches "MAIN".
    ''' </summary>
    Private Function AlignmentNameExists(ByVal asName As String) As Boolean
        For Each loAlignment In CurrentProject.AlignmentFiles
            If String.Equals(loAlignment.Name.GetValue, asName, OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Searches only the drawings of the selected file, so the same drawing name may appear in
    ''' different files.
    ''' </summary>
    Private Function DrawingNameExists(ByVal asName As String) As Boolean
        For Each loAlignment In SelectedAlignmentFile.Alignments
            If String.Equals(asName, loAlignment.Name.GetValue, OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Searches only the lines of the selected drawing.
    ''' </summary>
    Private Function LineNameExists(ByVal asName As String) As Boolean
        For Each loLine In SelectedAlignment.GeometryCollection.Values
            If String.Equals(asName, loLine.Name.GetValue, OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Called through BeginInvoke after a region rename; it resizes only the Name column.
    ''' </summary>
    Private Sub ResizeNameColumn()
        lvRegions.AutoResizeColumn(eListViewHeader.Name, ColumnHeaderAutoResizeStyle.ColumnContent)
        lvRegions.AutoResizeColumn(eListViewHeader.Name, ColumnHeaderAutoResizeStyle.HeaderSize)
    End Sub

    ''' <summary>
    ''' Each branch assigns the file first, then the drawing, then the line, because each lookup
    ''' reads the previous selection. LoadRegions is called explicitly because the
    ''' SelectedAlignmentFile setter runs before SelectedAlignment is updated and skips the reload
    ''' when the file is unchanged.
    ''' </summary>
    Private Sub SetView()
        Select Case View
            Case eView.AlignmentFile
                ' The node name splits into parts: index 0 is the prefix, 1 is the file key, 2 is
                ' the drawing key and 3 is the line key. A line node therefore yields four parts.
                Dim lasKeys = Norrilia.Common.Utils.SplitKey(tvAlignment.SelectedNode.Name)
                SelectedAlignmentFile = CurrentProject.AlignmentFiles.Item(lasKeys(1))
                SelectedAlignment = Nothing
                SelectedLine = Nothing
                tvAlignment.ContextMenuStrip = mnuTreeViewContextDummy
                LoadRegions()
            Case eView.Alignment
                Dim lasKeys = Norrilia.Common.Utils.SplitKey(tvAlignment.SelectedNode.Name)
                SelectedAlignmentFile = CurrentProject.AlignmentFiles.Item(lasKeys(1))
                SelectedAlignment = SelectedAlignmentFile.Alignments.Item(lasKeys(2))
                SelectedLine = Nothing
                LoadRegions()
            Case eView.Line
                Dim lasKeys = Norrilia.Common.Utils.SplitKey(tvAlignment.SelectedNode.Name)
                SelectedAlignmentFile = CurrentProject.AlignmentFiles.Item(lasKeys(1))
                SelectedAlignment = SelectedAlignmentFile.Alignments.Item(lasKeys(2))
                SelectedLine = SelectedAlignment.GeometryCollection.Item(lasKeys(3))
                tvAlignment.ContextMenuStrip = mnuTreeViewContextDummy
                LoadRegions()
            Case eView.Empty
                SelectedAlignmentFile = Nothing
                SelectedAlignment = Nothing
                SelectedLine = Nothing
        End Select
        ' Runs for every view, including Empty, so the map always matches the new selection.
        DrawOverlay()
    End Sub
    ''' <summary>
    ''' File and drawing views give the map view model an AlignmentMapSource built with the
    ''' project's station interval. The line view clears that source and instead draws the line as a
    ''' polygon. Any other view only clears the source.
    ''' </summary>
    Private Sub DrawOverlay()
        Dim loSRS = ViewModel.MapVM.MapSRS
        Dim loResult As ArrayResult
        Dim loArea As PolygonVM
        Dim loFill As MapShapeFill
        Dim loAlignment As AlignmentMapSource


        ' Static items are cleared first so that a previous line outline does not remain after the
        ' selection changes.
        ViewModel.MapVM.StaticItems.Clear()
        Select Case View
            Case eView.AlignmentFile
                loAlignment = New AlignmentMapSource(SelectedAlignmentFile, CurrentProject.StationInterval)
                ViewModel.MapVM.AlignmentSource = loAlignment
            Case eView.Alignment
                loAlignment = New AlignmentMapSource(SelectedAlignment, SelectedAlignmentFile.SpatialReference, CurrentProject.StationInterval)
                ViewModel.MapVM.AlignmentSource = loAlignment
            Case eView.Line
                ViewModel.MapVM.AlignmentSource = Nothing

                ' The line's eastings and northings are projected from the file's spatial
                ' reference into the map's SRS. If the conversion does not succeed, no shape is
                ' added.
                loResult = Projection.ArrayConversion(SelectedLine.ActualEastings.GetValues, SelectedLine.ActualNorthings.GetValues, SelectedAlignmentFile.SpatialReference, loSRS)
                If loResult.Result = eConversionResult.Success Then
                    loFill = New MapShapeFill
                    ' The outline uses a 2-pixel magenta stroke.
                    loFill.StrokeThickness = 2
                    loFill.Stroke = Brushes.Magenta
                    loArea = (New PolygonVM(WpfUtils.CreateMapLocations(loResult.X, loResult.Y)))
                    loArea.ShapeFill = loFill
                    ViewModel.MapVM.StaticItems.Add(loArea)
                End If
            Case Else
                ViewModel.MapVM.AlignmentSource = Nothing
        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds the region table for SelectedAlignment; when it is Nothing, the list is left empty.
    ''' Stations and changes are shown in the project's current location unit.
    ''' </summary>
    Private Sub LoadRegions()
        Dim leUnits As eUnit
        Dim loItem As ListViewItem

        leUnits = CurrentProject.CurrentUnits.LocationUnit

        lvRegions.BeginUpdate()
        'clear the currently loaded items
        lvRegions.Items.Clear()

        'add the regions back in
        If SelectedAlignment IsNot Nothing Then
            For Each loRegion As StationRegion In SelectedAlignment.StationRegions
                loItem = New ListViewItem(loRegion.Name.GetValue)
                ' The region key is stored as the item name.
                loItem.Name = loRegion.Key
                If loRegion.IsIncreasing.GetValue Then
                    loItem.SubItems.Add(Strings.Increasing)
                Else
                    loItem.SubItems.Add(Strings.Decreasing)
                End If
                ' Stations are formatted with the project's station interval, converted to Int32
                ' for ReportUtils.ToStationString.
                loItem.SubItems.Add(ReportUtils.ToStationString(loRegion.BackStation.GetValue(leUnits), Convert.ToInt32(CurrentProject.StationInterval.GetValue)))
                loItem.SubItems.Add(ReportUtils.ToStationString(loRegion.CurrentStation.GetValue(leUnits), Convert.ToInt32(CurrentProject.StationInterval.GetValue)))
                ' The change is shown with two decimals in the current culture; for example, 12.5
                ' is shown as "12.50".
                loItem.SubItems.Add(loRegion.Change.GetValue(leUnits).ToString("f2", CultureInfo.CurrentCulture))
                lvRegions.Items.Add(loItem)
            Next
        End If

        ' The loop runs from the second-to-last column down to 0, so the zero-width sixth column
        ' keeps its width. Each column is sized to its content and then to its header.
        For liColumn As Integer = lvRegions.Columns.Count - 2 To 0 Step -1
            lvRegions.AutoResizeColumn(liColumn, ColumnHeaderAutoResizeStyle.ColumnContent)
            lvRegions.AutoResizeColumn(liColumn, ColumnHeaderAutoResizeStyle.HeaderSize)
        Next

        lvRegions.EndUpdate()
    End Sub
#End Region

#Region "Interface Overrides"
    ''' <summary>
    ''' Clears the tree, selections and view model bindings, and unsubscribes from the project's
    ''' file collection so that later additions no longer reach this control. CurrentProject itself
    ''' is kept.
    ''' </summary>
    Public Overrides Sub ClearData()
        tvAlignment.Nodes.Clear()
        SelectedLine = Nothing
        SelectedAlignment = Nothing
        SelectedAlignmentFile = Nothing
        Me.MapView.DataContext = Nothing
        ViewModel = Nothing
        If CurrentProject IsNot Nothing Then
            RemoveHandler CurrentProject.AlignmentFiles.CollectionChanged, AddressOf Alignments_CollectionChanged
        End If
    End Sub

    ''' <summary>
    ''' Hides the control and hides the map's providers.
    ''' </summary>
    Public Overrides Sub Hide()
        Visible = False
        Me.MapView.HideProviders()
    End Sub

    ''' <summary>
    ''' Adds a hidden, non-minimizable group to the first ribbon page. It attaches each popup menu
    ''' to the ribbon's bar manager so the menus can be shown, and the order of the AddItem calls
    ''' sets the order of the menu entries.
    ''' </summary>
    Public Overrides Sub Initialize(aoRibbon As DevExpress.XtraBars.Ribbon.RibbonControl)
        RibbonPageGroup.AllowMinimize = False
        RibbonPageGroup.Name = Strings.Alignment
        RibbonPageGroup.ShowCaptionButton = False
        RibbonPageGroup.Visible = False
        aoRibbon.Pages(0).Groups.Add(RibbonPageGroup)

        mnuAlignment.Manager = aoRibbon.Manager
        mnuAlignment.AddItem(mnuAlignmentRemove)
        mnuAlignment.AddItem(mnuAlignmentRename)
        mnuAlignment.AddItem(mnuAlignmentExport)

        mnuDrawing.Manager = aoRibbon.Manager
        mnuDrawing.AddItem(mnuDrawingRemove)
        mnuDrawing.AddItem(mnuDrawingRename)

        mnuObject.Manager = aoRibbon.Manager
        mnuObject.AddItem(mnuObjectRemove)
        mnuObject.AddItem(mnuObjectRename)
    End Sub

    ''' <summary>
    ''' CurrentProject must be set, because the three station column headers get the current
    ''' location unit's abbreviation appended.
    ''' </summary>
    Public Overrides Sub SetLanguage()
        'Localize Context Menu
        mnuAlignmentRemove.Caption = Strings.Remove
        mnuAlignmentRename.Caption = Strings.Rename
        mnuAlignmentExport.Caption = Strings.Export

        mnuDrawingRemove.Caption = Strings.Remove
        mnuDrawingRename.Caption = Strings.Rename

        mnuObjectRemove.Caption = Strings.Remove
        mnuObjectRename.Caption = Strings.Rename

        'region table
        lblRegions.Text = Strings.StationRegions
        lvRegions.Columns.Item(eListViewHeader.Name).Text = Strings.Name
        lvRegions.Columns.Item(eListViewHeader.Direction).Text = Strings.StationsDirection
        lvRegions.Columns.Item(eListViewHeader.Previous).Text = Strings.StationPrevious & UnitConversion.Units.Item(CurrentProject.CurrentUnits.LocationUnit).ToString(UnitFormat.Abbreviation)
        lvRegions.Columns.Item(eListViewHeader.Current).Text = Strings.StationCurrent & UnitConversion.Units.Item(CurrentProject.CurrentUnits.LocationUnit).ToString(UnitFormat.Abbreviation)
        lvRegions.Columns.Item(eListViewHeader.Change).Text = Strings.StationRegionChange & UnitConversion.Units.Item(CurrentProject.CurrentUnits.LocationUnit).ToString(UnitFormat.Abbreviation)
    End Sub

    ''' <summary>
    ''' SetView refreshes the selection state and map overlay, because UpdateData skips it while the
    ''' control is hidden.
    ''' </summary>
    Public Overrides Sub Show(aoRibbon As DevExpress.XtraBars.Ribbon.RibbonControl)
        Visible = True
        Me.MapView.ShowProviders()
        SetView()

    End Sub

    Public Overrides Sub UpdateData(ByVal aoProject As Project)
        Dim lsSelectedNodeKey As String = Nothing

        ' While Ready is False, the AfterSelect events raised by the rebuild do not call SetView.
        Ready = False

        CurrentProject = aoProject
        ' Removing the handler before adding it keeps a single subscription when the same project
        ' is passed more than once.
        RemoveHandler CurrentProject.AlignmentFiles.CollectionChanged, AddressOf Alignments_CollectionChanged
        AddHandler CurrentProject.AlignmentFiles.CollectionChanged, AddressOf Alignments_CollectionChanged

        tvAlignment.BeginUpdate()
        ' The selected node's name is remembered so that the same item can be selected again after
        ' the tree is rebuilt.
        If tvAlignment.SelectedNode IsNot Nothing Then
            lsSelectedNodeKey = tvAlignment.SelectedNode.Name
        End If
        tvAlignment.Nodes.Clear()

        For Each loAlignment In CurrentProject.AlignmentFiles
            AddAlignmentToTree(loAlignment)
        Next

        If String.IsNullOrEmpty(lsSelectedNodeKey) Then
            ' A non-zero node count is treated as True, so the first file node is selected when
            ' nothing was selected before.
            If tvAlignment.Nodes.Count Then
                tvAlignment.SelectedNode = tvAlignment.Nodes.Item(0)
            End If
        Else
            ' Find searches all levels. If the remembered item no longer exists, FirstOrDefault
            ' gives Nothing and the selection is cleared.
            tvAlignment.SelectedNode = tvAlignment.Nodes.Find(lsSelectedNodeKey, True).FirstOrDefault()
        End If
        tvAlignment.EndUpdate()

        ' The map models are always updated, but redrawing and SetView happen only when the
        ' control is visible; otherwise Show calls SetView later.
        ViewModel.MapVM.UpdateModels()
        If Visible Then
            ViewModel.MapVM.RedrawMaps()
            SetView()
        End If

        ' SetLanguage runs on each update because the column headers include the current units of
        ' the project.
        SetLanguage()
        Ready = True

    End Sub

    ''' <summary>
    ''' The view model must be an AlignmentsVM, or the CType conversion fails. The map view is bound
    ''' to its MapVM.
    ''' </summary>
    Public Overrides Sub UpdateViewModel(aoViewModel As ContentVM)
        ViewModel = CType(aoViewModel, AlignmentsVM)
        Me.MapView.DataContext = ViewModel.MapVM

    End Sub
#End Region
End Class
