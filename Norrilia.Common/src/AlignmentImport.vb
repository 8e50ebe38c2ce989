Imports System.IO
Imports System.Threading
Imports System.Xml
Imports System.Xml.XPath
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.GeoFramework
Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports Norrilia.Readers

''' <summary>
''' Settings an alignment reader needs to place coordinates: the file's coordinate system and its
''' distance unit. ParseHeaders fills what the file tells; the user completes the rest.
''' </summary>
Public NotInheritable Class AlignmentImportParameters
  Public Property SpatialReference As SpatialReferenceSystem
  Public Property DistanceUnit As eUnit = eUnit.UNKNOWN
  ''' <summary>True when the file gives coordinates without saying in which unit.</summary>
  Public Property DistanceUnitRequired As Boolean
End Class

''' <summary>
''' Outcome of importing one alignment file. Readers set Read when the file was read; the import
''' through a reader's index overload turns Read into Success.
''' </summary>
Public NotInheritable Class AlignmentImportResult
  Public Property Result As eFileImportResult = eFileImportResult.None
  Public Property Alignment As AlignmentFile
  Public Property Filename As String = String.Empty
  Public Property ImporterVersion As Integer
  Public Property Exception As Exception

  Public Function ResultToString() As String
    Dim lsText = String.Format(Globalization.CultureInfo.CurrentCulture, "{0}: {1}", Path.GetFileName(Filename), Result)
    If Exception IsNot Nothing Then lsText &= " (" & Exception.Message & ")"
    Return lsText
  End Function
End Class

''' <summary>
''' Base of the alignment readers (LandXML, .pln), created by FileSourceManagerAlignment.
''' </summary>
Public MustInherit Class AlignmentReaderBase
  Inherits FileSourceReader

  ''' <summary>The reader's format version, stored with each imported alignment.</summary>
  Public Property Version As Integer

  Public MustOverride Sub ImportData(aFileSourceManager As FileSourceManager, aFileSource As FileSource,
                                     aoParameters As AlignmentImportParameters, aoResult As AlignmentImportResult,
                                     aoCancelToken As CancellationToken)

  Public MustOverride Function ParseHeaders(aFileSourceManager As FileSourceManager, aFileSource As FileSource) As AlignmentImportParameters

  Public Function ParseHeaders(aFileSourceManager As FileSourceManager, aiIndex As Integer) As AlignmentImportParameters
    If aFileSourceManager Is Nothing Then Throw New ArgumentNullException(NameOf(aFileSourceManager))
    Return ParseHeaders(aFileSourceManager, aFileSourceManager.FileSources(aiIndex))
  End Function

  Public Sub ImportData(aFileSourceManager As FileSourceManager, aiIndex As Integer,
                        aoParameters As AlignmentImportParameters, aoResult As AlignmentImportResult,
                        aoCancelToken As CancellationToken)
    If aFileSourceManager Is Nothing Then Throw New ArgumentNullException(NameOf(aFileSourceManager))
    If aoResult Is Nothing Then Throw New ArgumentNullException(NameOf(aoResult))
    Dim loSource = aFileSourceManager.FileSources(aiIndex)
    aoResult.Filename = loSource.FullPath
    ImportData(aFileSourceManager, loSource, aoParameters, aoResult, aoCancelToken)
    If aoResult.Result = eFileImportResult.Read AndAlso aoResult.Alignment IsNot Nothing Then
      If aoResult.ImporterVersion = 0 Then aoResult.ImporterVersion = Version
      aoResult.Alignment.Filename.SetValue(Path.GetFileName(loSource.FullPath))
      aoResult.Result = eFileImportResult.Success
    End If
  End Sub

  ''' <summary>
  ''' Stores the source coordinates as the alignment's coordinates in meters. Geographic input is
  ''' projected into the UTM zone of its points and the parameters take that system. False when
  ''' no point is given or a projected point is not finite.
  ''' </summary>
  Protected Shared Function ProcessCoordinates(aoEastings As FixedList(Of Double), aoNorthings As FixedList(Of Double),
                                        aoActualEastings As TGDoubleArray, aoActualNorthings As TGDoubleArray,
                                        aoParameters As AlignmentImportParameters) As Boolean
    If aoParameters Is Nothing Then Throw New ArgumentNullException(NameOf(aoParameters))
    Dim lafX = aoEastings.ToArray(), lafY = aoNorthings.ToArray()
    If lafX.Length = 0 OrElse lafX.Length <> lafY.Length Then Return False
    Dim loSRS = aoParameters.SpatialReference
    If loSRS IsNot Nothing AndAlso loSRS.IsGeographic Then
      Dim loTarget = KnownSpatialReferences.FromUTMZoneID(GeoUtils.UTMZoneFromLongitudes(lafX), GeoUtils.HemisphereFromLatitude(lafY(0)))
      If loTarget Is Nothing Then Return False
      Dim loResult = Projection.ArrayConversion(lafX, lafY, lafX.Length, loSRS, loTarget)
      If loResult Is Nothing OrElse loResult.Result <> eConversionResult.Suceeded Then Return False
      For liIndex = 0 To loResult.Length - 1
        If Double.IsNaN(loResult.X(liIndex)) OrElse Double.IsNaN(loResult.Y(liIndex)) OrElse
           Double.IsInfinity(loResult.X(liIndex)) OrElse Double.IsInfinity(loResult.Y(liIndex)) Then Return False
      Next
      aoActualEastings.SetValues(New ArraySegment(Of Double)(loResult.X, 0, loResult.Length), eUnit.Meter)
      aoActualNorthings.SetValues(New ArraySegment(Of Double)(loResult.Y, 0, loResult.Length), eUnit.Meter)
      aoParameters.SpatialReference = loTarget
    Else
      Dim liUnit = aoParameters.DistanceUnit
      If liUnit = eUnit.UNKNOWN OrElse liUnit = eUnit.Undefined Then liUnit = If(loSRS Is Nothing, eUnit.Meter, loSRS.Unit)
      aoActualEastings.SetValues(New ArraySegment(Of Double)(lafX), liUnit)
      aoActualNorthings.SetValues(New ArraySegment(Of Double)(lafY), liUnit)
    End If
    Return True
  End Function

