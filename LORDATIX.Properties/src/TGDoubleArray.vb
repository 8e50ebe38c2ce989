Imports System.IO
Imports LORDATIX.Units

''' <summary>
''' Array of Doubles that can be held in memory or mapped to a disk file. It adds unit conversion
''' and a nearest-value lookup.
''' </summary>
Public NotInheritable Class TGDoubleArray : Inherits ArrayPropertyNumeric(Of Double)


#Region " Shared Members "

Public Sub New()
	Me.New(0, String.Empty, String.Empty)
End Sub

Public Sub New(ByVal aiID As Integer)
	Me.New(aiID, String.Empty, String.Empty)
End Sub

Public Sub New(ByVal asDiskMapPath As String)
	Me.New(0, String.Empty, asDiskMapPath)
End Sub

Public Sub New(ByVal aiID As Integer, ByVal asName As String)
	Me.New(aiID, asName, String.Empty)
End Sub

Public Sub New(ByVal aiID As Integer, ByVal asName As String, ByVal asDiskMapPath As String)
	' 8 is the byte width of a Double. Element i of a mapped array sits at byte offset i * 8.
	MyBase.New(aiID, asName, eDataType.DTDoubleArray, 8, asDiskMapPath)
End Sub

''' <summary>
''' Returns the index of the entry closest to afValue. The values must be sorted in one direction;
''' an empty array gives -1. For {1, 3, 7} and a value of 4,
''' BinarySearch gives Not 2. 7 is 3 away and 3 is 1 away, so the result is 1. On a tie the higher
''' index is kept.
''' </summary>
Public Function FindNearestIndex(ByVal afValue As Double) As Integer

	Dim loValues() As Double = Me.GetValues
	Dim lbReversed As Boolean

	'Binary search requires values be in ascending order
	If loValues.Length > 0 AndAlso loValues.First > loValues.Last Then
		lbReversed = True
		Array.Reverse(loValues)
	End If

	FindNearestIndex = Array.BinarySearch(loValues, afValue)
	If FindNearestIndex < 0 Then
		FindNearestIndex = Not FindNearestIndex

		' The value is past the last entry, so the last index is the nearest.
		If FindNearestIndex >= Me.Length Then
			FindNearestIndex = UpperBound
		ElseIf FindNearestIndex <> 0 AndAlso Math.Abs(loValues(FindNearestIndex) - afValue) > Math.Abs(afValue - loValues(FindNearestIndex - 1)) Then
			FindNearestIndex -= 1
		End If
	End If

	If lbReversed = True Then
		' Maps the index in the reversed copy back to the stored order. For {7, 3, 1} and a value
		' of 6, the ascending index 2 becomes 0.
		FindNearestIndex = UpperBound - FindNearestIndex
	End If

End Function

