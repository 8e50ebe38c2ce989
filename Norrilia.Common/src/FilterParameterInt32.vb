' Defines two filter parameters, one matching integers against a set of chosen values and one
' checking single-precision values against lower and upper bounds. Each keeps its settings in the
' inherited Properties collection, keyed by the numeric values of its private eProperty enum.
' Filter narrows the caller's list of matched row indexes in place, using a column read from a
' MachineDataView. Matches compares two filters' settings for equivalence, Copy builds a new
' instance and fills it through CopyTo, and Validate sets IsValid after Read loads settings from
' XML.
Imports System.Xml.XPath
Imports LORDATIX.Extensions
Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports Norrilia.Readers

Public Class FilterParameterInt32
       Inherits FilterBase

	#Region " Public Properties "
	''' <summary>
	''' The numeric values act as property IDs that Read looks up in the XML by number (ID 14 is
	''' SelectAll), so existing values must not be renumbered.
	''' </summary>
	Private Enum eProperty
		None
		Variable
		Comparison
		IsApplicable = 7
		SelectedValues = 11
		Name = 12
		IsSelected = 13
		SelectAll = 14
	End Enum

	Public ReadOnly Property Comparison As Comparison
		Get
			Return Properties.ItemAs(Of Comparison)(eProperty.Comparison)
		End Get
	End Property

	''' <summary>
	''' The set of values to match
	''' </summary>
	Public ReadOnly Property SelectedValues As TGInt32Array
		Get
			Return Properties.ItemAsInt32Array(eProperty.SelectedValues)
		End Get
	End Property

	Public Overrides ReadOnly Property IsApplicable As TGBoolean
		Get
			Return Properties.ItemAsBoolean(eProperty.IsApplicable)
		End Get
	End Property

	''' <summary>
	''' The constructor sets Comparison to Equal, so a new instance counts as configured, and
	''' CombinedFilterGroup.ApplyOverride copies only configured parameters into a group.
	''' </summary>
	Public Overrides ReadOnly Property IsConfigured As Boolean
		Get
			Return Comparison.GetValue <> eComparison.None
		End Get
	End Property

	Public Overrides ReadOnly Property IsSelected As TGBoolean
		Get
			Return Properties.ItemAsBoolean(eProperty.IsSelected)
		End Get
	End Property

	Public Overrides ReadOnly Property Name As TGString
		Get
			Return Properties.ItemAsString(eProperty.Name)
		End Get
	End Property

	''' <summary>
	''' If this is set to True ignore the SelectedValues list because all values should be included
       ''' </summary>
	Public ReadOnly Property SelectAll As TGBoolean
		Get
			Return Properties.ItemAsBoolean(eProperty.SelectAll)
		End Get
	End Property

	Public Overrides ReadOnly Property Variable As FilterVariable
		Get
			Return Properties.ItemAs(Of FilterVariable)(eProperty.Variable)
		End Get
	End Property

#End Region

	#Region " Constructor "
	Public Sub New()
		Properties.Add(New FilterVariable(eProperty.Variable, NameOf(eProperty.Variable)))
		Properties.Add(New Comparison(eProperty.Comparison, NameOf(eProperty.Comparison)))
		Properties.Add(eProperty.IsApplicable, NameOf(IsApplicable), eDataType.Boolean)
		Properties.Add(eProperty.SelectedValues, NameOf(SelectedValues), eDataType.Int32Array)
		Properties.Add(eProperty.Name, NameOf(Name), eDataType.String)
		Properties.Add(eProperty.IsSelected, NameOf(IsSelected), eDataType.Boolean)
		Properties.Add(eProperty.SelectAll, NameOf(SelectAll), eDataType.Boolean)
		' Notifications are switched off while the default comparison is set, so building the
		' object raises no change notification.
		Properties.AllowNotifications = False
		Me.Comparison.SetValue(eComparison.Equal)
		Properties.AllowNotifications = True
       End Sub

#End Region

       #Region " Public Sub "
	Friend Overrides Function Copy(abUseNewKeys As Boolean) As FilterBase
		Dim oCopy As New FilterParameterInt32
           CopyTo(oCopy, abUseNewKeys)
           Return oCopy
	End Function

	''' <summary>
	''' Keeps only the indexes whose value in the column chosen by Variable is one of
	''' SelectedValues, and returns True on every path; with SelectAll set the list is left
	''' unchanged.
	''' </summary>
	Friend Overrides Function Filter(aoView As MachineDataView, aoMatchedIndexes As LORDATIX.Collections.FixedList(Of Integer), aoFilterInputs As FilterInputs) As Boolean
		Dim iValues() As Integer = Nothing
		If SelectAll.GetValue = False Then
			' With SelectAll off and no values chosen, nothing can pass, so every match is
			' removed; Validate marks this state as invalid too.
			If SelectedValues.Length = 0 Then
				aoMatchedIndexes.Clear()
				Return True
			End If
			Select Case Variable.GetValue
				Case eFilterVariable.MachineID
					iValues = aoView.GetDataInt32(eDataSource.MachineID)

				Case eFilterVariable.PassCount
					iValues = aoView.GetDataInt32(eDataSource.PassCNT)

				Case eFilterVariable.FileID
					iValues = aoView.GetDataInt32(eDataSource.FileID)
			
				Case eFilterVariable.DesignName
					iValues = aoView.GetDataInt32(eDataSource.DES_NAME)

				Case eFilterVariable.SensorID
					iValues = aoView.GetDataInt32(eDataSource.SNSR_AMU_ID)

				Case eFilterVariable.SensorOffset
					iValues = aoView.GetDataInt32(eDataSource.SNSR_OFFSET)

				' Compaction mode and pass type leave iValues as Nothing, so the indexes pass
				' through unchanged.
				Case eFilterVariable.CompactionMode
					'Do not filter here - each mode is on a different LayerItem
				Case eFilterVariable.PassType
					'Do not filter here - each pass type is on a different LayerItem.
			End Select
			' An unlisted variable or an empty column also leaves the matched indexes untouched.
			If iValues IsNot Nothing AndAlso iValues.Length > 0 Then
				' The current indexes are captured as a segment before the list is reset to zero
				' length and refilled with only the passing indexes, in their original order.
				Dim oMatched As ArraySegment(Of Integer) = aoMatchedIndexes.AsSegment
				aoMatchedIndexes.Truncate(0)
				Dim iTargets() As Integer = SelectedValues.GetValues
				For Each iSource In oMatched
					For Each iTarget In iTargets
						' For example, with SelectedValues {3, 7}, matched indexes [0, 1, 2] and
						' column values [7, 5, 3], the result is [0, 2]; Exit For stops an index
						' from being added twice.
						If iValues(iSource) = iTarget Then
							aoMatchedIndexes.UnsafeAdd(iSource)
							Exit For
						End If
					Next
				Next
			End If
		End If
		Return True
	End Function

	''' <summary>
	''' Two filters with SelectAll set match whatever their lists hold; a differing SelectAll flag
	''' never matches; otherwise both lists are sorted so order is ignored, e.g. {5, 2} matches {2,
	''' 5}, while {2, 2, 5} does not match {2, 5}.
	''' </summary>
	Friend Overrides Function Matches(aoComparison As FilterBase) As Boolean
		If aoComparison Is Nothing Then Return False
		Dim oTarget As FilterParameterInt32 = aoComparison
		If SelectAll.GetValue = True AndAlso oTarget.SelectAll.GetValue = True Then Return True
		If SelectAll.GetValue <> oTarget.SelectAll.GetValue Then Return False
		Dim iSource() As Integer = SelectedValues.GetValues
		Array.Sort(iSource)
		Dim iTarget() As Integer = oTarget.SelectedValues.GetValues
		Array.Sort(iTarget)
		If iSource.SequenceEqual(iTarget) = False Then Return False
		Return True
	End Function

	Friend Overrides Sub Read(aoXML As XPathNavigator, abReadKey As Boolean)
		If abReadKey Then
			'Read the Key property.
			Dim oKey As XPathNavigator = aoXML.SelectSingleNode("@Key")
			If oKey IsNot Nothing Then Key = oKey.Value
		End If
		PropertiesXmlReader.LoadData(Properties, aoXML)
		AllowEvents = False

           ' Temporary code to load legacy descriptor files
           If aoXML.SelectSingleNode("Property[@ID=14]") Is Nothing Then
               ' When the XML has no SelectAll property, the flag is forced to False so the filter
               ' relies on SelectedValues.
               SelectAll.SetValue(False)
           End If

           Validate()
           AllowEvents = True
       End Sub

	''' <summary>
	''' Valid when SelectAll is set or at least one value is selected.
	''' </summary>
	Protected Overrides Sub Validate()
		If SelectAll.GetValue Then 
			IsValid = True
			Return
		End If
		If SelectedValues.Length = 0 Then
			IsValid = False
			Return
		End If
           IsValid = True
       End Sub

#End Region

   End Class

   Public NotInheritable Class FilterParameterSingle
       Inherits FilterBase

       #Region " Public Properties "
       ''' <summary>
       ''' As in the integer filter, these numbers are the property IDs used when settings are
       ''' stored and loaded.
       ''' </summary>
       Private Enum eProperty
		None
		Variable
		Value = 3
		MinValue
		MaxValue
		IsApplicable = 7
		MinComparison = 9
		MaxComparison
		Name = 12
		IsSelected
	End Enum

	Public ReadOnly Property MinValue As TGSingle
		Get
			Return Properties.ItemAsSingle(eProperty.MinValue)
		End Get
	End Property

	Public ReadOnly Property MaxValue As TGSingle
		Get
			Return Properties.ItemAsSingle(eProperty.MaxValue)
		End Get
	End Property

	Public ReadOnly Property MinComparison As Comparison
		Get
			Return Properties.Item(eProperty.MinComparison)
		End Get
	End Property

	Public ReadOnly Property MaxComparison As Comparison
		Get
			Return Properties.Item(eProperty.MaxComparison)
		End Get
	End Property

	Public Overrides ReadOnly Property IsApplicable As TGBoolean
		Get
			Return Properties.ItemAsBoolean(eProperty.IsApplicable)
		End Get
	End Property

	Public Overrides ReadOnly Property IsConfigured As Boolean
		Get
			Return (MinComparison.GetValue <> eComparison.None) OrElse
				   (MaxComparison.GetValue <> eComparison.None)
		End Get
	End Property

	Public Overrides ReadOnly Property IsSelected As TGBoolean
		Get
			Return Properties.ItemAsBoolean(eProperty.IsSelected)
		End Get
	End Property

	Public Overrides ReadOnly Property Name As TGString
		Get
			Return Properties.ItemAsString(eProperty.Name)
		End Get
	End Property

	Public Overrides ReadOnly Property Variable As FilterVariable
		Get
			Return Properties.ItemAs(Of FilterVariable)(eProperty.Variable)
		End Get
	End Property

#End Region

	#Region " Constructor "
	Friend Sub New()
		Properties.Add(New FilterVariable(eProperty.Variable, NameOf(eProperty.Variable)))
		Properties.Add(eProperty.Value, NameOf(eProperty.Value), eDataType.Single)
		Properties.Add(eProperty.MinValue, NameOf(MinValue), eDataType.Single)
		Properties.Add(eProperty.MaxValue, NameOf(MaxValue), eDataType.Single)
		Properties.Add(eProperty.IsApplicable, NameOf(IsApplicable), eDataType.Boolean)
		Properties.Add(New Comparison(eProperty.MinComparison, NameOf(eProperty.MinComparison)))
		Properties.Add(New Comparison(eProperty.MaxComparison, NameOf(eProperty.MaxComparison)))
		Properties.Add(eProperty.Name, NameOf(Name), eDataType.String)
		Properties.Add(eProperty.IsSelected, NameOf(IsSelected), eDataType.Boolean)
	End Sub

	''' <summary>
	''' Both bounds get the same US customary and metric units, with abUseMetric passed to choose
	''' between them.
	''' </summary>
	Friend Sub New(aiUSCSUnit As eUnit, aiMetricUnit As eUnit, abUseMetric As Boolean)
		Me.New()
		MinValue.NumericInfo.InitializeUnits(abUseMetric, aiUSCSUnit, aiMetricUnit)
		MaxValue.NumericInfo.InitializeUnits(abUseMetric, aiUSCSUnit, aiMetricUnit)
	End Sub

#End Region

       #Region " Public Sub "
       Friend Overrides Function Copy(abUseNewKeys As Boolean) As FilterBase
		Dim oCopy As New FilterParameterSingle
           CopyTo(oCopy, abUseNewKeys)
           Return oCopy
	End Function

	''' <summary>
	''' Applies the lower bound, then the upper bound, each pass shrinking the same index list; no
	''' matches, no active comparison or an empty column returns with the list unchanged.
	''' </summary>
	Friend Overrides Function Filter(aoView As MachineDataView, aoMatchedIndexes As LORDATIX.Collections.FixedList(Of Integer), aoFilterInputs As FilterInputs) As Boolean
		If aoMatchedIndexes.Count = 0 Then Return True
		If MinComparison.GetValue() = eComparison.None AndAlso
		   MaxComparison.GetValue() = eComparison.None Then Return True
		Dim oValues = aoView.GetDataSingle(Variable.ToDataSource)
		If oValues.Values Is Nothing OrElse oValues.Values.Length = 0 Then Return True

		If MinComparison.GetValue() <> eComparison.None Then
			'Calculate the lower value in display units
			Dim oSource As ArraySegment(Of Integer) = aoMatchedIndexes.AsSegment
			aoMatchedIndexes.Truncate(0)
		   'Compare the values
			Dim rValue As Single = MinValue.GetValue(oValues.Unit)
			Select Case MinComparison.GetValue
				Case eComparison.GreaterThanOrEqual
					For Each iIndex In oSource
						If oValues.Values(iIndex) >= rValue Then
							aoMatchedIndexes.UnsafeAdd(iIndex)
						End If
					Next
				Case eComparison.GreaterThan
					For Each iIndex In oSource
						If oValues.Values(iIndex) > rValue Then
							aoMatchedIndexes.UnsafeAdd(iIndex)
						End If
					Next
				' Any other comparison value adds nothing back after the truncate, so the list
				' ends up empty.
				Case Else
					'No comparison
			End Select
		End If
		If MaxComparison.GetValue <> eComparison.None Then
			'Calculate the upper value in display units
			Dim rValue As Single = MaxValue.GetValue(oValues.Unit)
			'Compare the values
			Dim oSource As ArraySegment(Of Integer) = aoMatchedIndexes.AsSegment
			aoMatchedIndexes.Truncate(0)
			Select Case MaxComparison.GetValue
				Case eComparison.LessThan
					For Each iIndex In oSource
						If oValues.Values(iIndex) < rValue Then
							aoMatchedIndexes.UnsafeAdd(iIndex)
						End If
					Next
				Case eComparison.LessThanOrEqual
					For Each iIndex In oSource
						If oValues.Values(iIndex) <= rValue Then
							aoMatchedIndexes.UnsafeAdd(iIndex)
						End If
					Next
				' As with the lower bound, any other comparison value leaves the list empty.
				Case Else
					'No comparison
			End Select
		End If
		Return True
	End Function

	''' <summary>
	''' Comparison kinds must be identical, and each active bound must lie within a margin of 0.0001
	''' times this filter's own value. For example, 100 against 100.005 differs by 0.005, within the
	''' 0.01 margin, so it matches; 100.02 does not. A bound of zero gets a zero margin, so only an
	''' exact value matches.
	''' </summary>
	Friend Overrides Function Matches(aoComparison As FilterBase) As Boolean
		Dim oTarget As FilterParameterSingle = aoComparison
		If MinComparison.GetValue <> oTarget.MinComparison.GetValue Then
			Return False
		End If
		If MinComparison.GetValue <> eComparison.None Then
			Dim rDifference As Single = Math.Abs((MinValue.GetValue - oTarget.MinValue.GetValue))
			Dim rMargin As Single = Math.Abs(0.0001F * MinValue.GetValue)
			If rDifference > rMargin Then
				Return False
			End If
		End If
		If MaxComparison.GetValue <> oTarget.MaxComparison.GetValue Then
			Return False
		End If
		If MaxComparison.GetValue <> eComparison.None Then
			Dim rDifference As Single = Math.Abs((MaxValue.GetValue - oTarget.MaxValue.GetValue))
			Dim rMargin As Single = Math.Abs(0.0001F * MaxValue.GetValue)
			If rDifference > rMargin Then
				Return False
			End If
		End If
		Return True
	End Function

	''' <summary>
	''' The unit recorded for this variable's data source is applied to both bounds; a variable with
	''' no data source, or one missing from aoUnits, keeps its current units.
	''' </summary>
	Friend Overrides Sub SetUnits(aoUnits As UnitInformation)
		MyBase.SetUnits(aoUnits)
		Dim iUnit As eUnit
		Dim eParameter As eDataSource = Variable.ToDataSource
		If eParameter <> eDataSource.None AndAlso aoUnits.Units.TryGetValue(eParameter, iUnit) Then
			MinValue.SetUnit(iUnit, MinValue.NumericInfo.HasUnits)
			MaxValue.SetUnit(iUnit, MaxValue.NumericInfo.HasUnits)
		End If
	End Sub

	''' <summary>
	''' Only two active bounds with the minimum above the maximum are invalid; equal bounds, such as
	''' 5 and 5, are valid, and a single active bound is always valid.
	''' </summary>
	Protected Overrides Sub Validate()
		If MinComparison.GetValue <> eComparison.None AndAlso
		   MaxComparison.GetValue <> eComparison.None Then
			If MinValue.GetValue > MaxValue.GetValue Then
				IsValid = False
				Return
			End If
		End If
		IsValid = True
	End Sub

#End Region

   End Class
