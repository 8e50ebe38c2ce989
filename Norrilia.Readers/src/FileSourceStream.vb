''' <summary>
''' Wraps a single caller-supplied stream as a file source under one name, handing out that same
''' stream, rewound when possible. Only index 0 and the parameterless OpenStream are served;
''' path-based access, retrieval and Update raise NotImplementedException.
''' </summary>
Public NotInheritable Class FileSourceStream
	Inherits LORDATIX.FileSource

	Private Property SourceStream As System.IO.Stream

	Public Sub New(aoStream As System.IO.Stream, asName As String)
		MyBase.New()
		ID = ReaderUtils.CreateKey()
		SourceStream = aoStream
		Paths.Add(asName)
	End Sub

	''' <summary>
	''' The source takes ownership of the wrapped stream and disposes it with itself.
	''' </summary>
	Protected Overrides Sub Dispose(disposing As Boolean)
		If SourceStream IsNot Nothing Then SourceStream.Dispose()
		MyBase.Dispose(disposing)
	End Sub
	Public Overrides Sub Update()
		Throw New NotImplementedException()
	End Sub


	''' <summary>
	''' Every call returns the same instance, so a caller that disposes it leaves nothing usable for
	''' later opens.
	''' </summary>
	Public Overrides Function OpenStream() As System.IO.Stream
		If SourceStream.CanSeek Then
			SourceStream.Position = 0
		End If

		Return SourceStream
	End Function

	Public Overrides Function OpenStream(aiIndex As Integer) As System.IO.Stream
		If aiIndex = 0 Then
			Return OpenStream()
		Else
			Throw New ArgumentOutOfRangeException(NameOf(aiIndex), "Must be 0.")
		End If
	End Function

	Public Overrides Function OpenStream(asPath As String) As System.IO.Stream
		Throw New NotImplementedException()
	End Function

	Public Overrides Function RetrieveFile() As Boolean
		Throw New NotImplementedException()
	End Function

	Public Overrides Function RetrieveFile(aiIndex As Integer) As Boolean
		Throw New NotImplementedException()
	End Function


	Public Overrides Function RetrieveFile(asPath As String) As Boolean
		Throw New NotImplementedException()
	End Function

End Class
