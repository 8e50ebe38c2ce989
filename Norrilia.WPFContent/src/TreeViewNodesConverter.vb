' Multi-value converter that wraps a list of tree nodes in a new ListCollectionView on every call.
' values(0) must be an IList and values(1) a Boolean. When the Boolean is True, the view is sorted
' ascending by each item's Text with live sorting on, so items re-order as their text changes.
Imports System.Windows.Data
Imports System.ComponentModel

Public Class TreeViewNodesConverter
    Implements IMultiValueConverter

    Public Function Convert(values As Object(), targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim loColl As IList = CType(values(0), IList)
        Dim lvCollView As New ListCollectionView(loColl)
        If DirectCast(values(1), Boolean) Then
            lvCollView.IsLiveSorting = True
            Dim sorting As New SortDescription("Text", ListSortDirection.Ascending)
            lvCollView.SortDescriptions.Add(sorting)
        End If
        Return lvCollView
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        ' Converting back is not supported, so the binding only works one way.
        Return Nothing
    End Function
End Class
