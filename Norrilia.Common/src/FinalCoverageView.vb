Imports System.Collections.ObjectModel
Imports LORDATIX.Collections
Imports LORDATIX.Properties
Imports Norrilia.Readers

''' <summary>
''' A view that mimics the final coverage of the map calculation process.
''' </summary>
''' <remarks>This is an all passes coverage where the coverage or ground speed change percent changes was calculated
''' over 20 passes and then a general filter was applied to include only locations that have a pass count.</remarks>
Public NotInheritable Class FinalCoverageView
    Inherits MachineDataView


#Region " Constructors "

    ''' <summary>
    ''' Creates a final coverage view from the specified map calculation view.
    ''' </summary>
    ''' <param name="aoView"></param>
    ''' <remarks></remarks>
    Public Sub New(aoView As MachineDataView)
        ' The base constructor call must come first, so the coverage type of aoView is checked
        ' only after the base view is set up.
        MyBase.New(aoView, eCoverageType.All)

        If (aoView.CoverageType <> eCoverageType.All) Then Throw New ArgumentException("aoView must be for all passes.")

        ' Builds an unfiltered final coverage from the whole filtered index; the filtering
        ' constructor rebuilds it in Process.
        CreateFinalCoverage(aoView.GetIndex(DataViewIndex.Filtered))
    End Sub

    ''' <summary>
    ''' Applies filters to final coverage.
    ''' </summary>
    ''' <param name="aoView"></param>
    ''' <param name="aoFilters"></param>
    ''' <remarks></remarks>
    Public Sub New(aoView As FinalCoverageView, aoFilters As CombinedFilterGroup, aoFilterInputs As FilterInputs)
        Me.New(CType(aoView, MachineDataView))

        If (aoFilters Is Nothing) Then Throw New ArgumentNullException("aoFilters")
        If (aoFilterInputs Is Nothing) Then Throw New ArgumentNullException("aoFilterInputs")

        ' User operation filters replace the existing ones only when at least one is given;
        ' otherwise the existing ones are kept.
        If (aoFilters.OperationFilters.Count > 0) Then
            CombinedGroup.OperationFilters.Clear()
            For Each aoFilter In aoFilters.OperationFilters
                CombinedGroup.OperationFilters.Add(aoFilter)
            Next
        End If

        ' Each configured data filter item is copied onto the matching parameter of every
        ' operation filter. Only if none has that parameter does it go to the combined data
        ' filter, and it is added there when missing.
        For Each aoItem In aoFilters.DataFilter.ApplicableItems.
            Where(Function(aoCandidate) aoCandidate.IsConfigured)

            Dim lbProcessed = False
            For Each aoOpFilter In CombinedGroup.OperationFilters
                Dim aoParam = aoOpFilter.DataFilter.Parameter(aoItem.Variable.GetValue())
                If (aoParam IsNot Nothing) Then
                    Call aoItem.CopyTo(aoParam, True)
                    lbProcessed = True
                End If
            Next
            If (Not lbProcessed) Then
                Dim aoParam = CombinedGroup.DataFilter.Parameter(aoItem.Variable.GetValue())
                If (aoParam IsNot Nothing) Then
                    Call aoItem.CopyTo(aoParam, True)
                    lbProcessed = True
                End If
            End If
            If (Not lbProcessed) Then
                CombinedGroup.DataFilter.Add(aoItem.Variable.GetValue(), aoItem)
            End If
        Next

        Process(aoFilterInputs)
    End Sub

    ''' <summary>
    ''' Processes the data filter for the final coverage.
    ''' </summary>
    ''' <remarks>
    ''' <list type="table">
    ''' <listheader>When this is called the coverage already has all passes in it.  This will loop through
    ''' the CombinedGroup.OperationFilters and process each "Then Operation Filter".
    ''' Then the final coverage must be filtered with the filters in the CombinedGroup.DataFilter so any calculations created by 
    ''' filtering operations will only include locations that pass both the Operation and Data filters.
    ''' </listheader>
    ''' <item>Get the IndexCoverage, put it in a FixedList.</item>
    ''' <item>For each OperationFilter In CombinedGroup.OperationFilters will create a list of matches.</item>
    '''    <item> Stuff the matches into a HashSet.</item>
    '''    <item>After processing all the OperationFilters the HashSet will have possible matches from the IndexCoverage.</item>
    '''    <item>Popping into a FixedList from the HashSet will make Sort() more efficient.</item>
    '''    <item>Now there is a list of possible matches.</item>
    '''   </list>
    ''' Apply the filters
    ''' </remarks>
    Private Sub Process(aoFilterInputs As FilterInputs)


        ' The base is the unfiltered final coverage (one record per location); the passes are those of its all-passes view.
        Dim r = DirectCast(BaseView, FinalCoverageView).BaseView.GetIndex(DataViewIndex.Filtered)
        Dim allPassMatches As New FixedList(Of Integer)(r.Array, True)


        Dim lbContinue As Boolean

        'There are no filters at this point from the user so all passes will be included.
        If (CombinedGroup.OperationFilters.Count = 0) Then
            'So we're just going to pass through the CombinedGroups to the coverage
            lbContinue = True
        Else

            'It is what it is: FixedList(Of Integer).  When there are more than one OperationFilter in the List
            'try to squeeze some performance out by setting the HashSet capacity to the List count.
            Dim aoOperationFilterMatches As HashSet(Of Integer)

            ' The capacity is preset only when several filters will be unioned into the set.
            If (CombinedGroup.OperationFilters.Count > 1) Then
                aoOperationFilterMatches = New HashSet(Of Integer)(allPassMatches.Count)
            Else
                'create a new HashSet with all passes.

                aoOperationFilterMatches = New HashSet(Of Integer)()

            End If


            For Each aoFilter In CombinedGroup.OperationFilters
                'For each filter
                'Filter for an individual operation
                '   Save the index of the matches (for now)

                Dim aoOperationFilters As New FixedList(Of Integer)(allPassMatches.AsSegment)
                'If the base view has one of the same filters, assume a pass
                '(the then filters don't apply to the final coverage)
                If BaseView IsNot Nothing AndAlso BaseView.CombinedGroup.OperationFilters.Any(Function(item) item.Matches(aoFilter)) Then
                    'It should not filter again.
                    lbContinue = True
                Else
                    ' A filter returning False ends the loop. The matches are then not
                    ' replaced and the data filters are skipped, so the coverage uses the
                    ' whole filtered index.
                    lbContinue = aoFilter.Filter(Me, aoOperationFilters, aoFilterInputs)
                End If
                If Not lbContinue Then Exit For

                'Union the HashSet with previous matches so LINQ has to look for less matches. 
                '   changed the IndexCoverage property to GetIndex() in the view class.
                aoOperationFilterMatches.UnionWith(aoOperationFilters.AsSegment())
            Next

            ' The union keeps a pass that matches any operation filter. A HashSet has no
            ' order, so the list is sorted again.
            If (lbContinue) Then
                'Because no null matches are located in the new array for the OperationFilters , because 
                'they were not successful, Linq loops on less values.
                allPassMatches = New FixedList(Of Integer)(aoOperationFilterMatches)
                'Coverage must be sorted.
                allPassMatches.Sort()

            End If

        End If


        Dim aoDataFilters As New Collection(Of IFilter)

        If (lbContinue) AndAlso (CombinedGroup.DataFilter IsNot Nothing) Then
            For Each aoFilter In CombinedGroup.DataFilter.ApplicableItems
                Select Case (aoFilter.Variable.GetValue())
                    ' Pass count and circle filters are held back so they run after every
                    ' other data filter.
                    Case eFilterVariable.PassCount, eFilterVariable.Circle
                        aoDataFilters.Add(aoFilter)
                    Case Else
                        lbContinue = aoFilter.Filter(Me, allPassMatches, Nothing)
                        If (Not lbContinue) Then Exit For
                End Select
            Next
        End If
        For Each aoFilter In aoDataFilters
            lbContinue = aoFilter.Filter(Me, allPassMatches, Nothing)
            If (Not lbContinue) Then Exit For
        Next

        'The allPassMatches was modified in the loops.
        Call CreateFinalCoverage(allPassMatches.AsSegment, True)

    End Sub

    ''' <summary>
    ''' Creates the final coverage in this view.
    ''' </summary>
    ''' <param name="aoMatches">The index of the successful matches in the base view.</param>
    ''' <returns></returns>
    Private Function CreateFinalCoverage(aoMatches As ArraySegment(Of Integer), Optional abRebuild As Boolean = False) As Boolean
        Try
            'Historically, the PassCount array was always a one pass value
            'and it was set to the pass count in MachineDataView.CreateMapCoverage
            'if GetCoverage(eCoverageType.All) was called while
            'GetCoverage(eCoverageType.One) was not.

            'In the new iFarmMap (IFMv6) the 1 pass coverage's PassCount will have the number of passes a location is found in
            'the tl file. To limit all pass spot spraying boom sections to 20 passes,
            'the final filtered all pass coverage's pass count will have to be 20.

            Dim lnFirstIndex As Integer = -1
            ' NaN never equals any value, so the first record always starts a new location, as
            ' does any record with a NaN position.
            Dim lnLatitude As Double = Double.NaN
            Dim lnLongitude As Double = Double.NaN

            'Passes is added to an array that gets set as a data layer with SetValues() (an ArrayProperty(Of Integer)).
            Dim lnCount As Integer = aoMatches.Count
            Dim locationIndex As Integer() = GetLocationTimeIndexMap(aoMatches)

            Dim latitudes As Double() = GetDataDoubles(eDataSource.Latitude)
            Dim longitudes As Double() = GetDataDoubles(eDataSource.Longitude)
            Dim SpotSprayFlag = GetDataBytes(eDataSource.SpotSprayFlag)

            Dim coverageOut(lnCount - 1) As Integer
            ' The pass count array is indexed by data record; records not kept stay 0.
            Dim passCount() As Integer = New Integer(SpotSprayFlag.Length - 1) {}


            ' Records are grouped by consecutive equal latitude and longitude. Each group
            ' keeps one record: the last spot spray flagged one, or the first one if none is
            ' flagged.
            For i As Integer = 0 To locationIndex.Length - 1
                Dim index = locationIndex(i)
                Dim lat As Double = latitudes(index)
                Dim lon As Double = longitudes(index)
                ' Locals declared without an initializer inside a loop keep their value across
                ' iterations, so sprayIndex and passIndex carry over within a location.
                Dim sprayIndex As Integer
                Dim passIndex As Integer

                If lnLatitude = lat AndAlso lnLongitude = lon Then
                    ' Pass counts are capped at 20 to limit spot spraying boom sections.
                    If passIndex < 20 Then
                        passIndex += 1
                    End If
                    ' Only the currently chosen record of a location keeps its count. For
                    ' example, take records a, b and c at one location with only b flagged: a
                    ' gets 1, then b gets 2 and a is reset to 0, then b gets 3.
                    passCount(coverageOut(lnFirstIndex)) = 0
                Else
                    lnLatitude = lat
                    lnLongitude = lon
                    sprayIndex = -1
                    lnFirstIndex += 1
                    passIndex = 1
                End If
                If (SpotSprayFlag(index) = 1) Then
                    sprayIndex = index
                    coverageOut(lnFirstIndex) = index
                ElseIf sprayIndex = -1 Then
                    coverageOut(lnFirstIndex) = index
                End If

                passCount(coverageOut(lnFirstIndex)) = passIndex

            Next


            ' lnFirstIndex + 1 is the number of distinct locations; with no matches it is 0
            ' and the coverage is empty.
            Dim coverageSeg = New ArraySegment(Of Integer)(coverageOut, 0, lnFirstIndex + 1)
            'LocationTimeIndexMap and Size are set in the constructor so the coverage is set here:
            Me.IndexSorted.SetValues(coverageSeg)

            Dim passPropertyArray As New TGInt32Array(Workspace.TempPath)
            passPropertyArray.SetValues(passCount)
            Calculations(eDataSource.PassCount) = passPropertyArray
            ' Set, not added: Process makes the coverage again after the constructor did. The percent
            ' change and swath spacing layers are set empty.
            For Each sourceType In DataSourceType.IcmvPercentChangeSources
                Calculations(sourceType) = New TGSingleArray()
            Next
            Calculations(eDataSource.SwathSpacing) = New TGSingleArray()

            ' They are write-once, so when Process makes the coverage again (abRebuild) they keep
            ' the values the constructor set from the same base view.
            'The Earliest and Latest index will be set to the first and last of the coverage,
            'respectively.
            'These are necessary to display the data in the view.
            If Not abRebuild Then
                EarliestIndex.SetValue(BaseView.EarliestIndex.GetValue())
                ' Earliest and latest come from the base view, not from the kept records.
                LatestIndex.SetValue(BaseView.LatestIndex.GetValue())
            End If

        Catch ex As Exception
            ' Any exception is passed on, as MachineDataView does, so no half-built view is used.
            Throw
        End Try
        Return True
    End Function

#End Region

End Class
