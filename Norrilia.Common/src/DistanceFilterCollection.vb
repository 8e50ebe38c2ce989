' Holds distance filters keyed by their Key and applies them one after another, each narrowing
' what the previous one kept, so a point survives only if it passes every filter. The overridden
' insert, remove, set and clear steps keep each member's PropertyChanged wired to
' Item_PropertyChanged. They also raise ItemAdded and ItemRemoved for listeners, while
' Item_PropertyChanged raises ItemChanged. Filtering reads the view's distance values once and
' converts each filter's bounds into the unit those values carry.
Imports LORDATIX.Collections
Imports Norrilia.Readers

''' -----------------------------------------------------------------------------------------------------------
''' <summary>
'''    Contains a collection of <see cref="DistanceFilter">DistanceFilters</see></summary>
''' -----------------------------------------------------------------------------------------------------------

Public NotInheritable Class DistanceFilterCollection
    Inherits System.Collections.ObjectModel.KeyedCollection(Of String, DistanceFilter)
    Implements IFilter

    ''' <summary>
    ''' ItemRemoved carries the key of the removed filter. ItemAdded and ItemChanged carry nothing,
    ''' and ItemChanged fires for any property change of any member.
    ''' </summary>
    Public Event ItemAdded()
    Public Event ItemChanged()
    Public Event ItemRemoved(ByVal asKey As String)

    Private Sub Item_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        '
        RaiseEvent ItemChanged()

    End Sub


    Protected Overrides Function GetKeyForItem(ByVal item As DistanceFilter) As String
        If item Is Nothing Then Throw New ArgumentNullException("item")
        Return item.Key
    End Function

    ''' <summary>
    ''' The handler is attached before the base insert, and ItemAdded is raised only after it, so
    ''' listeners already find the new item in the collection.
    ''' </summary>
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As DistanceFilter)
        '
        If item Is Nothing Then Throw New ArgumentNullException("item")
        AddHandler item.PropertyChanged, AddressOf Me.Item_PropertyChanged
        MyBase.InsertItem(index, item)
        RaiseEvent ItemAdded()
        '
    End Sub
    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        '
        Dim lsKey As String = Me.Item(index).Key
        RemoveHandler Me.Item(index).PropertyChanged, AddressOf Me.Item_PropertyChanged
        MyBase.RemoveItem(index)
        RaiseEvent ItemRemoved(lsKey)
        '
    End Sub
    ''' <summary>
    ''' A replacement is reported as a removal of the old key followed by an addition, and the
    ''' handler is moved from the old item to the new one.
    ''' </summary>
    Protected Overrides Sub SetItem(ByVal index As Integer, ByVal item As DistanceFilter)
        '
        Dim loOld As DistanceFilter = Me.Item(index)
        MyBase.SetItem(index, item)
        RemoveHandler loOld.PropertyChanged, AddressOf Me.Item_PropertyChanged
        AddHandler item.PropertyChanged, AddressOf Me.Item_PropertyChanged
        RaiseEvent ItemRemoved(loOld.Key)
        RaiseEvent ItemAdded()
        '
    End Sub
    Protected Overrides Sub ClearItems()
        '
        Dim loKeys As New System.Collections.Generic.List(Of String)
        For Each loItem As DistanceFilter In Me
            RemoveHandler loItem.PropertyChanged, AddressOf Me.Item_PropertyChanged
            loKeys.Add(loItem.Key)
        Next
        MyBase.ClearItems()
        For Each lsRemovedKey As String In loKeys
            RaiseEvent ItemRemoved(lsRemovedKey)
        Next
        '
    End Sub

    Friend Function Filter(aoView As MachineDataView, aoMatchedIndexes As LORDATIX.Collections.FixedList(Of Integer),
                           aoFilterInputs As FilterInputs) As Boolean

        If aoView Is Nothing Then Throw New ArgumentNullException("aoView")
        If aoMatchedIndexes Is Nothing Then Throw New ArgumentNullException("aoMatchedIndexes")

        Dim lfValue As Single
        Dim laValues() As Single
        ' laMatches holds the view indexes to test, and laValues is read at those index values;
        ' Item2 of the distance data gives the unit the values are in.
        Dim laMatches() As Integer = aoView.GetIndex(aoMatchedIndexes.AsSegment()).Array
        Dim loUnitVal = aoView.GetDataSingle(eDataSource.Distance)
        laValues = loUnitVal.Item1

        For Each loFilter As DistanceFilter In Me
            ' The list is rebuilt from laMatches for each filter. A filter with neither bound
            ' switched on adds nothing, so the list is left empty.
            aoMatchedIndexes.Clear()
            ' The bounds are converted to the unit of the distance data so that they compare
            ' directly with laValues.
            Dim lfMin As Single = loFilter.MinValue.GetValue(loUnitVal.Item2)
            Dim lfMax As Single = loFilter.MaxValue.GetValue(loUnitVal.Item2)
            ' Exclusion keeps values strictly outside the bounds, while inclusion keeps values
            ' inside them, with the bounds themselves included. Example: with min 5, max 20 and
            ' values 4, 5, 20, 21, inclusion keeps 5 and 20, and exclusion keeps 4 and 21.
            If loFilter.Exclusion.GetValue Then
                If loFilter.UseMinValue.GetValue AndAlso loFilter.UseMaxValue.GetValue Then
                    For lj As Integer = 0 To laMatches.Length - 1
                        lfValue = laValues(laMatches(lj))
                        If lfValue < lfMin OrElse lfValue > lfMax Then aoMatchedIndexes.UnsafeAdd(laMatches(lj))
                    Next

                ElseIf loFilter.UseMinValue.GetValue AndAlso Not loFilter.UseMaxValue.GetValue Then
                    For lj As Integer = 0 To laMatches.Length - 1
                        lfValue = laValues(laMatches(lj))
                        If lfValue < lfMin Then aoMatchedIndexes.UnsafeAdd(laMatches(lj))
                    Next

                ElseIf Not loFilter.UseMinValue.GetValue AndAlso loFilter.UseMaxValue.GetValue Then
                    For lj As Integer = 0 To laMatches.Length - 1
                        lfValue = laValues(laMatches(lj))
                        If lfValue > lfMax Then aoMatchedIndexes.UnsafeAdd(laMatches(lj))
                    Next
                End If
            Else
                If loFilter.UseMinValue.GetValue AndAlso loFilter.UseMaxValue.GetValue Then
                    For lj As Integer = 0 To laMatches.Length - 1
                        lfValue = laValues(laMatches(lj))
                        If lfValue >= lfMin AndAlso lfValue <= lfMax Then aoMatchedIndexes.UnsafeAdd(laMatches(lj))
                    Next

                ElseIf loFilter.UseMinValue.GetValue AndAlso Not loFilter.UseMaxValue.GetValue Then
                    For lj As Integer = 0 To laMatches.Length - 1
                        lfValue = laValues(laMatches(lj))

                        If lfValue >= lfMin Then aoMatchedIndexes.UnsafeAdd(laMatches(lj))
                    Next

                ElseIf Not loFilter.UseMinValue.GetValue AndAlso loFilter.UseMaxValue.GetValue Then
                    For lj As Integer = 0 To laMatches.Length - 1
                        lfValue = laValues(laMatches(lj))

                        If lfValue <= lfMax Then aoMatchedIndexes.UnsafeAdd(laMatches(lj))
                    Next
                End If
            End If
            ' The survivors become the input of the next filter, which gives the
            ' all-filters-must-pass result. With no filters in the collection, the list is left as
            ' it was passed in.
            laMatches = aoMatchedIndexes.ToArray()
        Next

        Return True

    End Function

    ''' <summary>
    ''' Explicit IFilter implementation that forwards to Filter unchanged.
    ''' </summary>
    Private Function IFilter_Filter(aoView As MachineDataView, aoMatchedIndexes As LORDATIX.Collections.FixedList(Of Integer), aoFilterInputs As FilterInputs) As Boolean Implements IFilter.Filter
        Return Me.Filter(aoView, aoMatchedIndexes, aoFilterInputs)
    End Function
End Class