End Class

''' <summary>
''' File sources for alignment files (plain files); readers are chosen by extension.
''' </summary>
Public NotInheritable Class FileSourceManagerAlignment
  Inherits FileSourceManager

  Public Sub New(aoFiles As IEnumerable(Of String))
    If aoFiles Is Nothing Then Throw New ArgumentNullException(NameOf(aoFiles))
    For Each lsFile In aoFiles
      mFileSources.Add(New FileSourceUncompressed(lsFile, False))
    Next
  End Sub

  Public Overrides Function RetrieveData(aSource As FileSource, aFileRequested As Boolean, aCancelToken As CancellationToken) As FileSourceResult
    Return New FileSourceResult(eFileSourceResult.Success, Nothing)
  End Function

  ''' <summary>Nothing for an extension no alignment reader handles.</summary>
  Public Overrides Function CreateReader(aoSource As FileSource) As FileSourceReader
    If aoSource Is Nothing Then Throw New ArgumentNullException(NameOf(aoSource))
    Select Case Path.GetExtension(aoSource.FullPath).ToUpperInvariant()
      Case ".XML", ".LANDXML"
        Return New LandXmlReader()
      Case ".PLN"
        Return New PlnAlignmentReader()
    End Select
    Return Nothing
  End Function

  Protected Overrides Sub Dispose(disposing As Boolean)
    For Each loSource In FileSources
      loSource.Dispose()
    Next
    MyBase.Dispose(disposing)
  End Sub

End Class

