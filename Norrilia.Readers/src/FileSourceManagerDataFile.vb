' Turns a list of input files into file sources and then picks a data-file reader for each source
' by its extension and, for some extensions, by the first line of its content. The constructors
' wrap each path as a gzip, zip-entry, password-protected zip or uncompressed source and collect
' them in the inherited source list, which Dispose later empties by disposing each one.
' CreateReader is the dispatch point: DetermineFileTypes calls it once per source and hands each
' reader the manager and source. GetServer repeats the Server.xml parsing from the "Machine Id"
' CSV branch but without the fallback to Servers.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports System.Xml.XPath
Imports ICSharpCode.SharpZipLib.Zip
Imports LORDATIX

 ''' <summary>
 ''' FileSourceManager for data files.
 ''' </summary>
Public NotInheritable Class FileSourceManagerDataFile
	Inherits NorriliaFileSourceManager

#Region "Interface"

	Public Sub New(aoFiles As IEnumerable(Of String), asTempPath As String, aoServers As ServerCollection)
		If (aoFiles Is Nothing) Then
			Throw New ArgumentNullException(NameOf(aoFiles))
		End If

		_Servers = aoServers
		_TempPath = asTempPath

		Dim oSource As FileSource = Nothing
		Try
			' oSource holds a newly built source only until it is in mFileSources; it is reset to
			' Nothing after each add, so the Finally block disposes only a source that an
			' exception left unowned.
			For Each sFile As String In aoFiles
				Select Case Path.GetExtension(sFile)
					Case ".gz"
						oSource = New FileSourceGZip(sFile, TempPath)
						mFileSources.Add(oSource)
					Case ".zip"
						' The ZipFile is opened only to list entries; each file entry becomes its
						' own source, addressed by index, and directory entries are skipped.
						Using oZip As ZipFile = New ZipFile(sFile)
							'Only take Files.
							' Files within ZIP's might not be in order ( ~ file time ), therefor UnzipPosition might be unaligned.
							For nIdx As Integer = 0 To CInt(oZip.Count) - 1
								If (oZip.EntryByIndex(nIdx).IsFile = True) Then
									oSource = New FileSourceZipEntry(sFile, TempPath, nIdx)
									mFileSources.Add(oSource)
								End If
							Next
						End Using
					' Archives with this extension are opened as a single zip source using the
					' class's fixed password.
					Case ".vetaimport"
						oSource = New FileSourceZip(New FileSourceSettings() With {.FullPath = sFile,
																											.Password = csNorriliaImportPassword},
																											TempPath)
						mFileSources.Add(oSource)
					Case Else
						oSource = New FileSourceUncompressed(sFile, False)
						mFileSources.Add(oSource)
				End Select
				oSource = Nothing
			Next
		Finally
			If (oSource IsNot Nothing) Then oSource.Dispose()
			oSource = Nothing
		End Try
	End Sub

	Public Sub New(aoSettings As IEnumerable(Of FileSourceSettings), asTempPath As String, aoServers As ServerCollection)
		If (aoSettings Is Nothing) Then
			Throw New ArgumentNullException(NameOf(aoSettings))
		End If

		_Servers = aoServers
		_TempPath = asTempPath

		Dim oSource As FileSource = Nothing
		Try
			For Each oSetting As FileSourceSettings In aoSettings
				Select Case Path.GetExtension(oSetting.FullPath)
					Case ".gz"
						oSource = New FileSourceGZip(oSetting.FullPath, TempPath)
					Case ".zip"
						oSource = New FileSourceZip(oSetting.FullPath, TempPath)
					Case ".vetaimport"
						' Writes the password onto the caller's settings object itself before it
						' is passed to the zip source.
						oSetting.Password = csNorriliaImportPassword
						oSource = New FileSourceZip(oSetting, TempPath)
					Case Else
						oSource = New FileSourceUncompressed(oSetting.FullPath, False)
				End Select
				mFileSources.Add(oSource)
				oSource = Nothing
			Next
		Finally
			If (oSource IsNot Nothing) Then oSource.Dispose()
			oSource = Nothing
		End Try
	End Sub

	''' <summary>
	''' Disposes every collected source before the base class, whatever the value of disposing.
	''' </summary>
	Protected Overrides Sub Dispose(disposing As Boolean)
		For Each oSource In FileSources
			oSource.Dispose()
		Next
		MyBase.Dispose(disposing)
	End Sub

	''' <summary>
	''' Retrieve the data for selected File Sources.
	''' </summary>
	Public Overrides Function RetrieveData(aSource As FileSource,
																				 aFileRequested As Boolean,
																				 aCancelToken As CancellationToken) As FileSourceResult
		If (aSource Is Nothing) Then
			Throw New ArgumentNullException(NameOf(aSource))
		End If

		' With no file requested, Success with no data is returned so the caller can carry on.
		If (aFileRequested = False) Then
			'Need to bring something back to continue.
			Return New FileSourceResult(eFileSourceResult.Success, Nothing)
		End If


		' Success when the source delivers its file, otherwise Ignore, never an error; no data
		' travels in either result.
		If (aSource.RetrieveFile() = True) Then
			Return New FileSourceResult(eFileSourceResult.Success, Nothing)
		Else
			Return New FileSourceResult(eFileSourceResult.Ignore, Nothing)
		End If
	End Function

	''' <summary>
	''' Create new Reader for file wrapped by the file reader source.
	''' File source file type must be determined and if there is no reader for file type then
	''' Nothing is returned (No Error!).
	''' </summary>
	Public Overrides Function CreateReader(aoSource As FileSource) As LORDATIX.FileSourceReader
		If (aoSource Is Nothing) Then Throw New ArgumentNullException(NameOf(aoSource))

		' Only the first path is examined; a source with no paths gets no reader.
		If (aoSource.Paths.Count = 0) Then
			Return Nothing
		End If

		Dim oReader As DataFileReaderBase = Nothing

		Try
			'Which by type?
       Select Case Path.GetExtension(aoSource.Paths(0)).ToUpperInvariant()
         Case ".CGT"
           oReader = New LeicaReader(LookupTables, MappingPath)
         Case ".PLN"
           oReader = New PlnReader(LookupTables, MappingPath)
         Case ".VEXP"
           '.vexp is Hamm Export Format
           oReader = New HammReader(LookupTables, MappingPath)
         Case ".PAVEPROJ"
           oReader = New TelvorixIRReader(LookupTables, MappingPath)
         Case ".LOG"
           ' The first line decides: both recognised headers give the same reader, while an empty
           ' file or any other first line leaves the reader as Nothing.
           Using sr As StreamReader = New StreamReader(aoSource.OpenStream())
             Dim sLine As String = sr.ReadLine()
             If String.IsNullOrEmpty(sLine) = True Then
               oReader = Nothing
             ElseIf sLine.StartsWith("[BINLOGFILE]", StringComparison.Ordinal) = True Then
               'Raw data (this should be the .log.bin file)
               oReader = New TelvorixIRReader(LookupTables, MappingPath)
             ElseIf sLine.StartsWith("[HEADER]", StringComparison.Ordinal) = True Then
               'Converted raw data
               oReader = New TelvorixIRReader(LookupTables, MappingPath)
             End If
           End Using
         Case ".CSVA", ".CSVR"
           oReader = New BomagReader(LookupTables, MappingPath)
         Case ".TDS"
           oReader = New TaggedDataReader(LookupTables, MappingPath)
         Case ".TXT"
           oReader = New DynapacReader(LookupTables, MappingPath)
         Case ".CSV"
           ' The first line is checked against the prefixes in this order and the first match
           ' wins, so a line "Machine Id;LastEDV" takes the Server.xml branch, not the "LastEDV"
           ' one; anything unmatched falls to the final reader.
           Using Reader As StreamReader = New StreamReader(aoSource.OpenStream(), Encoding.UTF8)
             Dim sLine As String = Reader.ReadLine()
             If String.IsNullOrEmpty(sLine) = True Then
               oReader = Nothing
             ElseIf sLine.StartsWith("HeaderSize;", StringComparison.OrdinalIgnoreCase) = True Then
               oReader = New TelvorixICReader(LookupTables, MappingPath)
             ElseIf sLine.StartsWith("Machine Id", StringComparison.OrdinalIgnoreCase) = True Then

               Dim oServer As TopconServer = Nothing
               ' Server.xml is looked up through the source; when it is missing the stream is
               ' Nothing and no server is parsed here.
               Using oStream As Stream = aoSource.OpenStream("Server.xml")
                 If (oStream IsNot Nothing) Then
                   Dim oXmlDoc As XPathDocument
                   Using oXml As XmlReader = XmlReader.Create(oStream)
                     oXmlDoc = New XPathDocument(oXml)
                   End Using

                   Dim oIterator As XPathNavigator = oXmlDoc.CreateNavigator()
                   ' Moves from the document root to its first child node, where Read starts.
                   oIterator.MoveToFirstChild()

                   oServer = New TopconServer()
                   oServer.Read(oIterator)
                 End If
               End Using
               ' Falls back to the first server of the same type in Servers; the reader may still
               ' get Nothing if neither exists.
               If (oServer Is Nothing) AndAlso (Servers IsNot Nothing) Then
                 oServer = Servers.OfType(Of TopconServer).FirstOrDefault()
               End If
               oReader = New TopconReader(LookupTables, MappingPath, oServer)
             ElseIf sLine.Contains("LastEDV") = True Then
               oReader = New VolvoReader(LookupTables, MappingPath)
             ElseIf (sLine.IndexOf("Installation temperature", StringComparison.OrdinalIgnoreCase) <> -1) Then
               oReader = New VogeleReader(LookupTables, MappingPath)
             Else
               oReader = New TrimbleReader(LookupTables, MappingPath)
             End If

           End Using
       End Select

		Catch ex As IOException
		Catch ex As Exception
			' Non-IO exceptions are logged; in both catch cases the method goes on and returns
			' oReader as set so far, usually Nothing.
			ReaderUtils.LogException(Of FileSourceManagerDataFile)(ex)
		End Try
		Return oReader
	End Function

	Public Overrides Sub DetermineFileTypes()
		For Each oSource As LORDATIX.FileSource In FileSources
			' Readers that are not DataFileReaderBase, and sources with no reader, are skipped;
			' each reader is used only for this one call.
			Dim oReader As DataFileReaderBase = TryCast(CreateReader(oSource), DataFileReaderBase)
			If (oReader IsNot Nothing) Then
				oReader.DetermineFileType(Me, oSource)
			End If
		Next
	End Sub

	Public Overrides Function GetServer(aoSource As FileSource) As ServerBase
		If (aoSource Is Nothing) Then
			Throw New ArgumentNullException(NameOf(aoSource))
		End If

		' Only CSV sources whose first line starts with "Machine Id" and that carry a Server.xml
		' yield a server; every other case returns Nothing without consulting Servers.
		Select Case Path.GetExtension(aoSource.Paths(0)).ToUpperInvariant()
			Case ".CSV"
				Using Reader As StreamReader = New StreamReader(aoSource.OpenStream(), System.Text.Encoding.UTF8)
					Dim sLine As String = Reader.ReadLine()
					If (sLine IsNot Nothing) AndAlso (sLine.StartsWith("Machine Id", StringComparison.OrdinalIgnoreCase) = True) Then
						Using oStream As Stream = aoSource.OpenStream("Server.xml")
							If (oStream IsNot Nothing) Then
								Dim oXmlDoc As XPathDocument
								Using oXml As XmlReader = XmlReader.Create(oStream)
									oXmlDoc = New XPathDocument(oXml)
								End Using

								Dim oIterator As XPathNavigator = oXmlDoc.CreateNavigator()
								oIterator.MoveToFirstChild()

								Dim oServer As New TopconServer()
								oServer.Read(oIterator)
								Return oServer
							End If
						End Using
					End If
				End Using
		End Select

		Return Nothing

	End Function

	''' <summary>
	''' Extraction folder handed to the gzip and zip sources; uncompressed sources never receive it.
	''' </summary>
	Private ReadOnly Property TempPath As String
		Get
			Return _TempPath
		End Get
	End Property

	''' <summary>
	''' May be Nothing, which CreateReader checks before its fallback lookup.
	''' </summary>
	Private ReadOnly Property Servers As ServerCollection
		Get
			Return _Servers
		End Get
	End Property

#End Region

#Region "Privates"

	''' <summary>
	''' Both constructors overwrite this default with the value they are given.
	''' </summary>
	Private _TempPath As String = String.Empty
	Private _Servers As ServerCollection

	Private Const csNorriliaImportPassword As String = "<VETAIMPORT_ARCHIVE_PASSWORD>"

#End Region

End Class
