Imports System.Windows
Imports System.Windows.Controls
Imports LORDATIX

''' <summary>
''' Interaction logic for AnalysisDataLotTemperatureV.xaml
''' </summary>
Public NotInheritable Class AnalysisDataLotTemperatureV

	Private Sub DataGrid_AutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs)
		Dim loDataGrid As DataGrid = TryCast(sender, DataGrid)
		If loDataGrid IsNot Nothing Then
			Dim liView As DataView = TryCast(loDataGrid.ItemsSource, DataView)
			If liView IsNot Nothing Then
				Dim loColumn As DataGridTextColumn = DirectCast(e.Column, DataGridTextColumn)

				' The column is found by the generated property name, so the header text and the
				' format come from the DataTable schema, not from the view.
				Dim loOrgColumn As DataColumn = liView.Table.Columns(e.PropertyName)
				e.Column.Header = loOrgColumn.Caption

				If e.PropertyType IsNot GetType(String) Then
					loColumn.ElementStyle = DirectCast(FindResource("NumericDataGridCellStyle"), Style)

					Dim lsFormat As String = CStr(loOrgColumn.ExtendedProperties("format"))
					If lsFormat.IsNotEmpty Then
						loColumn.Binding.StringFormat = lsFormat
					End If
				End If
			End If
		End If
	End Sub

End Class