#End Region

	Public Overrides Function GetValue(ByVal aiIndex As Integer) As Double

		If Me.IsMapped Then
			' Byte offset is index * ElementByteSize. Index 3 is byte 24.
			Me.MappedReader.BaseStream.Seek(aiIndex * Me.ElementByteSize, SeekOrigin.Begin)
			Return Me.MappedReader.ReadDouble
		Else
			Return mValues(aiIndex)
		End If

	End Function

	Public Overloads Function GetValues(ByVal aoUnit As Unit) As Double()

		If aoUnit Is Nothing Then
			Return Me.GetValues()
		Else
			Return Me.GetValues(aoUnit.ID)
		End If

	End Function

	''' <summary>
	''' Returns a converted copy. If the units cannot be converted, this returns an empty array, not
	''' the unconverted values.
	''' </summary>
	Public Overloads Function GetValues(ByVal aiUnitID As eUnit) As Double()

		If aiUnitID = eUnit.None Then
			Return Me.GetValues()
		Else
			'Copying to a local array than checking return avoids duplicate retrieval
			Dim laArray() As Double = Me.GetValues()
			If UnitConversion.ConvertArray(laArray, Me.NumericInfo.Unit.ID, aiUnitID) Then
				Return laArray
			Else
				Return System.Array.Empty(Of Double)()
			End If
		End If

	End Function

	Public Overrides Sub SetValue(ByVal Value As Double, ByVal Index As Integer)

		If Me.IsMapped Then
			Me.MappedWriter.Seek(Index * Me.ElementByteSize, SeekOrigin.Begin)
			Me.MappedWriter.Write(Value)
		Else
			mValues(Index) = Value
		End If

		Me.OnPropertyChanged()

	End Sub

	Protected Overrides Sub SetValues(ByVal aoNewValues As ArraySegment(Of Double), ByVal aiTargetIndex As Integer)

		' An empty segment returns before the change event is raised.
		If aoNewValues.Count = 0 Then Return

		' Length 10, target 8, count 3 gives 11, so this throws.
		If aoNewValues.Count + aiTargetIndex > Me.Length Then
			Throw New ArgumentOutOfRangeException(NameOf(aiTargetIndex))
		End If

		If Me.IsMapped Then
			Me.MappedFile.Position = aiTargetIndex * Me.ElementByteSize
			Arrays.CopyToStream(aoNewValues, Me.MappedFile)
		Else
			Array.Copy(aoNewValues.Array, aoNewValues.Offset, Me.mValues, aiTargetIndex, aoNewValues.Count)
		End If

		'Thread-safe invocation
		Me.OnPropertyChanged()

	End Sub

	''' <summary>
	''' None is accepted only when this property has no unit. An empty segment skips conversion. If
	''' the conversion fails, nothing is written.
	''' </summary>
	Public Overloads Sub SetValues(ByVal aoNewValues As ArraySegment(Of Double), ByVal aUnitID As eUnit)

		If aUnitID = eUnit.None Then
			If Me.NumericInfo.Unit Is Nothing Then
				Me.SetValues(aoNewValues)
			Else
				Throw New ArgumentException("None not allowed.", NameOf(aUnitID))
			End If
		ElseIf Me.NumericInfo.Unit Is Nothing OrElse Me.NumericInfo.Unit.ID = aUnitID OrElse aoNewValues.Count = 0 Then
			Me.SetValues(aoNewValues)
		Else
			'Copy to a temp buffer since we dont want to change their array
			Dim laTemp(aoNewValues.Count - 1) As Double
			Array.Copy(aoNewValues.Array, aoNewValues.Offset, laTemp, 0, aoNewValues.Count)
			If UnitConversion.ConvertArray(laTemp, aUnitID, Me.NumericInfo.Unit.ID) Then
				Me.SetValues(laTemp)
			End If
		End If

	End Sub

	Public Overloads Overrides Sub SetValues(ByVal aoNewValues() As Double, ByVal aiUnit As eUnit)

		If Me.NumericInfo.Unit Is Nothing OrElse aiUnit = Me.NumericInfo.Unit.ID Then
			Me.SetValues(aoNewValues)
		Else
			Dim laTemp(aoNewValues.Length - 1) As Double
			' This overload converts into a new buffer, so the caller's array is left as it was. A
			' failed conversion writes nothing.
			If UnitConversion.ConvertArray(aoNewValues, laTemp, aiUnit, Me.NumericInfo.Unit.ID) Then
				Me.SetValues(laTemp)
			End If
		End If

	End Sub

	''' <summary>
	''' Setting None, or setting the first unit, only changes the unit and never converts the
	''' values. Setting the same unit does nothing.
	''' </summary>
	Public Overrides Sub SetUnit(ByVal aiNewUnit As eUnit, ByVal abConvert As Boolean)

		If aiNewUnit = eUnit.None Then
			Me.NumericInfo.Unit = Nothing
			Me.NumericInfo.UpdateDisplayFormat = True
		ElseIf Not Me.NumericInfo.HasUnits Then
			Me.NumericInfo.Unit = UnitConversion.Units(aiNewUnit)
			Me.NumericInfo.UpdateDisplayFormat = True
		ElseIf aiNewUnit <> Me.NumericInfo.Unit.ID Then
			'Remember the value first until after the conversion
			If abConvert AndAlso Me.Length > 0 Then
				Dim laValues(Me.UpperBound) As Double
				If Me.IsMapped Then
					laValues = Me.GetValues()
					' The values are converted while the old unit is still set, because the
					' conversion needs the old unit's ID.
					If UnitConversion.ConvertArray(laValues, Me.NumericInfo.Unit.ID, aiNewUnit) Then
						'Convert only if the units were compatible
						Me.SetValues(laValues)
					End If
				Else
					If UnitConversion.ConvertArray(Me.mValues, laValues, Me.NumericInfo.Unit.ID, aiNewUnit) Then
						Me.SetValues(laValues)
					End If
				End If
			End If
			Me.NumericInfo.Unit = UnitConversion.Units.Item(aiNewUnit)
			'Use the new unit's display format
			Me.NumericInfo.UpdateDisplayFormat = True
		End If

	End Sub

	Public Overrides Function ValuesMatch(ByVal aoComparison As ArrayProperty(Of Double)) As Boolean

		If aoComparison Is Nothing Then Return False

		Dim loComp As TGDoubleArray = TryCast(aoComparison, TGDoubleArray)
		If loComp Is Nothing Then Return False

		If Me.Length <> loComp.Length Then
			Return False
		Else
			Dim laLeft() As Double
			Dim laRight() As Double
			If Me.NumericInfo.HasUnits Then
				If loComp.NumericInfo.HasUnits Then
					'Each has units. Dont go thru the unit conversion process if we know they will be equal.
					If Me.NumericInfo.Unit.ID = loComp.NumericInfo.Unit.ID Then
						If Not Me.IsMapped Then
							laLeft = mValues
						Else
							laLeft = Me.GetValues()
						End If
						If Not loComp.IsMapped Then
							laRight = loComp.mValues
						Else
							laRight = loComp.GetValues()
						End If
					Else
						If Not Me.IsMapped Then
							laLeft = mValues
						Else
							laLeft = Me.GetValues()
						End If
						Try
							' A conversion that throws counts as a mismatch.
							laRight = loComp.GetValues(Me.NumericInfo.Unit.ID)
						Catch
							Return False
						End Try
					End If
				Else
					'Cant compare with units against no units
					Return False
				End If
			Else
				If loComp.NumericInfo.HasUnits Then
					'Cant compare with units against no units
					Return False
				Else
					If Not Me.IsMapped Then
						laLeft = mValues
					Else
						laLeft = Me.GetValues()
					End If
					If Not loComp.IsMapped Then
						laRight = loComp.mValues
					Else
						laRight = loComp.GetValues()
					End If
				End If
			End If
			If laLeft IsNot Nothing AndAlso laRight IsNot Nothing AndAlso laRight.Length = Me.Length Then
				For liIndex As Integer = 0 To Me.UpperBound
					' Equality is exact, so values converted from another unit must match to the
					' last bit.
					If laLeft(liIndex) <> laRight(liIndex) Then
						Return False
					End If
				Next
				'If we didnt return above then all elements are equal
				Return True
			Else
				Return False
			End If
		End If

	End Function

End Class
