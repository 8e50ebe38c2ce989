''' <summary>
''' Holds one listed file's path, timestamp and size; Create builds it from a pipe-separated line
''' only when every filter passes.
''' </summary>
Public NotInheritable Class TccFile
	''' <summary>
	''' Datum des Files
	''' </summary>
	Public ReadOnly Property FileDate As DateTime

	Public ReadOnly Property Path As String

	Public ReadOnly Property Size As Integer

	Private Sub New(aPath As String, aDate As DateTime, aSize As Integer)
		FileDate = aDate
		Path = aPath
		Size = aSize
	End Sub

	Friend Shared Function Create(aLine As String, aMinDate As DateTime, aMaxDate As DateTime) As TccFile
		Dim _Line As String
		Dim _Path As String
		Dim _Date As DateTime
		Dim _Size As Integer
		Dim _Ret As TccFile = Nothing

		Try

			' Lines without a slash are skipped; fields 3, 4 and 5 hold timestamp, size and path.
			If aLine.IndexOf("/"c) <> -1 Then
				_Line = aLine
				_Path = _Line.Split("|"c)(5)
				Integer.TryParse(_Line.Split("|"c)(4), _Size)


				If DateTime.TryParseExact(_Line.Split("|"c)(3), "yyyy-MM-dd HH:mm:ss.fff", Globalization.DateTimeFormatInfo.InvariantInfo, Globalization.DateTimeStyles.None, _Date) Then
					Dim _File As DateTime = _Date.Date
					' Only the calendar date is range-checked, so any time on aMaxDate's day
					' passes; a missing or unparsable size stays 0 and rejects the line.
					If _File >= aMinDate AndAlso _File <= aMaxDate AndAlso _Size > 0 Then
						_Ret = New TccFile(_Path, _Date, _Size)
					End If
				End If

			End If

		Catch ex As Exception
			ReaderUtils.LogException(Of FileSourceManagerTccServer)(ex)


		End Try

		Return _Ret

	End Function

End Class
