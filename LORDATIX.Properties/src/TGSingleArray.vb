' Defines three types: a unit-aware Single array kept in memory or in a disk-mapped file, a string
' value, and a string array that works only in memory. Single-array reads and writes branch on
' IsMapped, going either to mValues or through a reader, writer or stream over the mapped file.
' Unit-aware overloads convert between the caller's unit and the one in NumericInfo, then pass the
' result to the plain overloads. Element writes raise OnPropertyChanged, while the string value
' raises it only when the text actually changes. The string array throws NotImplementedException
' for any mapped access.
Imports System.Globalization
Imports LORDATIX.Units

Public Class TGSingleArray
  Inherits ArrayPropertyNumeric(Of Single)

  ''' <summary>
  ''' Every constructor chains to the three-argument one, filling in 0 or empty strings for the
  ''' missing arguments.
  ''' </summary>
  Public Sub New()
    Me.New(0, "", "")
  End Sub

  Public Sub New(ByVal aiID As Integer)
    Me.New(aiID, "", "")
  End Sub

  Public Sub New(ByVal asDiskMapPath As String)
    Me.New(0, "", asDiskMapPath)
  End Sub

  Public Sub New(ByVal aiID As Integer, ByVal asName As String)
    Me.New(aiID, asName, "")
  End Sub

  Public Sub New(ByVal aiID As Integer, ByVal asName As String, ByVal asDiskMapPath As String)
    MyBase.New(aiID, asName, eDataType.DTSingleArray, 4, asDiskMapPath)
  End Sub

  ''' <summary>
  ''' Works on a copy from GetValues; a descending array is searched in reverse order, and the found
  ''' index is mapped back afterwards with UpperBound minus index.
  ''' </summary>
  Public Function FindNearestIndex(ByVal afValue As Single) As Integer
    Dim lbReverse As Boolean
    Dim loArray() As Single = Me.GetValues
    Dim liIndex As Integer
    
    'is the array sorted ?
    If loArray.Length > 0 AndAlso loArray.First > loArray.Last Then
      lbReverse = True
      Array.Reverse(loArray)
    End If
    
    liIndex = Array.BinarySearch(loArray, afValue)
    If liIndex < 0 Then
      ' Xor -1 is the bitwise complement, which turns a missed search into the insertion point:
      ' for [1,3,5] and 3.9 the search returns -3, which becomes 2.
      liIndex = liIndex Xor -1
      If liIndex >= Me.Length Then
        liIndex = Me.UpperBound
      Else
        If liIndex <> 0 Then
          ' The lower neighbour wins only when it is strictly closer: with 3.9, |5-3.9|=1.1
          ' exceeds |3.9-3|=0.9, so the index drops to 1; a tie keeps the upper index.
          If Math.Abs(loArray(liIndex) - afValue) > Math.Abs(afValue - loArray(liIndex - 1)) Then
            liIndex -= 1
          End If
        End If
      End If
    End If
    
    'was the array sorted ?
    If lbReverse Then liIndex = Me.UpperBound - liIndex
    
    Return liIndex
  End Function

  Public Overloads Overrides Function GetValue(ByVal aiIndex As Integer) As Single
    If Me.IsMapped Then
      ' Seeks to the element's byte offset on each call, so this read moves the shared reader's
      ' position.
      Me.MappedReader.BaseStream.Seek(aiIndex * Me.ElementByteSize, IO.SeekOrigin.Begin)
      Return Me.MappedReader.ReadSingle
    Else
      GetValue = Me.mValues(aiIndex)
    End If
  End Function

  Public Overloads Function GetValues(ByVal aoUnit As Unit) As Single()
    If aoUnit Is Nothing Then Return Me.GetValues()
    Return GetValues(aoUnit.ID)
  End Function

  Public Overloads Function GetValues(ByVal aiUnitID As eUnit) As Single()
    ' eUnit 0 returns the values as stored, with no conversion.
    If aiUnitID = 0 Then Return Me.GetValues
    Dim loValues() As Single = Me.GetValues
    ' ConvertArray converts in place; a failed conversion returns an empty array instead of
    ' throwing.
    If UnitConversion.ConvertArray(loValues, Me.NumericInfo.Unit.ID, aiUnitID) = True Then
      Return loValues
    Else
      Return Array.Empty(Of Single)
    End If
  End Function

  ''' <inheritdoc />
  ''' <remarks>Does not check that the indexes are valid.</remarks>
  Public Overloads Function GetValues(ByVal aiIndexes() As Integer, ByVal aiUnitID As eUnit) As Single()
    ' Returns before any index is read, so indexes given for an empty array are never looked up.
    If Me.Length = 0 Then Return Array.Empty(Of Single)

    Dim loValues() As Single = MyBase.GetValues(aiIndexes)
    If aiUnitID = 0 Then Return loValues

    If UnitConversion.ConvertArray(loValues, Me.NumericInfo.Unit.ID, aiUnitID) = True Then
      Return loValues
    Else
      Return Array.Empty(Of Single)
    End If
  End Function

  Public Overloads Function GetValues(ByVal aoIndexes As ArraySegment(Of Integer), ByVal aiUnitID As eUnit) As Single()
    If Me.Length = 0 Then Return Array.Empty(Of Single)

    Dim loValues() As Single = Me.GetValues(aoIndexes)
    If aiUnitID = 0 Then Return loValues

    If UnitConversion.ConvertArray(loValues, Me.NumericInfo.Unit.ID, aiUnitID) = True Then
      Return loValues
    Else
      Return Array.Empty(Of Single)
    End If
  End Function

  Public Overloads Overrides Sub SetValue(ByVal Value As Single, ByVal Index As Integer)
    ' Mapped writes go through MappedWriter at the element's byte offset; both branches raise the
    ' change event.
    If Me.IsMapped Then
      Me.MappedWriter.Seek(Index * Me.ElementByteSize, IO.SeekOrigin.Begin)
      Me.MappedWriter.Write(Value)
    Else
      Me.mValues(Index) = Value
    End If
    Me.OnPropertyChanged()
  End Sub

  Public Overloads Sub SetValue(ByVal Value As Single, ByVal Index As Integer, _
      ByVal aiUnit As eUnit)

    Dim New_Value As Single

    ' Converts from the caller's unit to the stored one; if ConvertScalar fails, nothing is
    ' written and no event is raised.
    If UnitConversion.ConvertScalar(Value, New_Value, aiUnit, Me.NumericInfo.Unit.ID) = True Then
      Me.SetValue(New_Value, Index)
    End If

  End Sub

  ''' <summary>
  ''' Clearing to None, or setting a unit on an array that has none, changes only the unit and
  ''' display flag; stored values are never converted in those cases.
  ''' </summary>
  Public Overrides Sub SetUnit(ByVal aiNewUnit As eUnit, ByVal abConvert As Boolean)

    If aiNewUnit = eUnit.None Then
      Me.NumericInfo.Unit = Nothing
      Me.NumericInfo.UpdateDisplayFormat = True
      Return
    End If

    If Not Me.NumericInfo.HasUnits Then
      Me.NumericInfo.Unit = UnitConversion.Units(aiNewUnit)
      Me.NumericInfo.UpdateDisplayFormat = True
      Return
    End If

    If aiNewUnit <> Me.NumericInfo.Unit.ID Then
      If abConvert = True AndAlso Me.Length > 0 Then
        ' On the mapped path this buffer is replaced by the copy from GetValues, which is
        ' converted in place; the unmapped path converts mValues into it.
        Dim loNewValues(Me.UpperBound) As Single
        If Me.IsMapped Then
          loNewValues = Me.GetValues
          If UnitConversion.ConvertArray(loNewValues, Me.NumericInfo.Unit.ID, aiNewUnit) = True Then
            Me.SetValues(loNewValues)
          End If
        Else
          If UnitConversion.ConvertArray(Me.mValues, loNewValues, Me.NumericInfo.Unit.ID, aiNewUnit) = True Then
            Me.SetValues(loNewValues)
          End If
        End If
      End If
      ' The unit switches whether or not the values were converted, so when abConvert is False the
      ' existing numbers are read in the new unit.
      Me.NumericInfo.Unit = UnitConversion.Units(aiNewUnit)
      Me.NumericInfo.UpdateDisplayFormat = True
    End If

  End Sub

  ''' <summary>
  ''' An array with no unit adopts the caller's unit without converting; a matching unit stores the
  ''' values directly, and any other unit is converted into the stored unit first.
  ''' </summary>
  Public Overloads Overrides Sub SetValues(ByVal aoNewValues() As Single, ByVal aiUnit As eUnit)

    ' An array without a unit takes the caller's unit, as the first SetUnit does.
    If Not Me.NumericInfo.HasUnits Then
      If aiUnit <> eUnit.None Then Me.SetUnit(aiUnit, False)
      Me.SetValues(aoNewValues)
      Return
    End If

    If aiUnit = Me.NumericInfo.Unit.ID Then
      Me.SetValues(aoNewValues)
      Return
    End If

    ' Converting into a separate array leaves the caller's array unchanged; if conversion fails,
    ' nothing is stored.
    Dim loNewValues(aoNewValues.Length - 1) As Single

    If UnitConversion.ConvertArray(aoNewValues, loNewValues, aiUnit, Me.NumericInfo.Unit.ID) Then
      Me.SetValues(loNewValues)
    End If

  End Sub

  Protected Overloads Overrides Sub SetValues(ByVal aoNewValues As ArraySegment(Of Single), _
      ByVal aiTargetIndex As Integer)

    'Check to see that there are items to copy.
    If aoNewValues.Count = 0 Then
      Return
    End If

    'Make sure that the new values will fit into the array.
    If aoNewValues.Count + aiTargetIndex > Me.Length Then
      ' For example, Length 10, aiTargetIndex 8 and 3 values give 11 > 10, which throws.
      Throw New ArgumentOutOfRangeException("aiTargetIndex")
    End If

    If Me.IsMapped Then
      ' The stream position is a byte offset, so the element index is scaled by the element size.
      Me.MappedFile.Position = aiTargetIndex * Me.ElementByteSize
      Arrays.CopyToStream(aoNewValues, MappedFile)
    Else
      Array.Copy(aoNewValues.Array, aoNewValues.Offset, Me.mValues, aiTargetIndex, aoNewValues.Count)
    End If

    Me.OnPropertyChanged()

  End Sub

  Public Overloads Sub SetValues(ByVal aoNewValues As ArraySegment(Of Single), ByVal aUnitID As eUnit)

    ' Comparing with Nothing tests for eUnit 0, which is accepted only when no unit is held.
    If aUnitID = Nothing Then
      If Me.NumericInfo.Unit Is Nothing Then
        Me.SetValues(aoNewValues)
      Else
        Throw New ArgumentException("Unit not allowed.", NameOf(aUnitID))
      End If
      Return
    End If

    ' An array without a unit takes the caller's unit, as the first SetUnit does.
    If Not Me.NumericInfo.HasUnits Then Me.SetUnit(aUnitID, False)
    ' An empty segment skips conversion, since it has nothing to convert.
    If aUnitID = Me.NumericInfo.Unit.ID OrElse aoNewValues.Count = 0 Then
      Me.SetValues(aoNewValues)
      Return
    End If

    Dim loNewValues(aoNewValues.Count - 1) As Single
    ' The segment is copied first because ConvertArray works in place and must not change the
    ' caller's array.
    Array.Copy(aoNewValues.Array, aoNewValues.Offset, loNewValues, 0, aoNewValues.Count)

    If UnitConversion.ConvertArray(loNewValues, aUnitID, Me.NumericInfo.Unit.ID) Then
      Me.SetValues(loNewValues)
    End If

  End Sub

  ''' <summary>
  ''' Arrays match only if both have units or both have none and every element is equal after the
  ''' other array is converted into this array's unit.
  ''' </summary>
  Public Overrides Function ValuesMatch(ByVal aoComparison As ArrayProperty(Of Single)) As Boolean

    If aoComparison Is Nothing Then Return False

    Dim loArray As TGSingleArray = TryCast(aoComparison, TGSingleArray)

    If Me.Length <> loArray.Length Then Return False

    Dim loValues1() As Single
    Dim loValues2() As Single

    If Me.NumericInfo.HasUnits = True Then
      If loArray.NumericInfo.HasUnits = False Then Return False
      If Me.NumericInfo.Unit.ID = loArray.NumericInfo.Unit.ID Then
        If Me.IsMapped = True Then
          loValues1 = Me.GetValues()
        Else
          ' Unmapped arrays are compared through mValues directly, without copying.
          loValues1 = Me.mValues
        End If
        If loArray.IsMapped = True Then
          loValues2 = loArray.GetValues()
        Else
          loValues2 = loArray.mValues
        End If
      Else
        If Me.IsMapped = True Then
          loValues1 = Me.GetValues()
        Else
          loValues1 = Me.mValues
        End If
        Try
          ' A failed conversion returns an empty array, and the length check rejects it; an
          ' exception also counts as no match.
          loValues2 = loArray.GetValues(Me.NumericInfo.Unit.ID)
          If loValues2.Length <> Me.Length Then Return False
        Catch ex As Exception
          Return False
        End Try
      End If
    Else
      If loArray.NumericInfo.HasUnits = True Then Return False
      If Me.IsMapped = True Then
        loValues1 = Me.GetValues()
      Else
        loValues1 = Me.mValues
      End If
      If loArray.IsMapped = True Then
        loValues2 = loArray.GetValues()
      Else
        loValues2 = loArray.mValues
      End If
    End If

    If loValues1 IsNot Nothing AndAlso loValues2 IsNot Nothing Then
      For liIndex As Integer = 0 To Me.UpperBound
        ' Uses exact Single comparison, so a NaN element never equals anything and makes the
        ' arrays differ.
        If loValues1(liIndex) <> loValues2(liIndex) Then Return False
      Next liIndex
      Return True
    Else
      Return False
    End If

  End Function

  Public Overloads Function ValueToString(ByVal aiIndex As Integer) As String
    Return Me.GetValue(aiIndex).ToString(CultureInfo.CurrentCulture)
  End Function

  Public Function BinarySearchClosest(ByVal aoValue As Single) As Integer
    Return Me.BinarySearchClosest(aoValue, 0)
  End Function

  ''' <summary>
  ''' Searches from aiStartIndex, then picks the closest of the found element and its neighbours: a
  ''' search result of -3 over [0,10,20,30] for 12 gives index 2, and the distances 2, 8 and 18
  ''' choose index 1.
  ''' </summary>
  Public Function BinarySearchClosest(ByVal aoValue As Single, ByVal aiStartIndex As Integer) As Integer
    Dim liClosestIndex As Integer
    Dim liCorrectIndex As Integer
    Dim ldUpValue As Double
    Dim ldDownValue As Double
    Dim ldValue As Double

    liCorrectIndex = Me.BinarySearch(aoValue, aiStartIndex)

    If liCorrectIndex < 0 Then
      'This means there was no exact match, so 
      liCorrectIndex = Not liCorrectIndex
    End If

    ' An interior index checks both neighbours; a strict minimum wins, and any tie keeps the found
    ' index.
    If liCorrectIndex > aiStartIndex And liCorrectIndex < Me.UpperBound Then
      ldDownValue = Math.Abs(aoValue - Me.GetValue(liCorrectIndex - 1))
      ldValue = Math.Abs(aoValue - Me.GetValue(liCorrectIndex))
      ldUpValue = Math.Abs(aoValue - Me.GetValue(liCorrectIndex + 1))

      If ldDownValue < ldValue And ldDownValue < ldUpValue Then
        liClosestIndex = liCorrectIndex - 1
      ElseIf ldValue < ldDownValue And ldValue < ldUpValue Then
        liClosestIndex = liCorrectIndex
      ElseIf ldUpValue < ldDownValue And ldUpValue < ldValue Then
        liClosestIndex = liCorrectIndex + 1
      Else
        liClosestIndex = liCorrectIndex
      End If

    ElseIf liCorrectIndex = aiStartIndex AndAlso Me.Length > 1 Then

      ' At the start index only the next element is checked.
      ldUpValue = Math.Abs(aoValue - Me.GetValue(liCorrectIndex + 1))
      ldValue = Math.Abs(aoValue - Me.GetValue(liCorrectIndex))

      If ldUpValue < ldValue Then
        liClosestIndex = liCorrectIndex + 1
      Else
        liClosestIndex = liCorrectIndex
      End If

    ElseIf liCorrectIndex = Me.UpperBound AndAlso Me.Length > 1 Then

      ' At the last index only the previous element is checked.
      ldDownValue = Math.Abs(aoValue - Me.GetValue(liCorrectIndex - 1))
      ldValue = Math.Abs(aoValue - Me.GetValue(liCorrectIndex))

      If ldDownValue < ldValue Then
        liClosestIndex = liCorrectIndex - 1
      Else
        liClosestIndex = liCorrectIndex
      End If

    ElseIf liCorrectIndex = Me.Length Then
      ' An index past the end falls back to the last element.
      liClosestIndex = Me.UpperBound
    Else
      ' All remaining cases, including an array of one element, resolve to index 0.
      liClosestIndex = 0
    End If

    Return liClosestIndex
  End Function

End Class
Public Class TGString
  Inherits ValueProperty(Of String)

  Public Sub New()
    Me.New(0, "")
  End Sub

  Public Sub New(ByVal aiID As Integer)
    Me.New(aiID, "")
  End Sub

  Public Sub New(ByVal aiID As Integer, ByVal asName As String)
    MyBase.New(aiID, asName, eDataType.DTString, 0)
    ' Starts with an empty string rather than Nothing.
    Me.InternalValue = ""
  End Sub

  Public ReadOnly Property Length As Integer
    Get
      ' Still handles Nothing, because SetValue accepts it.
      If Me.InternalValue Is Nothing Then
        Return 0
      Else
        Return Me.InternalValue.Length
      End If
    End Get
  End Property

  Public Overrides Sub SetValue(ByVal aoValue As String)
    ' An ordinal match returns early, so setting the same text raises no change event.
    If String.Equals(aoValue, Me.InternalValue, StringComparison.Ordinal) Then
      Return
    End If
    Me.InternalValue = aoValue
    Me.OnPropertyChanged()
  End Sub

  ''' <summary>
  ''' Returns the raw value, which can be Nothing after SetValue(Nothing).
  ''' </summary>
  Public Overrides Function ToString() As String
    Return Me.InternalValue
  End Function

  Public Overrides Function ValueMatches(ByVal aoComparison As ValueProperty(Of String)) As Boolean
    If aoComparison Is Nothing Then
      Return False
    Else
      Return String.Equals(Me.InternalValue, aoComparison.GetValue, StringComparison.Ordinal)
    End If
  End Function

