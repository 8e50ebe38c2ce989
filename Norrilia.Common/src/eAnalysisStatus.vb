''' <summary>
''' Undefined is the default 0. EmptyData and Canceled are kept apart from Failure.
''' </summary>
Public Enum eAnalysisStatus
  ''' <summary> Process has not yet been run. </summary>
  Undefined

  ''' <summary> Analysis succeeded. </summary>
  Success

  ''' <summary> Analysis failed.</summary>
  Failure

  ''' <summary> Analysis failed because there was no data to operate on. </summary>
  EmptyData

  ''' <summary> Analysis was canceled by user before completion. </summary>
  Canceled
  ' Names the analysis view uses.
  Completed = Success
  Failed = Failure
  NoData = EmptyData

End Enum
