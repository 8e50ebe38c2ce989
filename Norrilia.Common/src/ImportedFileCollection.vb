' Records, for each imported source file, its name, size, times, import counts and acquisition
' details, and keeps these records in a string-keyed collection. An ImportedFile is created from a
' FileSource when an import starts. UpdateResults then stores the outcome, and Write and Read
' persist the record as an "ImportedFile" element with a lowercase key attribute. The collection
' reads and writes these elements under "ImportedFiles" and resets counters by coverage type.
' CreateSettings turns the .vetaimport files in a folder into FileSourceSettings by finding each
' file's record, whose key is the file name without its extension.
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.Extensions
Imports LORDATIX.Properties
Imports Norrilia.Languages
Imports Norrilia.Readers

Public NotInheritable Class ImportedFile
  Implements IKey(Of String)

  ''' <summary>
  ''' These values are the property IDs in the collection, starting at 1, and are the IDs stored
  ''' when the properties are written.
  ''' </summary>
  Private Enum eProperty
    TimeImported = 1
    TimeLastModified
    Size
    Name
    Headers
    NumDataFound
    NumDataImported
    NumDataDuplicates
    CoverageType
    SensorCount
    SampleWidth
    IsDirectDownload
    MachineCategory
    ProcessedFileKey
  End Enum


#Region "Properties"
  Private msKey As String
  Public Property [Key]() As String Implements IKey(Of String).Key
    Get
      Return msKey
    End Get
    Private Set(ByVal Value As String)
      msKey = Value
    End Set
  End Property

  Private ReadOnly Property Properties() As PropertyCollection
    Get
      Return _Properties
    End Get
  End Property
  Private _Properties As New PropertyCollection

  Public ReadOnly Property TimeImported() As TGDateTime
    Get
      Return Properties.ItemAsDateTime(eProperty.TimeImported)
    End Get
  End Property

  Public ReadOnly Property TimeLastModified() As TGDateTime
    Get
      Return Properties.ItemAsDateTime(eProperty.TimeLastModified)
    End Get
  End Property

  Public ReadOnly Property Size() As TGInt32
    Get
      Return Properties.ItemAsInt32(eProperty.Size)
    End Get
  End Property

  Public ReadOnly Property Headers() As TGString
    Get
      Return Properties.ItemAsString(eProperty.Headers)
    End Get
  End Property

  Public ReadOnly Property ProcessedFileKey As TGString
    Get
      Return Properties.ItemAsString(eProperty.ProcessedFileKey)
    End Get
  End Property

  Public ReadOnly Property Name() As TGString
    Get
      Return Properties.ItemAsString(eProperty.Name)
    End Get
  End Property

  Public ReadOnly Property NumDataFound() As TGInt32
    Get
      Return Properties.ItemAsInt32(eProperty.NumDataFound)
    End Get
  End Property

  Public ReadOnly Property NumDataImported() As TGInt32
    Get
      Return Properties.ItemAsInt32(eProperty.NumDataImported)
    End Get
  End Property

  Public ReadOnly Property NumDataDuplicates() As TGInt32
    Get
      Return Properties.ItemAsInt32(eProperty.NumDataDuplicates)
    End Get
  End Property

  Public ReadOnly Property NumInvalidCoordinates() As Integer
    Get
      ' Rows found but not imported are counted as invalid coordinates. Example: 100 found, 90
      ' imported gives 10.
      Return NumDataFound.GetValue - NumDataImported.GetValue
    End Get
  End Property

  Public ReadOnly Property NumAdded() As Integer
    Get
      ' This works out to imported minus duplicates. Example: 100 found, 90 imported, 5 duplicates
      ' gives 100 - 10 - 5 = 85.
      Return NumDataFound.GetValue - NumInvalidCoordinates - NumDataDuplicates.GetValue
    End Get
  End Property

  Public ReadOnly Property CoverageType() As CoverageType
    Get
      Return DirectCast(Properties(eProperty.CoverageType), CoverageType)
    End Get
  End Property

  ''' <summary>
  ''' The number of recorded sensors during data acquisition.
  ''' </summary>
  Public ReadOnly Property SensorCount() As TGInt32
    Get
      Return Properties.ItemAsInt32(eProperty.SensorCount)
    End Get
  End Property

  ''' <summary>
  ''' The width of the data in meters.
  ''' </summary>
  Public ReadOnly Property SampleWidth() As TGSingle
    Get
      Return Properties.ItemAsSingle(eProperty.SampleWidth)
    End Get
  End Property

  Public ReadOnly Property IsDirectDownload() As TGBoolean
    Get
      Return Properties.ItemAsBoolean(eProperty.IsDirectDownload)
    End Get
  End Property

  Public ReadOnly Property MachineCategory() As MachineCategory
    Get
      Return Properties.ItemAs(Of MachineCategory)(eProperty.MachineCategory)
    End Get
  End Property

