' A view model over a boundary review result for one group. The eight inclusion and exclusion
' start/stop flags and distances are copied once at construction and then exposed read-only.
' Comments is the only editable value, and a change to it is written straight back into the model.
Imports LORDATIX.Properties

Public NotInheritable Class FilterReviewBoundaryResultVM
	Inherits LORDATIX.ObservableObject

#Region "Properties"
	''' <summary>
	''' The model is kept so that edits to Comments reach it.
	''' </summary>
	Private ReadOnly Property Model As Common.FilterReviewBoundaryResult

	Private ReadOnly _GroupName As String = ""
	Public ReadOnly Property GroupName As String
		Get
			Return _GroupName
		End Get
	End Property

	Private mComments As String = ""
	Public Property Comments As String
		Get
			Return mComments
		End Get
		Set(value As String)
			' [Set] returns True only when the value actually changes, so assigning the same text
			' does not write to the model.
			If [Set](mComments, value) Then
				Model.Comments.SetValue(value)
			End If
		End Set
	End Property

	''' <summary>
	''' Each exceeded flag is paired with the distance property that follows it, and both are fixed
	''' for the life of the instance.
	''' </summary>
	Private ReadOnly _InclusionStartDifferenceExceeded As Boolean
	Public ReadOnly Property InclusionStartDifferenceExceeded As Boolean
		Get
			Return _InclusionStartDifferenceExceeded
		End Get
	End Property

	Private ReadOnly _InclusionStartDifferenceDistance As Double
	Public ReadOnly Property InclusionStartDifferenceDistance As Double
		Get
			Return _InclusionStartDifferenceDistance
		End Get
	End Property

	Private ReadOnly _InclusionStopDifferenceExceeded As Boolean
	Public ReadOnly Property InclusionStopDifferenceExceeded As Boolean
		Get
			Return _InclusionStopDifferenceExceeded
		End Get
	End Property

	Private ReadOnly _InclusionStopDifferenceDistance As Double
	Public ReadOnly Property InclusionStopDifferenceDistance As Double
		Get
			Return _InclusionStopDifferenceDistance
		End Get
	End Property

	Private ReadOnly _ExclusionStartDifferenceExceeded As Boolean
	Public ReadOnly Property ExclusionStartDifferenceExceeded As Boolean
		Get
			Return _ExclusionStartDifferenceExceeded
		End Get
	End Property

	Private ReadOnly _ExclusionStartDifferenceDistance As Double
	Public ReadOnly Property ExclusionStartDifferenceDistance As Double
		Get
			Return _ExclusionStartDifferenceDistance
		End Get
	End Property

	Private ReadOnly _ExclusionStopDifferenceExceeded As Boolean
	Public ReadOnly Property ExclusionStopDifferenceExceeded As Boolean
		Get
			Return _ExclusionStopDifferenceExceeded
		End Get
	End Property

	Private ReadOnly _ExclusionStopDifferenceDistance As Double
	Public ReadOnly Property ExclusionStopDifferenceDistance As Double
		Get
			Return _ExclusionStopDifferenceDistance
		End Get
	End Property
#End Region

#Region "Constructors"
	''' <summary>
	''' Model must be assigned before Comments, because the Comments setter writes to Model. A
	''' non-empty comment differs from the initial empty string, so it is written back to the model
	''' unchanged. All other values are snapshots, and later model changes do not show here.
	''' </summary>
	Friend Sub New(ByVal asGroupName As String, aoResult As Common.FilterReviewBoundaryResult)
		Model = aoResult
		_GroupName = asGroupName
		Comments = aoResult.Comments.GetValue()
		_InclusionStartDifferenceExceeded = aoResult.InclusionStartDifferenceExceeded.GetValue()
		_InclusionStartDifferenceDistance = aoResult.InclusionStartDifferenceDistance.GetValue()
		_InclusionStopDifferenceExceeded = aoResult.InclusionStopDifferenceExceeded.GetValue()
		_InclusionStopDifferenceDistance = aoResult.InclusionStopDifferenceDistance.GetValue()
		_ExclusionStartDifferenceExceeded = aoResult.ExclusionStartDifferenceExceeded.GetValue()
		_ExclusionStartDifferenceDistance = aoResult.ExclusionStartDifferenceDistance.GetValue()
		_ExclusionStopDifferenceExceeded = aoResult.ExclusionStopDifferenceExceeded.GetValue()
		_ExclusionStopDifferenceDistance = aoResult.ExclusionStopDifferenceDistance.GetValue()
	End Sub
#End Region

End Class
