Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Xml.XPath
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.Properties
Imports Norrilia.Readers

''' <summary>
''' This Object is used to group together Filters so that they can be applied
''' to an entire dataset.  Typically multiple operations need to be filtered and 
''' compared against each other.  
''' </summary>
Public NotInheritable Class CombinedFilterGroup
	Implements IEquatable(Of CombinedFilterGroup)

	Private _Key As String = String.Empty
	Private _Name As String = String.Empty
	Private _GeneratorID As String = String.Empty
	Private _DataFilter As DataFilter
	Private _OperationFilters As ObservableKeyedCollection(Of String, CombinedOperationFilter)
	Private _DistanceFilters As DistanceFilterCollection


	#Region " Public Properties "
	''' <summary>
	''' A unique identifier for this object.  
	''' </summary>
	Public ReadOnly Property Key As String
		Get
			Return _Key
		End Get
	End Property

	''' <summary>
	''' The name of the filter group.
	''' </summary>
	Public ReadOnly Property Name As String
		Get
			Return _Name
		End Get
	End Property

	''' <summary>
	''' The unique ID for this filter group type.  
	''' </summary>
	''' <remarks>Each filter group is associated with a specific group generator used to create
	''' new instances of these filter groups.</remarks>
	Public ReadOnly Property GeneratorID As String
		Get
			Return _GeneratorID
		End Get
	End Property

	''' <summary>
	''' A container of general, data filters that should be applied to all operations within a results file.
	''' </summary>
	Public ReadOnly Property DataFilter As DataFilter
		Get
			Return _DataFilter
		End Get
	End Property

	''' <summary>
	''' A container of filters that can be applied to individual operations within a results file.  
	''' </summary>
	Public ReadOnly Property OperationFilters As ObservableKeyedCollection(Of String, CombinedOperationFilter)
		Get
			Return _OperationFilters
		End Get
	End Property

	Friend ReadOnly Property DistanceFilters As DistanceFilterCollection
		Get
			Return _DistanceFilters
		End Get
	End Property

	''' <summary>
	''' Returns True when the parameter, operation and distance filters have no parameters defined.
	''' </summary>
	''' <remarks></remarks>
	Public ReadOnly Property IsEmpty As Boolean
		Get
			' Name and GeneratorID do not count towards emptiness.
			Return (DataFilter.Length = 0) AndAlso
			 (OperationFilters.Count = 0) AndAlso
			 (DistanceFilters.Count = 0)
		End Get
	End Property

	#End Region

	#Region " Public Functions "
	''' <summary>
	''' Overridden method that returns the same hash code for every CombinedFilterGroup, since Equals ignores Key and
	''' the filter contents can change while the object is held. This overridden method is also used
	''' when comparing CombinedFilterGroup objects in a dictionary (as keys).
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function GetHashCode() As Integer
		' The hash is constant so that groups which compare equal through Equals
		' always share a hash code, whatever their Key.
		Return 0
	End Function

	''' <summary>
	''' Key, Name and GeneratorID are ignored, so only the filter contents decide equality.
	''' </summary>
	Public Overloads Function Equals(other As CombinedFilterGroup) As Boolean Implements IEquatable(Of CombinedFilterGroup).Equals
		If other Is Nothing Then Return False
		If Not DataFilter.Matches(other.DataFilter) Then Return False
		If DistanceFilters.Count <> other.DistanceFilters.Count Then Return False
		For Each item In DistanceFilters
			If other.DistanceFilters.Any(Function(x) x.Matches(item)) = False Then Return False
		Next
		For Each item In other.DistanceFilters
			If DistanceFilters.Any(Function(x) x.Matches(item)) = False Then Return False
		Next
		If OperationFilters.Count <> other.OperationFilters.Count Then Return False
		' Operation filters are checked in both directions so that a duplicate on one side
		' cannot hide an unmatched entry on the other.
		For Each item In OperationFilters
			If other.OperationFilters.None(Function(x) x.Matches(item)) Then Return False
		Next
		For Each item In other.OperationFilters
			If OperationFilters.None(Function(x) x.Matches(item)) Then Return False
		Next
		Return True
	End Function

	Public Overrides Function Equals(obj As Object) As Boolean
		Dim oValue As CombinedFilterGroup = TryCast(obj, CombinedFilterGroup)
		If oValue Is Nothing Then Return False
		Return Equals(oValue)
	End Function

	''' <summary>
	''' Creates a deep copy of this report filter 
	''' </summary>
	''' <returns></returns>
	Public Function DeepCopy() As CombinedFilterGroup
		' The copy comes from the parameterless constructor, so it has a newly created Key and
		' empty Name and GeneratorID.
		Dim oCopy As CombinedFilterGroup = New CombinedFilterGroup
		DataFilter.CopyTo(oCopy.DataFilter)
		For Each oItem In OperationFilters
			' Copy keeps the source Key, which is the key used in the keyed collection.
			Dim oCopyItem As CombinedOperationFilter = oItem.Copy
			oCopy.OperationFilters.Add(oCopyItem)
		Next
		For Each oItem In DistanceFilters
			Dim oCopyItem As New DistanceFilter
			oItem.CopyTo(oCopyItem, False)
			oCopy.DistanceFilters.Add(oCopyItem)
		Next
		Return oCopy
	End Function

	''' <summary>
	''' All configured parameters in the input filter will replace any parameters currently in the filter group.
	''' </summary>
	''' <param name="aoOverride"></param>
	Public Sub ApplyOverride(aoOverride As OverrideFilter)
		If aoOverride Is Nothing Then Return
		' Only configured parameters override, matched by Variable. The group DataFilter is
		' tried first. Only when it has no match is every operation filter holding that
		' variable overwritten, not just the first.
		For Each oParameter In aoOverride.DataFilter.ApplicableItems.Where(Function(aoItem) aoItem.IsConfigured)
			Dim bMatch As Boolean = False
			Dim oTargetSource As FilterBase = Me.DataFilter.Parameter(oParameter.Variable.GetValue)
			If oTargetSource IsNot Nothing Then
				bMatch = True
				oParameter.CopyTo(oTargetSource, True)
			End If
			If bMatch = False Then
				For Each oFilter In OperationFilters
					oTargetSource = oFilter.DataFilter.Parameter(oParameter.Variable.GetValue)
					If oTargetSource IsNot Nothing Then
						bMatch = True
						oParameter.CopyTo(oTargetSource, True)
					End If
				Next
			End If
			If bMatch = False Then
				'Copy the override comparison and insert it into the target DataFilter if we didn't find a match
				Dim oCopy As FilterBase = oParameter.Copy(True)
				DataFilter.Add(oCopy.Variable.GetValue, oCopy)
			End If
		Next
	End Sub

	#End Region

	#Region " Constructors "
	Public Sub New()
		'Assign a unique ID
		_Key = ReaderUtils.CreateKey
		_DataFilter = New DataFilter
		_DistanceFilters = New DistanceFilterCollection
		_OperationFilters = New ObservableKeyedCollection(Of String, CombinedOperationFilter)
		OperationFilters.AllowNotifications = False
	End Sub

	Public Sub New(asGeneratorID As String, asName As String)
		Me.New()
		_Name = asName
		_GeneratorID = asGeneratorID
	End Sub

#End Region

End Class

Public NotInheritable Class CombinedOperationFilter : Inherits OperationFilter

	#Region " Public Properties "
	Private _Calibrations As New Dictionary(Of eDataSource, FunctionFilter)

	Public ReadOnly Property Calibrations As Dictionary(Of eDataSource, FunctionFilter)
		Get
			Return _Calibrations
		End Get
	End Property

	Friend Sub New()

	End Sub

	Private Sub New(asKey As String)
		MyBase.New(asKey)
	End Sub

#End Region

	#Region " Public Functions "
	''' <summary>
	''' Creates a deep copy 
	''' </summary>
	''' <returns></returns>
	Friend Function Copy() As CombinedOperationFilter
		' The private constructor keeps the same Key on the copy.
		Dim oCopy As New CombinedOperationFilter(Me.Key)
		CopyTo(oCopy)
		For Each oItem In Calibrations
			Dim oCopyItem As New FunctionFilter
			oItem.Value.CopyTo(oCopyItem)
			oCopy.Calibrations.Add(oItem.Key, oCopyItem)
		Next
		Return oCopy
	End Function

	Friend Overloads Overrides Function Matches(aoComparison As OperationFilter) As Boolean
		Dim bMatch As Boolean = MyBase.Matches(aoComparison)
		If bMatch Then
			' When the other filter is not a CombinedOperationFilter, the base comparison
			' alone decides.
			Dim oTargetFilter As CombinedOperationFilter = TryCast(aoComparison, CombinedOperationFilter)
			If oTargetFilter IsNot Nothing Then
				' Calibrations must match per data source in both directions, so an extra
				' source on either side fails the match.
				For Each oItem In _Calibrations
					Dim oSourceFilter As FunctionFilter = Nothing
					If oTargetFilter.Calibrations.TryGetValue(oItem.Key, oSourceFilter) Then
						bMatch = oItem.Value.Matches(oSourceFilter)
					Else
						bMatch = False
					End If
					If bMatch = False Then Exit For
				Next
				If bMatch Then
					For Each oItem In oTargetFilter.Calibrations
						Dim oSourceFilter As FunctionFilter = Nothing
						If _Calibrations.TryGetValue(oItem.Key, oSourceFilter) Then
							bMatch = oItem.Value.Matches(oSourceFilter)
						Else
							bMatch = False
						End If
						If bMatch = False Then Exit For
					Next
				End If
			End If
		End If
		Return bMatch
	End Function

#End Region

End Class
