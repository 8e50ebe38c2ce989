' Code-behind for a WPF view of spot tests that shows a grid, a chart and a map, and keeps its
' DataContext as a SpotTestsVM. When the DataContext changes, the view unhooks and re-hooks the
' chart toolbar's save events, so the chart is exported as a PNG to the clipboard or to a file.
' The paste handlers call the view model's clipboard paste methods and report the returned count
' in a message box. The remove handler deletes rows and then reselects a row, and the copy
' handlers build tab-separated text from the selected group. Except for the axis and DataContext
' handlers, the handlers expect ViewModel to be set already.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Media.Imaging
Imports Norrilia.Languages

Public NotInheritable Class SpotTestsV

    ''' <summary>
    ''' Typed copy of the DataContext. It is kept so that handlers can be detached from the same
    ''' view model they were attached to.
    ''' </summary>
    Private Property ViewModel As SpotTestsVM

    ''' <summary>
    ''' The old view model's toolbar events are detached first; otherwise they would keep calling
    ''' this view's export handlers after the context moved on. A DataContext that is not a
    ''' SpotTestsVM leaves ViewModel as Nothing, and no handlers are attached.
    ''' </summary>
    Private Sub SpotTestsV_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        If ViewModel IsNot Nothing Then
            RemoveHandler ViewModel.ChartToolbarVM.SaveToClipboardClicked, AddressOf ChartToClipboardHandler
            RemoveHandler ViewModel.ChartToolbarVM.SaveToFileClicked, AddressOf ChartToFileHandler
        End If

        ViewModel = TryCast(DataContext, SpotTestsVM)

        If ViewModel IsNot Nothing Then
            AddHandler ViewModel.ChartToolbarVM.SaveToClipboardClicked, AddressOf ChartToClipboardHandler
            AddHandler ViewModel.ChartToolbarVM.SaveToFileClicked, AddressOf ChartToFileHandler
        End If
    End Sub

    ''' <summary>
    ''' Passes the axis's actual major step to the chart so it can update the Y axis format. The
    ''' call is ignored when the sender is not a LinearAxis or there is no view model.
    ''' </summary>
    Private Sub YAxisMajorStepChangedHandler(sender As Object, e As EventArgs)
        Dim loAxis = TryCast(sender, Telerik.Windows.Controls.ChartView.LinearAxis)

        If loAxis Is Nothing Then
            Exit Sub
        End If

        If ViewModel Is Nothing Then
            Exit Sub
        End If

        ViewModel.Chart.UpdateYAxisFormat(loAxis.ActualMajorStep)
    End Sub

    ''' <summary>
    ''' The returned count chooses the message: exactly 1 uses the singular text, and any other
    ''' value, 0 included, is formatted into the plural text; for example, 3 shows SpotTestsAdded
    ''' with "3".
    ''' </summary>
    Public Sub PasteLocationsReplace_Click()
        Dim liRetVal = ViewModel.PasteFromClipboardReplace()

        If liRetVal = 1 Then
            MessageBox.Show(Strings.SpotTestAdded, Strings.AppName, MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            MessageBox.Show(String.Format(CultureInfo.CurrentCulture, Strings.SpotTestsAdded, liRetVal.ToString(CultureInfo.CurrentCulture)), Strings.AppName, MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    ''' <summary>
    ''' Same as the replace paste, but the view model adds the pasted spot tests instead of
    ''' replacing the current ones.
    ''' </summary>
    Public Sub PasteLocationsAdd_Click()
        Dim liRetVal = ViewModel.PasteFromClipboardAdd()

        If liRetVal = 1 Then
            MessageBox.Show(Strings.SpotTestAdded, Strings.AppName, MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            MessageBox.Show(String.Format(CultureInfo.CurrentCulture, Strings.SpotTestsAdded, liRetVal.ToString(CultureInfo.CurrentCulture)), Strings.AppName, MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    ''' <summary>
    ''' An empty selected group is pasted into with Add and no prompt, since there is nothing to
    ''' replace.
    ''' </summary>
    Public Sub PasteLocations_Click()
        Dim liRetVal As Integer

        If ViewModel.SelectedGroup.Items.Count = 0 Then
            liRetVal = ViewModel.PasteFromClipboardAdd()
        Else
            Dim btnReplace As New Ookii.Dialogs.Wpf.TaskDialogButton(Strings.Replace)

            Dim btnAdd As New Ookii.Dialogs.Wpf.TaskDialogButton(Strings.Add)

            Dim btnCancel As New Ookii.Dialogs.Wpf.TaskDialogButton(Strings.Cancel)

            Using dlg = New Ookii.Dialogs.Wpf.TaskDialog With {
                .WindowTitle = Strings.AppName,
                .MainInstruction = "Paste spot tests from Clipboard",
                .Content = Strings.ReplaceSpotTests
            }
                dlg.Buttons.Add(btnReplace)
                dlg.Buttons.Add(btnAdd)
                dlg.Buttons.Add(btnCancel)

                ' Cancel returns without a message. A result that matches none of the three
                ' buttons leaves liRetVal at 0, so the plural message then reports 0.
                Dim loResult = dlg.ShowDialog()

                If loResult Is btnReplace Then
                    liRetVal = ViewModel.PasteFromClipboardReplace()
                ElseIf loResult Is btnAdd Then
                    liRetVal = ViewModel.PasteFromClipboardAdd()
                ElseIf loResult Is btnCancel Then
                    Exit Sub
                End If
            End Using
        End If

        If liRetVal = 1 Then
            MessageBox.Show(Strings.SpotTestAdded, Strings.AppName, MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            MessageBox.Show(String.Format(CultureInfo.CurrentCulture, Strings.SpotTestsAdded, liRetVal.ToString(CultureInfo.CurrentCulture)), Strings.AppName, MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    ''' <summary>
    ''' With no grid rows selected, the view model's current spot test is removed. Otherwise the
    ''' selected rows are removed, walking from the last index down so lower indices stay valid if
    ''' the collection shrinks during removal.
    ''' </summary>
    Public Sub Remove_Click()
        Dim liSelectedIndex As Integer

        If grdItems.SelectedItems.Count = 0 Then
            liSelectedIndex = grdItems.Items.IndexOf(ViewModel.SelectedSpotTest)
            ViewModel.Remove(ViewModel.SelectedSpotTest)
        Else
            liSelectedIndex = grdItems.SelectedIndex

            For liIndex = grdItems.SelectedItems.Count - 1 To 0 Step -1
                ViewModel.Remove(DirectCast(grdItems.SelectedItems(liIndex), SpotTestVM))
            Next
        End If

        ' Reselects whatever row now sits at the old index, so the following item moves into
        ' place: removing row 2 of 5 selects the former row 3. When the last row was removed, the
        ' index is out of range and the selection is not set.
        If liSelectedIndex >= 0 AndAlso liSelectedIndex < ViewModel.SelectedGroup.Items.Count Then
            ViewModel.SelectedSpotTest = DirectCast(grdItems.Items(liSelectedIndex), SpotTestVM)
        End If
    End Sub

    Public Sub grdItems_CopyWithHeaders()
        CopyGridToClipboard(True)
    End Sub

    Public Sub grdItems_CopyWithoutHeaders()
        CopyGridToClipboard(False)
    End Sub

    ''' <summary>
    ''' The chart is rendered as PNG into memory and handed to the clipboard helper before the
    ''' stream is disposed.
    ''' </summary>
    Private Sub ChartToClipboardHandler()
        Using loImageStream As New System.IO.MemoryStream
            chartTrials.ExportToImage(loImageStream, New System.Windows.Media.Imaging.PngBitmapEncoder)

            WpfUtils.ImageStreamToClipboard(loImageStream)
        End Using
    End Sub

    ''' <summary>
    ''' Writes the PNG directly to the path carried by the toolbar's save event.
    ''' </summary>
    Private Sub ChartToFileHandler(asTargetFile As String)
        chartTrials.ExportToImage(asTargetFile, New System.Windows.Media.Imaging.PngBitmapEncoder)
    End Sub

    ''' <summary>
    ''' Subscribing to DataContextChanged here is what wires the toolbar events each time a view
    ''' model is assigned.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        AddHandler Me.DataContextChanged, AddressOf SpotTestsV_DataContextChanged
    End Sub


    ''' <summary>
    ''' Builds tab-separated text from every item in the selected group, not only the selected rows.
    ''' An optional header line comes first, then one line per item, and the fixed field order below
    ''' is what lines up under the visible column headers.
    ''' </summary>
    Private Sub CopyGridToClipboard(abIncludeHeaders As Boolean)
        Dim loSb As New System.Text.StringBuilder

        If abIncludeHeaders = True Then
            Dim loColumnHeaders As New List(Of String)

            ' Only visible columns get a header, and the rows below leave out the same fields.
            For Each loColumn As DataGridColumn In grdItems.Columns
                If loColumn.Visibility = Visibility.Visible Then
                    loColumnHeaders.Add(loColumn.Header.ToString)
                End If
            Next
            loSb.Append(String.Join(vbTab, loColumnHeaders.ToArray))
        End If

        ' The header line gets a line break only when item rows follow, so a headers-only copy has
        ' no trailing newline; each item row ends with one.
        If ViewModel.SelectedGroup.Items.Count > 0 Then
            If abIncludeHeaders = True Then
                loSb.AppendLine()
            End If

            For Each loItem As SpotTestVM In ViewModel.SelectedGroup.Items
                loSb.Append(loItem.Name)
                loSb.Append(ControlChars.Tab)
                loSb.Append(loItem.Timestamp.ToString(CultureInfo.CurrentCulture))
                ' The pass field and its tab appear only when the Pass column is shown, as its
                ' header does; like every other optional field it stays empty when not set.
                If ViewModel.SelectedGroup.PassVisibility = Visibility.Visible Then
                    loSb.Append(ControlChars.Tab)
                    If loItem.PassNumber IsNot Nothing Then
                        loSb.Append(loItem.PassNumber.Text)
                    End If
                End If
                loSb.Append(ControlChars.Tab)
                ' Northing and Easting use the view model's NumberFormat with the current culture,
                ' so the copied text matches the number format set on the view model.
                loSb.Append(loItem.Northing.ToString(ViewModel.NumberFormat, CultureInfo.CurrentCulture))
                loSb.Append(ControlChars.Tab)
                loSb.Append(loItem.Easting.ToString(ViewModel.NumberFormat, CultureInfo.CurrentCulture))
                loSb.Append(ControlChars.Tab)
                If loItem.TestType IsNot Nothing Then
                    loSb.Append(loItem.TestType.Text)
                End If
                loSb.Append(ControlChars.Tab)
                loSb.Append(loItem.Value)
                loSb.Append(ControlChars.Tab)
                loSb.Append(loItem.ValueUnit)
                loSb.Append(ControlChars.Tab)
                If loItem.SelectedAlignmentFileVM IsNot Nothing Then
                    loSb.Append(loItem.SelectedAlignmentFileVM.Text)
                End If
                loSb.Append(ControlChars.Tab)
                If loItem.SelectedAlignmentVM IsNot Nothing Then
                    loSb.Append(loItem.SelectedAlignmentVM.Text)
                End If
                loSb.Append(ControlChars.Tab)
                If loItem.SelectedLineVM IsNot Nothing Then
                    loSb.Append(loItem.SelectedLineVM.Text)
                End If
                loSb.Append(ControlChars.Tab)
                If loItem.SelectedStationAlignmentFileVM IsNot Nothing Then
                    loSb.Append(loItem.SelectedStationAlignmentFileVM.Text)
                End If
                loSb.Append(ControlChars.Tab)
                If loItem.SelectedStationAlignmentVM IsNot Nothing Then
                    loSb.Append(loItem.SelectedStationAlignmentVM.Text)
                End If
                loSb.Append(ControlChars.Tab)
                If loItem.StationRegion IsNot Nothing Then
                    loSb.Append(loItem.StationRegion.Text)
                End If
                loSb.Append(ControlChars.Tab)
                loSb.Append(loItem.StationValue)
                loSb.Append(ControlChars.Tab)
                loSb.Append(loItem.StationOffset)
                loSb.AppendLine()
            Next
        End If

        ' SetDataObject with True asks for the data to stay on the clipboard after the application
        ' exits. Any exception, such as the clipboard being held by another process, is caught and
        ' ignored.
        Try
            Clipboard.SetDataObject(loSb.ToString, True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to the map control to show its provider list; HideMapProviders below is its
    ''' counterpart.
    ''' </summary>
    Public Sub ShowMapProviders()
        MapView.ShowProviders()
    End Sub

    Public Sub HideMapProviders()
        MapView.HideProviders()
    End Sub

End Class