''' <summary>
''' The original of an imported alignment file, kept so that it can be exported again.
''' </summary>
Public NotInheritable Class ImportedAlignmentFile
  Implements IKey(Of String)

  Private Enum eProperty
    Name = 1
    ImporterVersion
    DistanceUnit
  End Enum

  Private ReadOnly Properties As New PropertyCollection

  Friend Sub New()
    Properties.Add(eProperty.Name, "Name", eDataType.String)
    Properties.Add(eProperty.ImporterVersion, "ImporterVersion", eDataType.Int32)
    Properties.Add(eProperty.DistanceUnit, "DistanceUnit", eDataType.Int32)
  End Sub

  Public Sub New(asFilename As String, asKey As String, aoParameters As AlignmentImportParameters)
    Me.New()
    Key = asKey
    Name.SetValue(Path.GetFileName(asFilename))
    If aoParameters IsNot Nothing Then Properties.ItemAsInt32(eProperty.DistanceUnit).SetValue(aoParameters.DistanceUnit)
  End Sub

  Public Property Key As String Implements IKey(Of String).Key

  Public ReadOnly Property Name As TGString
    Get
      Return Properties.ItemAsString(eProperty.Name)
    End Get
  End Property

  Public ReadOnly Property ImporterVersion As TGInt32
    Get
      Return Properties.ItemAsInt32(eProperty.ImporterVersion)
    End Get
  End Property

  Friend Sub Read(aoNavigator As XPathNavigator)
    Key = aoNavigator.SelectSingleNode("@Key").Value
    PropertiesXmlReader.LoadData(Properties, aoNavigator)
  End Sub

  Friend Sub Write(aoWriter As XmlWriter)
    aoWriter.WriteStartElement("ImportedAlignment")
    aoWriter.WriteAttributeString("Key", Key)
    PropertiesXmlWriter.Write(Properties, aoWriter)
    aoWriter.WriteEndElement()
  End Sub

End Class

''' <summary>
''' The alignment files of a project. The originals are stored as "&lt;imported key&gt;.&lt;ext&gt;" in
''' StoragePath.
''' </summary>
Public NotInheritable Class AlignmentFileCollection
  Inherits ObservableKeyedCollection(Of String, AlignmentFile)

  Friend Sub New(asStoragePath As String)
    StoragePath = asStoragePath
  End Sub

  Friend ReadOnly Property StoragePath As String

  ''' <summary>Keeps a copy of the source file so that ExportFile can give it back.</summary>
  Public Sub StoreAlignmentFile(aoManager As FileSourceManagerAlignment, aiIndex As Integer)
    If aoManager Is Nothing Then Throw New ArgumentNullException(NameOf(aoManager))
    Dim loSource = aoManager.FileSources(aiIndex)
    Directory.CreateDirectory(StoragePath)
    File.Copy(loSource.FullPath, Path.Combine(StoragePath, loSource.ID & Path.GetExtension(loSource.FullPath)), True)
  End Sub

  ''' <summary>Copies the stored original to asTarget; False when none is stored or the copy fails.</summary>
  Public Function ExportFile(asImportedFileKey As String, asTarget As String) As Boolean
    If Not Directory.Exists(StoragePath) Then Return False
    Dim lsFile = Directory.GetFiles(StoragePath, asImportedFileKey & ".*").FirstOrDefault()
    If lsFile Is Nothing Then Return False
    Try
      File.Copy(lsFile, asTarget, True)
      Return True
    Catch ex As Exception
      Instrumentation.AddException(ex, GetType(AlignmentFileCollection))
      Return False
    End Try
  End Function

  Friend Sub Read(aoNavigator As XPathNavigator)
    For Each loChild As XPathNavigator In aoNavigator.SelectChildren(XPathNodeType.Element)
      ' The key is one of the properties AlignmentFile.Read loads.
      Dim loFile As New AlignmentFile
      loFile.Read(loChild)
      Add(loFile)
    Next
  End Sub

  Friend Sub Write(aoWriter As XmlWriter)
    aoWriter.WriteStartElement("AlignmentFiles")
    aoWriter.WriteAttributeString("Version", "1")
    For Each loFile In Me
      loFile.Write(aoWriter)
    Next
    aoWriter.WriteEndElement()
  End Sub

End Class
