Imports System.Threading
Imports LORDATIX
Imports LORDATIX.Collections
Imports System.Drawing
Imports LORDATIX.Geometry

''' <summary>
''' Provides an alignment reader class reading alignments from pln files.
''' </summary>
Public NotInheritable Class PlnAlignmentReader
    Inherits AlignmentReaderBase

  Private Enum eHeaderSection
    None = 0
    ConstructionArea = 1
    EquipmentInfo = 2
    CoordinateSystemInfo = 3
    Unit = 4
    ConstructionInfo = 5
    ZAHYOUINFO = 6
    CurrentData = 7
  End Enum

#Region " Constants "

  ''' <summary>
  ''' Defines the output formatted version of this exporter.
  ''' </summary>
  ''' <remarks>
  ''' 1 Initial alignment import.
  ''' </remarks>
  Private Const ciVersion As Integer = 1

#End Region
#Region " Constructor "

  ''' <summary>
  ''' Creates a new object of this type.
  ''' </summary>
  Public Sub New()
    MyBase.New()
  End Sub

#End Region
#Region " Public Methods "

  ''' <summary>
  ''' Imports the data from the specified <paramref name="aFileSource"/> using its file source manager
  ''' <paramref name="aFileSourceManager"/>.
  ''' </summary>
  ''' <param name="aFileSource">Represents the file with the alignment data to be imported..</param>
  ''' <param name="aoResult">Contains completion and progress information.</param>
  ''' <param name="aoCancelToken">Enables the cancellation of the import.</param>
  Public Overrides Sub ImportData(aFileSourceManager As FileSourceManager, aFileSource As FileSource,
                                  aoParameters As AlignmentImportParameters, aoResult As AlignmentImportResult,
                                  aoCancelToken As CancellationToken)
    Dim loStream As IO.StreamReader = Nothing

    If aFileSourceManager Is Nothing Then Throw New ArgumentNullException(NameOf(aFileSourceManager))
    If aFileSource Is Nothing Then Throw New ArgumentNullException(NameOf(aFileSource))
    If aoParameters Is Nothing Then Throw New ArgumentNullException(NameOf(aoParameters))
    If aoResult Is Nothing Then Throw New ArgumentNullException(NameOf(aoResult))

    ' A retrieval failure is reported as ReadError before any stream is opened.
    If aFileSourceManager.RetrieveData(aFileSource, False, aoCancelToken).Result <> eFileSourceResult.Succeeded Then
      aoResult.Result = Readers.eFileImportResult.ReadError
      Exit Sub
    End If

    Try
      loStream = New IO.StreamReader(aFileSource.OpenStream, System.Text.Encoding.UTF8)
      ReadAlignment(loStream, aoParameters, aoResult)

      ' The version is recorded only for a full Read.
      If aoResult.Result = Readers.eFileImportResult.Read Then aoResult.ImporterVersion = ciVersion
    Catch loEx As Exception
      ' General Exception handling - no better handling possible
      aoResult.Result = Readers.eFileImportResult.ReadError
      aoResult.Exception = loEx
    Finally
      If loStream IsNot Nothing Then
        loStream.Dispose()
      End If
    End Try
  End Sub

  ''' <summary>
  ''' A .pln file gives its construction area as bare coordinates, naming neither their coordinate
  ''' system nor their unit: both are left to the user, who must choose the unit.
  ''' </summary>
  Public Overrides Function ParseHeaders(aFileSourceManager As FileSourceManager, aFileSource As FileSource) As AlignmentImportParameters
    Return New AlignmentImportParameters With {.DistanceUnitRequired = True}
  End Function

#End Region
#Region " Private Methods "

Private Shared Sub ReadAlignment(ByVal aoReader As IO.StreamReader, ByVal aoParameters As AlignmentImportParameters,
                                 ByVal aoResult As AlignmentImportResult)
  Dim lsLine As String
  Dim loStringSplitter As StringSplitter
  Dim asSplitResults() As String
    Dim loEastings As New FixedList(Of Double)
    Dim loNorthings As New FixedList(Of Double)
    ' The splitter buffer holds 20 fields, but only the first two are read.
    asSplitResults = New String(19) {}
    loStringSplitter = New StringSplitter(asSplitResults, ","c)
    Dim loCurrentSection As eHeaderSection
      Dim loFormat As Globalization.NumberFormatInfo = Globalization.NumberFormatInfo.InvariantInfo
      Dim loNewAlignmentFile As AlignmentFile
      Dim loLine As Line
      Dim loAlignment As Alignment
      Do
          lsLine = aoReader.ReadLine()
          ' Section markers are matched case-insensitively. Other bracketed headers do not
          ' change the current section, so a later Range= line is still read as construction
          ' area. An empty stream makes ReadLine return Nothing, which ImportData reports as
          ' ReadError.
          If lsLine.StartsWith("[Construction Area]", StringComparison.OrdinalIgnoreCase) Then
              loCurrentSection = eHeaderSection.ConstructionArea
          ElseIf loCurrentSection = eHeaderSection.ConstructionArea AndAlso _
             lsLine.StartsWith("Range=", StringComparison.OrdinalIgnoreCase) Then
              ' After "Range=" come space-separated "easting,northing" pairs, easting first,
              ' unlike LandXML. For example, "Range=10.5,20.0 11.0,21.0" gives two vertices. A
              ' malformed number throws and becomes ReadError.
              Dim loValues() As String = lsLine.Substring(6).Split(CChar(" "))
              loEastings.Resize(loValues.Length)
              loNorthings.Resize(loValues.Length)
              For i = 0 To loValues.Length - 1
                  loStringSplitter.Split(loValues(i))
                  loEastings.Add(Double.Parse(asSplitResults(0), loFormat))
                  loNorthings.Add(Double.Parse(asSplitResults(1), loFormat))
              Next

          ElseIf lsLine.StartsWith("[Current Data]", StringComparison.OrdinalIgnoreCase) Then
              ' Reading stops at [Current Data]. Later sections are never parsed.
              Exit Do
          End If
      Loop Until (aoReader.EndOfStream)

      ' With no vertices, or with unequal counts, no alignment is produced and the result status
      ' is left unchanged.
      If loEastings.Count > 0 AndAlso loEastings.Count = loNorthings.Count Then
          loLine = New Line
          loLine.BeginUpdate()

          If ProcessCoordinates(loEastings, loNorthings, loLine.ActualEastings,
                                loLine.ActualNorthings, aoParameters) Then
              loLine.EndUpdate()

              loNewAlignmentFile = New AlignmentFile
              loAlignment = New Alignment()

              ' The single line and its alignment get fixed names. The PLN file supplies no
              ' names.
              loLine.Name.SetValue("Line 1")
              loAlignment.GeometryCollection.Add(loLine.Key, loLine)
              loAlignment.Name.SetValue("Imported Area")

              loAlignment.LineColor.SetValue(Color.DeepPink)
              loAlignment.LineWidth.SetValue(2.0F)

              loNewAlignmentFile.Alignments.Add(loAlignment)
              loNewAlignmentFile.Name.SetValue("Alignment")
              loNewAlignmentFile.SpatialReference = aoParameters.SpatialReference

              aoResult.Alignment = loNewAlignmentFile
              aoResult.Result = Readers.eFileImportResult.Read
          Else
              loLine.EndUpdate()
              ' Rejected coordinates give Converted without an alignment, so ImportData does not
              ' set the importer version.
              aoResult.Result = Readers.eFileImportResult.Converted
          End If
      End If
  End Sub

#End Region

End Class
