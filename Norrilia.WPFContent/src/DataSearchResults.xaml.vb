Imports System.Windows.Controls
Imports System.IO
Imports System.Globalization
Imports GalaSoft.MvvmLight.CommandWpf
Imports System.Windows
Imports LORDATIX

''' <summary>
''' Interaction logic for DataSearchResults.xaml
''' </summary>
Partial Public NotInheritable Class DataSearchResults
  Inherits UserControl

  Private Property ViewModel As SearchResultTable
  Public Property GridCopy As RelayCommand
  Private Function GridCopy_CanExecute() As Boolean
    Return ViewModel?.Table.Rows.Count > 0
  End Function
  Private Sub GridCopy_Execute()
    Using writer As TextWriter = New StringWriter(CultureInfo.CurrentCulture)
      ' The whole default view is written out, so any sorting or filtering on that view is carried
      ' into the copied text.
      WpfUtils.SaveDataViewToStream(ViewModel?.Table.DefaultView, writer)
      Dim Data As String = writer.ToString()
      If String.IsNullOrEmpty(Data) Then
        ' Empty output clears the clipboard, so old contents are not pasted by mistake.
        Clipboard.Clear()
      Else
        Try
          ' Passing True keeps the text on the clipboard after the application exits.
          Clipboard.SetDataObject(Data, True)
        Catch ex As Exception
          ' Let the user know the copy did not reach the clipboard.
          MessageBox.Show(ex.Message, String.Empty, MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
      End If
    End Using
  End Sub

  Public Sub New()
    ' The command is built before InitializeComponent so it already exists while the XAML is being
    ' loaded.
    GridCopy = New RelayCommand(AddressOf GridCopy_Execute, AddressOf GridCopy_CanExecute, False)
    InitializeComponent()
    AddHandler DataContextChanged, AddressOf DataContextChangedHandler
  End Sub

  Private Sub DataContextChangedHandler(sender As Object, e As DependencyPropertyChangedEventArgs)
    ViewModel = TryCast(e.NewValue, SearchResultTable)
  End Sub

  Private Sub DataGrid_AutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs)
    If ViewModel Is Nothing Then Return
    Dim gridColumn As DataGridTextColumn = TryCast(e.Column, DataGridTextColumn)
    If gridColumn Is Nothing Then Return
    Dim tableColumn = ViewModel.Table.Columns(e.PropertyName)
    e.Column.Header = tableColumn.Caption
    ' The column's "format" extended property holds an optional format string.
    Dim format As String = CStr(tableColumn.ExtendedProperties("format"))
    ' String columns get the text cell style and no format; every other type gets the format, if
    ' one is set, plus the number cell style.
    If (tableColumn.DataType Is GetType(String)) Then
      gridColumn.CellStyle = CType(TryFindResource("DataGridCellText"), Style)
    Else
      If format.IsNotEmpty Then gridColumn.Binding.StringFormat = format
      gridColumn.CellStyle = CType(TryFindResource("DataGridCellNumber"), Style)
    End If
  End Sub
End Class
