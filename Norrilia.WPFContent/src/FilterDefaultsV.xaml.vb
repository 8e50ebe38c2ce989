' Code-behind for a filter tree view that tracks whichever FilterDefaultsVM is its DataContext. It
' runs file dialogs for XML import and export through that view model. It also handles Telerik
' tree item selection, context menus and in-place editing. When the view model raises
' EditSelected, the matching node is scrolled into view and focused, then put into edit mode on a
' later dispatcher pass.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Partial Public NotInheritable Class FilterDefaultsV : Inherits UserControl

    Private Const csName As String = "FilterDefaultsV"

    Private Property ViewModel As FilterDefaultsVM

    Private Sub ViewDataContextChangedHandler(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        ' The old view model is unhooked before the new one is hooked, so a replaced DataContext
        ' no longer drives this view and no handler is added twice.
        If Me.ViewModel IsNot Nothing Then
            RemoveHandler Me.ViewModel.EditSelected, AddressOf Me.ViewModel_EditSelected
        End If
        Me.ViewModel = TryCast(Me.DataContext, FilterDefaultsVM)
        If Me.ViewModel IsNot Nothing Then
            AddHandler Me.ViewModel.EditSelected, AddressOf Me.ViewModel_EditSelected
        End If
    End Sub

    Private Sub Import_Click(sender As Object, e As RoutedEventArgs)
        Dim loDlg As New Microsoft.Win32.OpenFileDialog

        loDlg.DefaultExt = ".xml"
        loDlg.Filter = "XML Files|*.xml"
        loDlg.InitialDirectory = Norrilia.Common.Workspace.DialogPath

        If loDlg.ShowDialog() Then
            ' The chosen folder is stored even if the import then fails, so the next dialog opens
            ' there.
            Common.Workspace.DialogPath = IO.Path.GetDirectoryName(loDlg.FileName)

            If Not ViewModel.Import_Execute(loDlg.FileName) Then
                MessageBox.Show("Error importing file.", Languages.Strings.AppName, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        End If
    End Sub

    Private Sub Export_Click(sender As Object, e As RoutedEventArgs)
        Dim loDlg As New Microsoft.Win32.SaveFileDialog

        loDlg.DefaultExt = ".xml"
        loDlg.Filter = "XML Files|*.xml"
        loDlg.InitialDirectory = Norrilia.Common.Workspace.DialogPath

        If loDlg.ShowDialog() Then
            ViewModel.Export_Execute(loDlg.FileName)
            Common.Workspace.DialogPath = IO.Path.GetDirectoryName(loDlg.FileName)
        End If
    End Sub

    Private Sub RadTreeViewItem_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)
        Dim lvControl = TryCast(e.Source, ContentControl)
        If lvControl IsNot Nothing Then
            Dim lvVM As TreeNodeVMBase = TryCast(lvControl.Content, TreeNodeVMBase)
            ' If the content is not a TreeNodeVMBase, the comparison yields Nothing, which If
            ' treats as False, so the menu still opens. Only a node with zero item commands has
            ' its empty menu suppressed.
            If lvVM?.ItemCommands.Count = 0 Then
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub TreeViewItem_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim tvItem As Telerik.Windows.Controls.RadTreeViewItem = CType(sender, Telerik.Windows.Controls.RadTreeViewItem)
        ' Selecting and focusing the item on right-click makes the node under the pointer the
        ' current item before its context menu opens.
        tvItem.IsSelected = True
        tvItem.Focus()
        e.Handled = True
    End Sub

    Private Sub ViewModel_EditSelected(ByVal sender As WPFContent.TreeNodeVMBase, e As EventArgs)
        If sender IsNot Nothing Then
            Dim lsPath As String = sender.GetPath()
            ' Bringing the path into view first lets the tree create the item's container, which
            ' ContainerFromItemRecursive then looks up.
            Me.tvFilters.BringPathIntoView(lsPath)

            Dim loItem As Telerik.Windows.Controls.RadTreeViewItem = Me.tvFilters.ContainerFromItemRecursive(sender)
            If loItem IsNot Nothing Then
                loItem.Focus()
                ' BeginEdit is queued at ContextIdle so that it runs after pending focus and
                ' layout work has finished.
                Application.Current.Dispatcher.BeginInvoke(
                    New System.Action(Sub()
                                          System.Diagnostics.Debug.Print(csName & " beginEdit.")
                                          loItem.BeginEdit()
                                      End Sub), DispatcherPriority.ContextIdle)
            End If
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
        AddHandler Me.DataContextChanged, AddressOf ViewDataContextChangedHandler
    End Sub

End Class
