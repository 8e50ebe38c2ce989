' A file source manager that offers neither data retrieval nor readers: both overrides raise
' NotImplementedException instead of returning a result.
Imports LORDATIX

Public NotInheritable Class FileSourceManagerNorriliaNull
	Inherits NorriliaFileSourceManager

	Public Overrides Function RetrieveData(aSource As FileSource, aFileRequested As Boolean, aCancelToken As System.Threading.CancellationToken) As FileSourceResult
		Throw New NotImplementedException()
	End Function

    Public Overrides Function CreateReader(aoSource As FileSource) As FileSourceReader
		Throw New NotImplementedException()
	End Function
End Class
