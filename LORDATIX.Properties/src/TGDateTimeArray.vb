Option Strict On

Imports System.IO
Imports LORDATIX
Imports LORDATIX.Units

''' <summary>
''' In memory the values live in mValues. When mapped, each element is stored as its Ticks in 8
''' bytes, so element i starts at byte i * 8.
''' </summary>
Public Class TGDateTimeArray

	Inherits ArrayProperty(Of DateTime)

	#Region " Constructors "

	Public Sub New()
		MyClass.New(0, "", "")
	End Sub

	Public Sub New(ByVal aiID As Integer)
		MyClass.New(aiID, "", "")
	End Sub

	Public Sub New(ByVal asDiskMapPath As String)
		MyClass.New(0, "", asDiskMapPath)
	End Sub

	Public Sub New(ByVal aiID As Integer, ByVal asName As String)
		MyClass.New(aiID, asName, "")
	End Sub

	Public Sub New(ByVal aiID As Integer, ByVal asName As String, ByVal asDiskMapPath As String)

		MyBase.New(aiID, asName, eDataType.DTDateTimeArray, 8, asDiskMapPath)

	End Sub

	#End Region

	''' --------------------------------------------------------------------------------
	''' <summary>
	'''   Copies the Stream to this property's data.
	''' </summary>
	''' <param name="aoStream">
	'''   The Stream to copy.
	''' </param>
	''' <param name="aiByteLength">
	'''   Number of bytes to copy from the Stream.
	''' </param>
	''' <exception cref="System.IO.IOException">
	'''   Unable to copy to a Stream.
	''' </exception>
	''' <remarks>
	'''   The length of this Property is set automatically based on element byte size.
	'''   The position of the Stream does not move.  When complete, the value of
	'''   <see cref="Ready" /> is set to True.
	''' </remarks>
	''' --------------------------------------------------------------------------------
	Public Overrides Sub CopyFrom(ByVal aoStream As Stream, ByVal aiByteLength As Integer)
		' Ready stays False while the length and contents are being replaced.
		Ready = False

		If aiByteLength = 0 Then
			Resize(0, False)

		Else
			' A trailing partial element is dropped, so 20 bytes give 2 elements.
			Resize(aiByteLength \ 8, False)

			If IsMapped Then
				MappedFile.Position = 0
				Utility.StreamCopy(aoStream, MappedFile, aiByteLength)
				MappedWriter.Flush()

			Else
				CopyFrom(aoStream, aiByteLength, mValues)

			End If

		End If

		Ready = True
		OnPropertyChanged()

	End Sub

	Private Shared Overloads Sub CopyFrom(ByVal aoStream As Stream, ByVal aiByteLength As Integer, ByVal adTarget() As Date)
		Dim laBuffer() As Long
		Dim liBufferSize As Integer
		Dim liRemainingBytes As Integer
		Dim i, x As Integer

		' A seekable empty stream leaves the target untouched.
		If aoStream.CanSeek AndAlso aoStream.Length = 0 Then Return

		' 4096 Longs hold 32768 bytes, which matches the largest chunk read below.
		laBuffer = New Long(4095) {}
		liRemainingBytes = aiByteLength

		Do
			If liRemainingBytes > 32768 Then
				liBufferSize = 32768

			Else
				liBufferSize = liRemainingBytes

			End If

			Arrays.CopyFrom(aoStream, liBufferSize, laBuffer, 0)

			' x keeps counting across chunks, so each chunk continues where the previous one
			' ended. Bytes beyond a multiple of 8 in a chunk are not converted.
			For i = 0 To liBufferSize \ 8 - 1
				adTarget(x) = New Date(laBuffer(i))
				x += 1

			Next

			liRemainingBytes -= liBufferSize
		Loop While liRemainingBytes > 0

	End Sub

	Public Overrides Sub CopyTo(ByVal aoTarget As Stream)

		' An empty array writes nothing to the target.
		If Length = 0 Then Exit Sub

		If IsMapped Then
			MappedReader.BaseStream.Seek(0, SeekOrigin.Begin)
			' The mapped file already holds Ticks, so it is copied byte for byte from the
			' start.
			MappedReader.BaseStream.CopyTo(aoTarget)

		Else

			' leaveOpen is True so that disposing the writer does not close aoTarget. Each
			' Ticks value is written as 8 bytes, the same layout the mapped file uses.
			Using loWriter As New BinaryWriter(aoTarget, New Text.UTF8Encoding, True)
				Dim i As Integer

				For i = 0 To UpperBound
					loWriter.Write(mValues(i).Ticks)
				Next

			End Using

		End If

	End Sub

	Public Overrides Function GetValue(ByVal aiIndex As Integer) As Date
		If IsMapped Then
			MappedReader.BaseStream.Seek(aiIndex * ElementByteSize, SeekOrigin.Begin)
			Return New Date(MappedReader.ReadInt64)

		Else
			Return mValues(aiIndex)

		End If
	End Function

	''' <returns>A copy of the array containing the requested values.</returns>
	Public Overrides Function GetValues(ByVal aiStartIndex As Integer, ByVal aiStopIndex As Integer) As Date()
		Dim liLength As Integer
		Dim laValues() As Date

		If Length = 0 Then Return Array.Empty(Of Date)()
		' Both indexes are inclusive, so start 2 and stop 5 give 4 values.
		liLength = aiStopIndex - aiStartIndex + 1
		laValues = New Date(liLength - 1) {}

		If IsMapped Then
			' Range reads are served only from memory.
			Throw New NotSupportedException

		Else
			Array.Copy(mValues, aiStartIndex, laValues, 0, laValues.Length)

		End If

		Return laValues
	End Function

	''' <returns>A copy of the array containing the requested values.</returns>
	Public Overrides Function GetValues(ByVal aIndexes As ArraySegment(Of Integer)) As Date()
		Dim i, liValue As Integer
		Dim liPosition As Long
		Dim laValues() As Date

		If Length = 0 OrElse aIndexes.Count = 0 Then Return Array.Empty(Of Date)()
		Dim laIndexes() As Integer = aIndexes.Array
		laValues = New Date(aIndexes.Count - 1) {}

		If IsMapped Then

			' Per-index seeks are used only when fewer than 100,000 values are wanted and more
			' than 1,000,000 elements would be skipped. Otherwise the whole array is read once
			' and indexed in memory.
			If aIndexes.Count < 100000 AndAlso Length - aIndexes.Count > 1000000 Then
				' Iterate and going to the Array at each index if only a few of a large number of elements are being retrieved.
				' Otherwise, it will be much faster to get the entire array below.

				' iterate array--too slow to memory-map if too much a ratio between number of values retrieved vs. total array population.
				Dim lAryValue As Long
				' i walks the segment inside its backing array, while liValue fills the result
				' from 0.
				For i = aIndexes.Offset To aIndexes.Offset + aIndexes.Count - 1
					' memory map
					liPosition = laIndexes(i) * 8
					MappedFile.Seek(liPosition, SeekOrigin.Begin)
					lAryValue = MappedReader.ReadInt64
					laValues(liValue) = New Date(lAryValue)
					liValue += 1

				Next

			Else
				' get entire array--too Slow to memory-map if too many elements are retrieved.
				Dim daAry() As Date = GetValues()
				For i = aIndexes.Offset To aIndexes.Offset + aIndexes.Count - 1
					laValues(liValue) = daAry(laIndexes(i))
					liValue += 1

				Next

			End If

		Else

			For i = aIndexes.Offset To aIndexes.Offset + aIndexes.Count - 1
				laValues(liValue) = mValues(laIndexes(i))
				liValue += 1

			Next

		End If

		Return laValues
	End Function

	''' <returns>A copy of the array with same length as the property.</returns>
	Public Overrides Function GetValues() As Date()
		Dim laValues() As Date

		If Length = 0 Then Return Array.Empty(Of Date)()
		laValues = New Date(UpperBound) {}

		If IsMapped Then
			MappedReader.BaseStream.Seek(0, SeekOrigin.Begin)
			' The mapped bytes are turned back from Ticks into dates.
			CopyFrom(MappedReader.BaseStream, Convert.ToInt32(MappedReader.BaseStream.Length), laValues)

		Else
			mValues.CopyTo(laValues, 0)

		End If

		Return laValues
	End Function

	Public Function GetValuesAsTicks() As Long()
		Dim laValues() As Long

		If Length = 0 Then Return Array.Empty(Of Long)()
		laValues = New Long(Length - 1) {}

		If IsMapped Then
			MappedFile.Position = 0
			' No conversion is needed, because the file already stores Ticks.
			Arrays.CopyFrom(MappedFile, Convert.ToInt32(MappedFile.Length), laValues, 0)

		Else
			For i = 0 To UpperBound
				laValues(i) = mValues(i).Ticks
			Next

		End If

		Return laValues
	End Function

	Public Function GetValuesAsTicks(ByVal aIndexes As ArraySegment(Of Integer)) As Long()
		Dim i, liValue As Integer
		Dim laValues() As Long

		If aIndexes.Count = 0 Then Return Array.Empty(Of Long)()
		Dim laIndexes() As Integer = aIndexes.Array
		laValues = New Long(aIndexes.Count - 1) {}

		If IsMapped Then

			' This uses the same threshold as GetValues: a few values out of a large array are
			' read by seeking, anything else by reading everything once.
			If aIndexes.Count < 100000 AndAlso Length - aIndexes.Count > 1000000 Then
				' Iterate and going to the Array at each index if only a few of a large number of elements are being retrieved.
				' Otherwise, it will be much faster to get the entire array below.

				' iterate array--too slow to memory-map if too much a ratio between number of values retrieved vs. total array population.
				For i = aIndexes.Offset To aIndexes.Offset + aIndexes.Count - 1
					MappedReader.BaseStream.Seek(laIndexes(i) * ElementByteSize, SeekOrigin.Begin)
					laValues(liValue) = MappedReader.ReadInt64
					liValue += 1

				Next

			Else
				' get entire array--too Slow to memory-map if too many elements are retrieved.
				Dim laAry() As Long = GetValuesAsTicks()
				For i = aIndexes.Offset To aIndexes.Offset + aIndexes.Count - 1
					laValues(liValue) = laAry(laIndexes(i))
					liValue += 1

				Next

			End If

		Else

			For i = aIndexes.Offset To aIndexes.Offset + aIndexes.Count - 1
				laValues(liValue) = mValues(laIndexes(i)).Ticks
				liValue += 1

			Next

		End If

		Return laValues
	End Function

	Public Function GetValuesAsTicks(ByVal aiIndexes() As Integer) As Long()
		' The whole index array is used as one segment.
		Return GetValuesAsTicks(New ArraySegment(Of Integer)(aiIndexes))
	End Function

	Protected Overrides Sub SetValues(ByVal aoNewValues As ArraySegment(Of Date), ByVal aiTargetIndex As Integer)
		If aoNewValues.Count = 0 Then Return
		' The values must fit in the current length, because this method never grows the
		' array.
		If aoNewValues.Count + aiTargetIndex > Length Then Throw New ArgumentOutOfRangeException(NameOf(aiTargetIndex))

		If IsMapped Then
			MappedFile.Position = aiTargetIndex * ElementByteSize

			For i As Integer = aoNewValues.Offset To aoNewValues.Offset + aoNewValues.Count - 1
				' Each value is written as its 8-byte Ticks, one after another from
				' aiTargetIndex.
				MappedWriter.Write(aoNewValues.Array(i).Ticks)
			Next

			MappedWriter.Flush()

		Else
			Array.Copy(aoNewValues.Array, aoNewValues.Offset, mValues, aiTargetIndex, aoNewValues.Count)

		End If

		OnPropertyChanged()

	End Sub

	''' <summary>
	''' Resizes and sets values.
	''' </summary>
	''' <param name="aNewTicks">New values to set.</param>
	Public Overloads Sub SetValues(ByVal aNewTicks() As Long)
		' Nothing or an empty array leaves the property with length 0.
		If aNewTicks Is Nothing OrElse aNewTicks.Length = 0 Then
			Resize(0, False)
		Else
			Ready = False
			Resize(aNewTicks.Length, False)
			' Ready is restored before the values are written, so the notification raised by
			' SetValues sees Ready as True.
			Ready = True
			SetValues(aNewTicks, 0)
		End If
	End Sub

	Public Overloads Sub SetValues(ByVal aNewTicks() As Long, ByVal aTargetIndex As Integer)
		Dim loSegment As New ArraySegment(Of Long)(aNewTicks)
		SetValues(loSegment, aTargetIndex)
	End Sub

	Public Overloads Sub SetValues(ByVal aNewTicks As ArraySegment(Of Long))
		If aNewTicks.Count = 0 Then
			Resize(0, False)
		Else
			Ready = False
			Resize(aNewTicks.Count, False)
			Ready = True
			SetValues(aNewTicks, 0)
		End If
	End Sub

	Public Overloads Sub SetValues(ByVal aNewTicks As ArraySegment(Of Long), ByVal aTargetIndex As Integer)
		If aNewTicks.Count = 0 Then Return
		' The ticks must fit in the current length, because the array is not grown here.
		If aNewTicks.Count + aTargetIndex > Length Then Throw New ArgumentOutOfRangeException(NameOf(aTargetIndex))

		If IsMapped Then
			MappedFile.Position = aTargetIndex * ElementByteSize
			' Ticks are written as raw 8-byte values, which is the mapped layout.
			Arrays.CopyToStream(aNewTicks, MappedFile)

		Else

			For i As Integer = 0 To aNewTicks.Count - 1
				' In memory, each tick count is turned into a Date.
				mValues(aTargetIndex + i) = New Date(aNewTicks(i))
			Next

		End If

		OnPropertyChanged()

	End Sub

	Public Overrides Sub SetValue(ByVal Value As Date, ByVal Index As Integer)
		If IsMapped Then
			MappedWriter.Seek(Index * ElementByteSize, SeekOrigin.Begin)
			MappedWriter.Write(Value.Ticks)

		Else
			mValues(Index) = Value

		End If

		' Raised on every write, even when the value is unchanged.
		OnPropertyChanged()
	End Sub

	Public Function GetMin() As Date
		' Works on Ticks, so mapped and in-memory arrays share one path.
		Dim laValues() As Long = GetValuesAsTicks()
		Dim lMin As Long

		If laValues.Length <> 0 Then
			lMin = laValues(0)

			For i = 0 To laValues.Length - 1

				If lMin > laValues(i) Then
					lMin = laValues(i)

				End If
			Next

		End If

		' An empty array gives New Date(0), which is Date.MinValue.
		Return New Date(lMin)
	End Function

	Public Function GetMax() As Date
		Dim laValues() As Long = GetValuesAsTicks()
		Dim lMin As Long

		If laValues.Length <> 0 Then
			lMin = laValues(0)

			For i = 0 To laValues.Length - 1

				If lMin < laValues(i) Then
					lMin = laValues(i)

				End If
			Next

		End If

		' An empty array gives New Date(0), which is Date.MinValue.
		Return New Date(lMin)
	End Function

	''' <summary>
	''' Sort indexes of the current values or another array.
	''' </summary>
	Public Overrides Sub Sort(ByVal aiSortedIndexes() As Integer)
		' Gathers the values in the given index order and replaces the array. For example,
		' values [c, a, b] with indexes [1, 2, 0] become [a, b, c]. The new length equals the
		' number of indexes.
		Dim laTicks() As Long = GetValuesAsTicks(aiSortedIndexes)
		SetValues(laTicks)
	End Sub

	''' <summary>
	''' Adds new values.
	''' </summary>
	''' <param name="aNewTicks">New values to add.</param>
	Public Sub Append(ByVal aNewTicks() As Long)
		Dim liOriginalLength As Integer

		If aNewTicks.Length > 0 Then
			liOriginalLength = Length
			' Only the new tail from liOriginalLength onward is written below.
			Resize(Length + aNewTicks.Length, True)

			If IsMapped Then
				' SetValues raises the notification on this path, so the in-memory path raises
				' its own, and each Append notifies once.
				SetValues(New ArraySegment(Of Long)(aNewTicks), liOriginalLength)

			Else

				For i = 0 To aNewTicks.Length - 1
					mValues(liOriginalLength + i) = New Date(aNewTicks(i))
				Next

				OnPropertyChanged()

			End If

		End If
	End Sub

	''' --------------------------------------------------------------------------------
	''' <summary>
	'''   Search for Date values in ascending order.
	''' </summary>
	''' <param name="adValue">
	'''   The object to locate. 
	''' </param>
	''' <returns>
	'''   The zero-based index of the element if found.  If not found, then the bitwise
	'''   complement of the index where the value should belong.
	''' </returns>
	''' --------------------------------------------------------------------------------
	Public Overloads Function BinarySearch(ByVal adValue As Date) As Integer
		Return BinarySearch(adValue, 0)
	End Function

	''' --------------------------------------------------------------------------------
	''' <summary>
	'''   Search for Date values in ascending order starting at a given index.
	''' </summary>
	''' <param name="adValue">
	'''   The object to locate. 
	''' </param>
	''' <param name="aiStartIndex">
	'''   The starting index.
	''' </param>
	''' <returns>
	'''   The zero-based index of the element if found.  If not found, the bitwise
	'''   complement of the index where the value should belong.
	''' </returns>
	''' --------------------------------------------------------------------------------
	Public Overloads Function BinarySearch(ByVal adValue As Date, ByVal aiStartIndex As Integer) As Integer
		Dim i As Integer
		Dim liLow As Integer = aiStartIndex
		Dim liHigh As Integer = UpperBound
		Dim lCompare As Integer

		' An empty array throws here instead of returning a complement.
		If Length = 0 Then Throw New ArgumentNullException(NameOf(adValue))

		' The elements from aiStartIndex onward must be in ascending order. When the value is
		' not found, Not liLow is returned, so an insertion point of 3 gives -4.
		While liLow <= liHigh
			' for average
			i = Convert.ToInt32(liLow + (liHigh - liLow) / 2.0R)
			lCompare = adValue.CompareTo(GetValue(i))

			If lCompare = 0 Then
				' found
				Return i

			ElseIf lCompare < 0 Then
				liHigh = i - 1

			Else
				liLow = i + 1

			End If
		End While

		' not found
		Return Not liLow
	End Function

	Public Overloads Function BinarySearchClosest(ByVal adValue As Date) As Integer
		Return BinarySearchClosest(adValue, 0)
	End Function

	Public Overloads Function BinarySearchClosest(ByVal adValue As Date, ByVal aiStartIndex As Integer) As Integer
		Dim liResult As Integer

		' After a negative result is complemented, liResult is the first index whose value is
		' greater than adValue, or Length when there is none.
		liResult = BinarySearch(adValue, aiStartIndex)

		' not found--get bitwise complement where value belongs in ascending order
		If liResult < 0 Then liResult = Not liResult

		' Closeness is measured in seconds. With liResult strictly inside the range, liResult
		' - 1 and liResult + 1 are both valid indexes. A tie between neighbours falls to Case
		' Else and returns liResult.
		If liResult > aiStartIndex And liResult < UpperBound Then
			' between the start and stop indexes (not on either extreme)
			' -----------------------------------------------------------

			Select Case True

				Case Math.Abs((adValue - GetValue(liResult - 1)).TotalSeconds) < Math.Abs((adValue - GetValue(liResult)).TotalSeconds) And
						Math.Abs((adValue - GetValue(liResult - 1)).TotalSeconds) < Math.Abs((adValue - GetValue(liResult + 1)).TotalSeconds)
					' less than the value in question (will not be equal).
					Return liResult - 1

				Case Math.Abs((adValue - GetValue(liResult)).TotalSeconds) < Math.Abs((adValue - GetValue(liResult - 1)).TotalSeconds) And
						Math.Abs((adValue - GetValue(liResult)).TotalSeconds) < Math.Abs((adValue - GetValue(liResult + 1)).TotalSeconds)
					' equal to the value in question (if found).
					Return liResult

				Case Math.Abs((adValue - GetValue(liResult + 1)).TotalSeconds) < Math.Abs((adValue - GetValue(liResult - 1)).TotalSeconds) And
						Math.Abs((adValue - GetValue(liResult + 1)).TotalSeconds) < Math.Abs((adValue - GetValue(liResult)).TotalSeconds)
					' greater than the value in question (will not be equal).
					Return liResult + 1

				Case Else
					Return liResult

			End Select

		ElseIf liResult = aiStartIndex AndAlso Length > 1 Then
			' at starting bound of ascending array
			' ------------------------------------
			If Math.Abs((adValue - GetValue(liResult + 1)).TotalSeconds) < Math.Abs((adValue - GetValue(liResult)).TotalSeconds) Then
				' At the lower bound only the next element is compared, and a tie keeps
				' liResult.
				Return liResult + 1

			Else
				Return liResult

			End If

		ElseIf liResult = UpperBound AndAlso Length > 1 Then
			' at ending bound of ascending array
			' ----------------------------------
			If Math.Abs((adValue - GetValue(liResult - 1)).TotalSeconds) < Math.Abs((adValue - GetValue(liResult)).TotalSeconds) Then
				Return liResult - 1

			Else
				Return liResult

			End If

		ElseIf liResult = Length Then
			' array length which happens to also be one number more than the last index of the array
			Return UpperBound

		Else
			' 0 length or start index might be greater than last index
			Return 0

		End If

	End Function

	Public Overrides Function ValuesMatch(ByVal aoComparison As ArrayProperty(Of Date)) As Boolean
		Dim i As Integer

		If aoComparison Is Nothing Then
			Return False

		ElseIf Length <> aoComparison.Length Then
			Return False

		Else
			For i = 0 To UpperBound

				' Compared through GetValue so mapped and in-memory arrays compare alike. Date
				' equality ignores Kind.
				If GetValue(i) <> aoComparison.GetValue(i) Then
					Return False
				End If

			Next

			Return True

		End If
	End Function

End Class
