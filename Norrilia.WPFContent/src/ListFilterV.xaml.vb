' Code-behind for the list filter view that makes the space key toggle the check boxes of all
' selected list items at once, for whichever byte or integer filter view model is the DataContext.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports LORDATIX.UI.Win

''' <summary>
''' Interaction logic for ListFilterV.xaml
''' </summary>
Partial Public NotInheritable Class ListFilterV

  Inherits UserControl


#Region "Properties"

  Private Property ViewModelByte As ListFilterByteVM

  Private Property ViewModelInt32 As ListFilterInt32VM

#End Region

#Region "Constructor"

  Public Sub New()

    Me.InitializeComponent()
  End Sub

#End Region


#Region "Event Handler"

  Private Sub ListFilterV_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
    ' A byte view model takes precedence; the integer one is looked up only when the context is
    ' not a byte view model.
    ViewModelByte = TryCast(DataContext, ListFilterByteVM)
    If ViewModelByte Is Nothing Then
      ViewModelInt32 = TryCast(DataContext, ListFilterInt32VM)
    End If
  End Sub


  Private Sub ListBox_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
    ' Marking the key handled stops the list box's own space handling. If any selected item is
    ' unchecked, all selected items become checked, otherwise all are unchecked: selected items on
    ' and off both become on, and a second press turns both off.
    If e.Key = Input.Key.Space Then
      e.Handled = True
      If ViewModelByte IsNot Nothing Then
        Dim setVal = ViewModelByte.Items.Any(Function(item) item.IsSelected AndAlso Not item.Checked)
        For Each li In ViewModelByte.Items
          If li.IsSelected Then
            li.Checked = setVal
          End If
        Next

      ElseIf ViewModelInt32 IsNot Nothing Then
        Dim setVal = ViewModelInt32.Items.Any(Function(item) item.IsSelected AndAlso Not item.Checked)
        For Each li In ViewModelInt32.Items
          If li.IsSelected Then
            li.Checked = setVal
          End If
        Next
      End If
    End If
  End Sub

#End Region

End Class
