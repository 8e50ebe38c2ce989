' Holds a byte array either in memory (mValues) or, when a disk-map path is given, in a mapped
' file read and written through MappedReader, MappedWriter and MappedFile. Each accessor branches
' on IsMapped, and every write raises the change notification. With an element size of 1, a byte
' offset in the file equals the element index.
Option Strict On

Imports System.IO
Imports LORDATIX
Imports LORDATIX.Units

Public Class TGByteArray

	Inherits ArrayProperty(Of Byte)

	#Region " Constructors "

	Public Sub New()
		MyClass.New(0, String.Empty, String.Empty)
	End Sub

	Public Sub New(ByVal aiID As Integer)
		MyClass.New(aiID, String.Empty, String.Empty)
	End Sub

	Public Sub New(ByVal asDiskMapPath As String)
		MyClass.New(0, String.Empty, asDiskMapPath)
	End Sub

	Public Sub New(ByVal aiID As Integer, ByVal asName As String)
		MyClass.New(aiID, asName, String.Empty)
	End Sub

	Public Sub New(ByVal aiID As Integer, ByVal asName As String, ByVal asDiskMapPath As String)
		MyBase.New(aiID, asName, eDataType.DTByteArray, 1, asDiskMapPath)

	End Sub

	#End Region

	Public Overrides Function GetValue(ByVal aiIndex As Integer) As Byte
		If IsMapped Then
			MappedReader.BaseStream.Seek(aiIndex, SeekOrigin.Begin)
			GetValue = MappedReader.ReadByte

		Else
			GetValue = mValues(aiIndex)

		End If
	End Function

	Public Overrides Sub SetValue(ByVal Value As Byte, ByVal Index As Integer)
		If IsMapped Then
			MappedWriter.Seek((Index * ElementByteSize), SeekOrigin.Begin)
			MappedWriter.Write(Value)

		Else
			mValues(Index) = Value

		End If

		OnPropertyChanged()
	End Sub

	Protected Overrides Sub SetValues(ByVal aoNewValues As ArraySegment(Of Byte), ByVal aiTargetIndex As Integer)
		If aoNewValues.Count = 0 Then Return
		' Bounds are checked before anything is written, so a bad range changes nothing. With
		' Length 10, target 8 and 3 values, 3 + 8 = 11 > 10 and it throws.
		If aoNewValues.Count + aiTargetIndex > Length Then Throw New ArgumentOutOfRangeException(NameOf(aiTargetIndex))

		If IsMapped Then
			MappedFile.Position = aiTargetIndex * ElementByteSize
			Arrays.CopyToStream(aoNewValues, MappedFile)

		Else
			Array.Copy(aoNewValues.Array, aoNewValues.Offset, mValues, aiTargetIndex, aoNewValues.Count)

		End If

		OnPropertyChanged()
	End Sub

	Public Overrides Function ValuesMatch(ByVal aoComparison As ArrayProperty(Of Byte)) As Boolean
		Dim i As Integer

		If aoComparison Is Nothing Then
			Return False

		ElseIf Length <> aoComparison.Length Then
			Return False

		Else
			' Both sides are read through GetValue, so mapped and in-memory arrays compare the
			' same way, and the first differing byte returns False.
			For i = 0 To UpperBound
				If GetValue(i) <> aoComparison.GetValue(i) Then Return False
			Next

			Return True

		End If

	End Function

End Class
