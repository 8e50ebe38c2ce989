''' <summary>
''' Assembly-internal contract for a filter over a MachineDataView, its matched-index list and
''' FilterInputs, returning a Boolean.
''' </summary>
Friend Interface IFilter
  Function Filter(ByVal aoView As MachineDataView, ByVal aoMatchedIndexes As LORDATIX.Collections.FixedList(Of Integer), ByVal aoFilterInputs As FilterInputs) As Boolean
End Interface