End Class
Public Class TGStringArray
  Inherits ArrayProperty(Of String)

  Public Sub New()
    Me.New(0, "", "")
  End Sub

  Public Sub New(ByVal aiID As Integer)
    Me.New(aiID, "", "")
  End Sub

  Public Sub New(ByVal asDiskMapPath As String)
    Me.New(0, "", asDiskMapPath)
  End Sub

  Public Sub New(ByVal aiID As Integer, ByVal asName As String)
    Me.New(aiID, asName, "")
  End Sub

  Public Sub New(ByVal aiID As Integer, ByVal asName As String, ByVal asDiskMapPath As String)
    MyBase.New(aiID, asName, eDataType.DTStringArray, 0, asDiskMapPath)
  End Sub

  Public Overrides Function GetValue(ByVal aiIndex As Integer) As String
    ' Mapped string arrays cannot be read or written element by element.
    If Me.IsMapped = True Then Throw New NotImplementedException
    Return Me.mValues(aiIndex)
  End Function

  Public Overrides Sub SetValue(ByVal Value As String, ByVal Index As Integer)
    If Me.IsMapped = True Then Throw New NotImplementedException
    Me.mValues(Index) = Value
    Me.OnPropertyChanged()
  End Sub

  Protected Overrides Sub SetValues(ByVal aoNewValues As ArraySegment(Of String), ByVal aiTargetIndex As Integer)

    'Check to see that there are items to copy.
    If aoNewValues.Count = 0 Then Return

    'Make sure that the new values will fit into the array.
    If aoNewValues.Count + aiTargetIndex > Me.Length Then Throw New ArgumentOutOfRangeException("aiTargetIndex")

    If Me.IsMapped Then Throw New NotImplementedException

    Array.Copy(aoNewValues.Array, aoNewValues.Offset, Me.mValues, aiTargetIndex, aoNewValues.Count)
    Me.OnPropertyChanged()

  End Sub

  ''' <summary>
  ''' List.Remove drops only the first ordinal-equal match, and the whole array is then rewritten;
  ''' when nothing matches, nothing changes.
  ''' </summary>
  Public Sub Remove(ByVal Value As String)

    If Me.IsMapped Then Throw New NotImplementedException

    Dim loList As New List(Of String)(Me.mValues)

    If loList.Remove(Value) Then
      Me.SetValues(loList.ToArray)
    End If

  End Sub

  Public Overrides Function ValuesMatch(ByVal aoComparison As ArrayProperty(Of String)) As Boolean

    If aoComparison Is Nothing Then Return False

    If Me.Length <> aoComparison.Length Then Return False

    For liIndex As Integer = 0 To Me.UpperBound
      ' Ordinal, case-sensitive comparison, element by element through GetValue.
      If Not String.Equals(Me.GetValue(liIndex), aoComparison.GetValue(liIndex), StringComparison.Ordinal) Then
        Return False
      End If
    Next liIndex

    Return True

  End Function

End Class