#End Region

  ''' <summary>
  ''' The parameterless constructor only registers the properties; Read and the keyed constructor
  ''' both start from it.
  ''' </summary>
  Friend Sub New()
    Properties.Add(eProperty.ProcessedFileKey, "ProcessedFileKey", eDataType.String)
    Properties.Add(eProperty.Headers, "Headers", eDataType.String)
    Properties.Add(eProperty.Name, "Name", eDataType.String)
    Properties.Add(eProperty.Size, "Size", eDataType.Int32)
    Properties.Add(eProperty.TimeImported, "TimeImported", eDataType.DateTime)
    Properties.Add(eProperty.TimeLastModified, "TimeLastModified", eDataType.DateTime)
    Properties.Add(eProperty.NumDataFound, "NumDataFound", eDataType.Int32)
    Properties.Add(eProperty.NumDataImported, "NumDataImported", eDataType.Int32)
    Properties.Add(eProperty.NumDataDuplicates, "NumDataDuplicates", eDataType.Int32)
    Properties.Add(eProperty.SensorCount, "SensorCount", eDataType.Int32)
    Properties.Add(eProperty.SampleWidth, "SampleWidth", eDataType.Single)
    Properties.Add(eProperty.IsDirectDownload, "IsDirectDownload", eDataType.Boolean)

    Properties.Add(New Norrilia.Readers.CoverageType(eProperty.CoverageType, "CoverageType"))
    Properties.Add(New Norrilia.Readers.MachineCategory(eProperty.MachineCategory, "MachineCategory"))

    Me.SampleWidth.NumericInfo.InitializeUnits(eUnit.m, eUnit.cm, eUnit.cm)

  End Sub

  Friend Sub New(ByVal aFileSource As FileSource, ByVal aKey As String, ByVal aCategory As eMachineCategory)
    Me.New()
    Me.Key = aKey
    Name.SetValue(aFileSource.FriendlyName)
    MachineCategory.SetValue(aCategory)
    CoverageType.SetValue(aFileSource.MinorTypeID)
    IsDirectDownload.SetValue(aFileSource.IsDirect)

    Try
      ' Lengths too large for Int32 are stored as Integer.MaxValue rather than failing.
      Size.SetValue(Convert.ToInt32(aFileSource.UncompressedLength))
    Catch ex As OverflowException
      Size.SetValue(Integer.MaxValue)
    End Try
    ' The import time is stamped when the record is created.
    TimeImported.SetValue(Date.Now)
  End Sub

  Friend Sub UpdateResults(ByVal aResult As FileImportResult, ByVal aProcessedFileKey As String)
    NumDataDuplicates.SetValue(aResult.NumDuplicates)
    NumDataFound.SetValue(aResult.NumDataFound)
    NumDataImported.SetValue(aResult.NumImported)

    ' An empty processed-file key leaves any earlier key in place.
    If aProcessedFileKey.IsNotEmpty Then
      ProcessedFileKey.SetValue(aProcessedFileKey)
    End If
    ' For direct downloads the import time is stamped again on each update.
    If IsDirectDownload.GetValue Then
      TimeImported.SetValue(Date.Now)
    End If

    ' Headers, sensor count and sample width are updated only when the result carries a file.
    ' Otherwise their earlier values are kept.
    If aResult.File IsNot Nothing Then
      Headers.SetValue(aResult.File.OriginalHeaders.GetValue)

      SensorCount.SetValue(aResult.File.MaxSensorCount.GetValue)
      ' The width is stored together with the source's unit ID, so its unit is carried over as
      ' well as its number.
      SampleWidth.SetValue(aResult.File.SampleWidth.GetValue, aResult.File.SampleWidth.NumericInfo.Unit.ID)
    End If
  End Sub

  Public Sub Read(ByVal aoNavigator As XPathNavigator)
    If aoNavigator Is Nothing Then Throw New ArgumentNullException("aoNavigator")
    ' The lowercase "key" attribute must match the one written by Write.
    Me.Key = aoNavigator.SelectSingleNode("@key").Value
    PropertiesXmlReader.LoadData(Me.Properties, aoNavigator)

  End Sub

  Friend Sub Write(ByVal aoWriter As XmlWriter)
    aoWriter.WriteStartElement("ImportedFile")
    aoWriter.WriteAttributeString("key", [Key])
    PropertiesXmlWriter.Write(Properties, aoWriter)
    aoWriter.WriteEndElement()
  End Sub

  ''' <summary>
  ''' Only the three counters are reset, which also brings NumInvalidCoordinates and NumAdded to 0.
  ''' </summary>
  Friend Sub ClearStats()
    NumDataFound.SetValue(0)
    NumDataImported.SetValue(0)
    NumDataDuplicates.SetValue(0)
  End Sub

End Class

''' <summary>
''' Keyed collection of ImportedFile records that adds XML persistence, statistic reset by coverage
''' type and import-settings creation.
''' </summary>
Public NotInheritable Class ImportedFileCollection
  Inherits ObservableKeyedCollection(Of String, ImportedFile)

  Public Sub Read(ByVal aoNavigator As XPathNavigator)
    If aoNavigator Is Nothing Then Throw New ArgumentNullException("aoNavigator")

    Dim loItem As ImportedFile
    ' Each child element is read into a new record, whatever the element's name.
    For Each loChild As XPathNavigator In aoNavigator.SelectChildren(XPathNodeType.Element)
      loItem = New ImportedFile
      loItem.Read(loChild)
      MyBase.Add(loItem)
    Next
  End Sub

  Friend Sub Write(ByVal aoWriter As XmlWriter)
    aoWriter.WriteStartElement("ImportedFiles")

    ' A Version attribute is written, but Read does not check it.
    aoWriter.WriteAttributeString("Version", "1")
    For Each loItem As ImportedFile In Me
      loItem.Write(aoWriter)
    Next
    aoWriter.WriteEndElement()
  End Sub

  Friend Sub ClearStats(ByVal aiType As eCoverageType)
    ' Counters are cleared only for records whose coverage type equals aiType; other records keep
    ' their statistics.
    For Each loItem As ImportedFile In From aoItem As ImportedFile In Me Where aoItem.CoverageType.GetValue = aiType
      loItem.ClearStats()
    Next
  End Sub

  Friend Function CreateSettings(ByVal asDirectory As String) As List(Of FileSourceSettings)
    Dim lasFiles() As String = Directory.GetFiles(asDirectory, "*.vetaimport")
    Dim lsSettings As New List(Of FileSourceSettings)(lasFiles.Length)
    Dim loFile As ImportedFile
    For Each lsFile As String In lasFiles
      ' The file name without its extension is used as the lookup key, so each .vetaimport file
      ' must be named after the key of an ImportedFile.
      loFile = Me(Path.GetFileNameWithoutExtension(lsFile))

      Dim loSetting As New FileSourceSettings
      loSetting.FriendlyFileName = loFile.Name.GetValue
      loSetting.FullPath = lsFile
      loSetting.ID = loFile.Key
      loSetting.IsDirect = loFile.IsDirectDownload.GetValue

      lsSettings.Add(loSetting)
    Next

    Return lsSettings
  End Function

End Class
