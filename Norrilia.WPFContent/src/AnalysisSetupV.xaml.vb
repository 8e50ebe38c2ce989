Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports Telerik.Windows.Controls

''' <summary>
''' WPF only
''' Interaction logic for AnalysisSetupV.xaml
''' </summary>
Public NotInheritable Class AnalysisSetupV : Inherits UserControl
    Private Property ViewModel As AnalysisSetupVM

    Public Sub New()
        InitializeComponent()
        AddHandler Me.DataContextChanged, AddressOf DataContextChangedEventHandler
    End Sub

    Private Sub DataContextChangedEventHandler(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs)
        ' ViewModel is Nothing when the DataContext is not an AnalysisSetupVM.
        Me.ViewModel = TryCast(Me.DataContext, AnalysisSetupVM)
    End Sub

    Private Sub TreeView_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        'http://social.msdn.microsoft.com/Forums/en-US/wpf/thread/ecdb2137-c954-459d-b970-2e561b86c3f4
        'OR
        'QUESTION: Can you move the below line into the ViewModel?  (https://stackoverflow.com/questions/7226922/why-property-change-for-treeviewitem-doesnt-trigger-on-spacebar-click)
        'Yes, but i think something better is to add a CheckBox to the TreeViewItem style, so you will get
        'the check/uncheck action by clicking the checkbox with the mouse.
        If Me.ViewModel.SelectedNode IsNot Nothing AndAlso Me.ViewModel.SelectedNode.CheckboxIsEnabled AndAlso e.Key = Input.Key.Space Then
            Me.ViewModel.SelectedNode.IsChecked = Not Me.ViewModel.SelectedNode.IsChecked
        End If
    End Sub

End Class
