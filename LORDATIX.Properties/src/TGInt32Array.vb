' Keeps an array of 32-bit integers in memory (mValues) or in a disk-mapped file, choosing by
' IsMapped on every read and write. Each element takes 4 bytes, so the file offset is index times
' 4. SetValue and the segment SetValues raise OnPropertyChanged after storing. Units are refused:
' SetUnit always throws, and the unit overload of SetValues passes the array on only when given
' None.
Imports System.IO

Public Class TGInt32Array : Inherits ArrayPropertyNumeric(Of Integer)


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
		MyBase.New(aiID, asName, eDataType.DTInt32Array, 4, asDiskMapPath)
	End Sub

#End Region

	Public Overrides Function GetValue(ByVal aiIndex As Integer) As Integer

		If Me.IsMapped Then
			Me.MappedReader.BaseStream.Seek(aiIndex * Me.ElementByteSize, SeekOrigin.Begin)
			Return Me.MappedReader.ReadInt32
		Else
			Return mValues(aiIndex)
		End If

	End Function

	Public Overrides Sub SetValue(ByVal Value As Integer, ByVal Index As Integer)

		If Me.IsMapped Then
			' Index 3 places the writer at byte 12 before writing one Int32.
			Me.MappedWriter.Seek(Index * Me.ElementByteSize, SeekOrigin.Begin)
			Me.MappedWriter.Write(Value)
		Else
			mValues(Index) = Value
		End If

		Me.OnPropertyChanged()

	End Sub

	Protected Overrides Sub SetValues(ByVal aoNewValues As ArraySegment(Of Integer), ByVal aiTargetIndex As Integer)

		' An empty segment leaves the data unchanged and raises no notification.
		If aoNewValues.Count = 0 Then Return
		' Example: with Length 6, target 4 takes at most 2 values; 3 values give 7 > 6 and throw.
		If aoNewValues.Count + aiTargetIndex > Me.Length Then
			Throw New ArgumentOutOfRangeException(NameOf(aiTargetIndex))
		Else
			If Me.IsMapped Then
				Me.MappedFile.Position = aiTargetIndex * Me.ElementByteSize
				Arrays.CopyToStream(aoNewValues, Me.MappedFile)
			Else
				Array.Copy(aoNewValues.Array, aoNewValues.Offset, Me.mValues, aiTargetIndex, aoNewValues.Count)
			End If

			'Thread-safe invocation
			Me.OnPropertyChanged()
		End If

	End Sub

	Public Overrides Function ValuesMatch(ByVal aoComparison As ArrayProperty(Of Integer)) As Boolean

		' Reads both sides through GetValue, so a mapped array compares equal to an in-memory one
		' holding the same numbers.
		If aoComparison Is Nothing OrElse Me.Length <> aoComparison.Length Then
			Return False
		Else
			For liIndex As Integer = 0 To Me.UpperBound
				If Me.GetValue(liIndex) <> aoComparison.GetValue(liIndex) Then
					Return False
				End If
			Next
		End If

		Return True

	End Function

	''' <summary>
	''' Integer arrays carry no unit, as with TGByte: a unit change is refused, and values given
	''' in a unit are taken only when that unit is None.
	''' </summary>
	Public Overrides Sub SetUnit(ByVal aiNewUnit As Units.eUnit, ByVal abConvert As Boolean)
		Throw New NotSupportedException()
	End Sub

	Public Overloads Overrides Sub SetValues(ByVal aoNewValues() As Integer, ByVal aiUnit As Units.eUnit)
		If aiUnit <> Units.eUnit.None Then Throw New NotSupportedException()
		Me.SetValues(aoNewValues)
	End Sub

End Class
