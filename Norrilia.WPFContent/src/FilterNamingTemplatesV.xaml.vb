' Code-behind for the filter naming templates view. It keeps a typed reference to whatever
' FilterNamingTemplatesVM is the DataContext and uses it from its handlers. It runs open and save
' dialogs that start in Workspace.DialogPath and hands the chosen file to the view model's import
' or export. It also makes a right-click select the clicked tree item.
Imports System.Windows
Imports System.Windows.Input
Imports Telerik.Windows.Controls
Imports Norrilia.Common

Partial Public Class FilterNamingTemplatesV

#Region " Properties "

#Region " Private "

    Private Property ViewModel As FilterNamingTemplatesVM

#End Region 'Private

#End Region 'Properties

#Region " Operations "

    Public Sub New()
        ' MUST Call InitializeComponent 
        InitializeComponent()

        AddHandler DataContextChanged, AddressOf FilterNamingTemplatesV_DataContextChanged

    End Sub

    Private Sub FilterNamingTemplatesV_DataContextChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
        ' TryCast yields Nothing when the DataContext is some other type.
        ViewModel = TryCast(DataContext, FilterNamingTemplatesVM)
    End Sub

    Private Sub Import_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim dialog As Microsoft.Win32.OpenFileDialog

        dialog = New Microsoft.Win32.OpenFileDialog()
        dialog.DefaultExt = ".xml"
        dialog.Filter = "XML Files|*.xml"
        dialog.InitialDirectory = Workspace.DialogPath

        ' ShowDialog returns a nullable Boolean, and only True proceeds; the folder is remembered
        ' only after an import.
        If (dialog.ShowDialog()) Then
            ViewModel.Import_Execute(dialog.FileName)
            Workspace.DialogPath = IO.Path.GetDirectoryName(dialog.FileName)
        End If
    End Sub

    Private Sub Export_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim dialog As Microsoft.Win32.SaveFileDialog

        dialog = New Microsoft.Win32.SaveFileDialog()
        dialog.DefaultExt = ".xml"
        dialog.Filter = "XML Files|*.xml"
        dialog.InitialDirectory = Workspace.DialogPath
        dialog.FileName = "Norrilia Settings.xml"

        If (dialog.ShowDialog()) Then
            ViewModel.Export_Execute(dialog.FileName)
        End If
    End Sub

    ''' <summary>
    ''' Deselects the previously selected template when a different item is clicked, then selects
    ''' and focuses the clicked item so its commands apply to it; Handled stops further processing
    ''' of the press.
    ''' </summary>
    Private Sub TreeViewItem_MouseRightButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim loTreeViewItem As RadTreeViewItem = DirectCast(sender, RadTreeViewItem)

        If Not (ViewModel.SelectedTemplate Is Nothing) AndAlso (Not (ViewModel.SelectedTemplate Is loTreeViewItem.Item)) Then
            ViewModel.SelectedTemplate.IsSelected = False
        End If

        loTreeViewItem.IsSelected = True

        loTreeViewItem.Focus()

        e.Handled = True

    End Sub

#End Region 'Operations

End Class
