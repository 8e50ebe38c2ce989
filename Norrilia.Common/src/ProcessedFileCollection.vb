' Holds the processed DataFile items, keyed by each item's Key, along with a set of processor and
' importer version numbers and a list of file names used to detect duplicates. InsertItem and
' RemoveItem keep the file-name list in step with the items, and RemoveItem disposes each item it
' removes. ClearItems removes items one at a time through RemoveItem. The shadowing Clear also
' deletes every file in the storage folder. Read and Write persist the versions and the file names
' as XML under "ProcessedFiles".
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports LORDATIX.Collections
Imports LORDATIX.Properties
Imports Norrilia.Readers
Imports LORDATIX

''' <summary>
''' Contains list of processed Data Files for a Compaction and Proof item.
''' </summary>
Public NotInheritable Class ProcessedFileCollection
  Inherits ObservableKeyedCollection(Of String, DataFile)

#Region "Members"

  ''' <summary>
  ''' These values are the property IDs used in the collection and in saved XML; IDs 2 and 5 are not
  ''' used.
  ''' </summary>
  Private Enum eProperty
    RDImporterVersion = 1

    APImporterVersion = 3

    RDProcessorVersion = 4
    APProcessorVersion = 6
    FCProcessorVersion = 7

    FCImporterVersion = 8
    APCreatorVersion = 9
    FCCreatorVersion = 10

    PostProcessorVersion = 11

    RDProcessorVersionIC = 12
  End Enum

  Private ReadOnly Properties As PropertyCollection

#End Region

#Region "Properties"
  ''' <summary>
  ''' The storage folder is set once by the constructor and is emptied by Clear.
  ''' </summary>
  Private ReadOnly Property StoragePath As String = String.Empty

  Friend ReadOnly Property APImporterVersion() As TGInt32
    Get
      Return Properties.ItemAsInt32(eProperty.APImporterVersion)
    End Get
  End Property

  Friend ReadOnly Property RDImporterVersion() As TGInt32
    Get
      Return Properties.ItemAsInt32(eProperty.RDImporterVersion)
    End Get
  End Property

  Friend ReadOnly Property APProcessorVersion() As TGInt32
    Get
      Return Properties.ItemAsInt32(eProperty.APProcessorVersion)
    End Get
  End Property

  Friend ReadOnly Property RDProcessorVersion() As TGInt32
    Get
      Return Properties.ItemAsInt32(eProperty.RDProcessorVersion)
    End Get
  End Property

  Friend ReadOnly Property RDProcessorVersionIC() As TGInt32
    Get
      Return Properties.ItemAsInt32(eProperty.RDProcessorVersionIC)
    End Get
  End Property

  Friend ReadOnly Property APCreatorVersion() As TGInt32
    Get
      Return Properties.ItemAsInt32(eProperty.APCreatorVersion)
    End Get
  End Property

  Friend ReadOnly Property PostProcessorVersion() As TGInt32
    Get
      Return Properties.ItemAsInt32(eProperty.PostProcessorVersion)
    End Get
  End Property

  ''' <summary>
  ''' Keep the filenames here.  This is used to check for duplicate files
  ''' </summary>
  Friend ReadOnly Property Filenames As List(Of String)

#End Region

  Friend Sub New(ByVal asStoragePath As String)
    Properties = New PropertyCollection
    Properties.Add(eProperty.APImporterVersion, "APImporterVersion", eDataType.Int32)
    Properties.Add(eProperty.RDImporterVersion, "RDImporterVersion", eDataType.Int32)
    Properties.Add(eProperty.FCImporterVersion, "FCImporterVersion", eDataType.Int32)


    Properties.Add(eProperty.RDProcessorVersion, "RDProcessorVersion", eDataType.Int32)
    Properties.Add(eProperty.APProcessorVersion, "APProcessorVersion", eDataType.Int32)
    Properties.Add(eProperty.FCProcessorVersion, "FCProcessorVersion", eDataType.Int32)

    Properties.Add(eProperty.APCreatorVersion, "APCreatorVersion", eDataType.Int32)
    Properties.Add(eProperty.FCCreatorVersion, "FCCreatorVersion", eDataType.Int32)
    Properties.Add(eProperty.PostProcessorVersion, "PostProcessorVersion", eDataType.Int32)

    Properties.Add(eProperty.RDProcessorVersionIC, "RDProcessorVersionIC", eDataType.Int32)

    _Filenames = New List(Of String)
    _StoragePath = asStoragePath
  End Sub

  Protected Overrides Function GetKeyForItem(ByVal item As DataFile) As String
    If item Is Nothing Then Throw New ArgumentNullException("item")
    Return item.Key
  End Function

  Public Shadows Function Contains(ByVal aiCoverage As eCoverageType) As Boolean
    ' Returns True if at least one item has the given coverage type.
    Return Me.Any(Function(ByVal loItem As DataFile) loItem.CoverageType.GetValue = aiCoverage)
  End Function

  Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As DataFile)

    ' The base insert runs first, so if it throws, the file name is not recorded.
    MyBase.InsertItem(index, item)

    Dim lsFilename As String = Path.GetFileName(item.FilePath)
    ' Only the file name, without its folder, is recorded, and each name appears once.
    If Filenames.Contains(lsFilename) = False Then
      Filenames.Add(lsFilename)
    End If
  End Sub

  Protected Overrides Sub RemoveItem(ByVal index As Integer)
    Dim loItem As DataFile = Me(index)
    Filenames.Remove(Path.GetFileName(loItem.FilePath))

    ' The collection disposes the item as it removes it, so callers must not use a removed
    ' DataFile afterwards.
    loItem.Dispose()
    MyBase.RemoveItem(index)
  End Sub

  Public Shadows Sub Clear()
    MyBase.Clear()
    ' Files are deleted only if the folder exists. Errors while listing or deleting are caught and
    ' ignored, so some files may remain.
    If Directory.Exists(StoragePath) Then
      Try
        Dim lasFiles() As String = Directory.GetFiles(StoragePath)

        For Each lsFile In lasFiles
          Utility.DeleteFile(lsFile)
        Next

      Catch
      End Try
    End If
  End Sub

  Protected Overrides Sub ClearItems()
    ' Removing from the end keeps the remaining indexes valid and sends each item through
    ' RemoveItem, so each one is disposed and its name dropped.
    For ii As Integer = Me.Count - 1 To 0 Step -1
      RemoveItem(ii)
    Next
    ' This also clears names that were read from XML and have no matching item.
    Filenames.Clear()
    MyBase.ClearItems()
  End Sub

  Friend Function Read(ByVal aoNavigator As XPathNavigator) As Boolean
    PropertiesXmlReader.LoadData(Properties, aoNavigator)

    ' Address version 9 a bad assignment
    If RDProcessorVersionIC.GetValue = 0 Then
      ' When the IC version is 0, it takes the value of RDProcessorVersion. For example, a saved
      ' RDProcessorVersion of 5 with no IC value gives 5 for both.
      RDProcessorVersionIC.SetValue(RDProcessorVersion.GetValue)
    End If

    Dim loNavigator As XPathNavigator = aoNavigator.SelectSingleNode("Filenames")
    ' The Filenames section is optional, and its names are added to those already present.
    If loNavigator Is Nothing = False Then
      For Each loChildNavigator As XPathNavigator In loNavigator.SelectChildren(XPathNodeType.Element)
        Filenames.Add(loChildNavigator.Value)
      Next
    End If

    ' The return value is True on every path.
    Return True
  End Function

  Friend Sub Write(ByVal aoWriter As XmlWriter)
    aoWriter.WriteStartElement("ProcessedFiles")
    ' The Filenames section is written after the properties, inside the same ProcessedFiles
    ' element.
    aoWriter.WriteAttributeString("Version", "2")

    'Write all properties
    PropertiesXmlWriter.Write(Properties, aoWriter)


    aoWriter.WriteStartElement("Filenames")

    For Each lsFilename As String In Filenames
      aoWriter.WriteElementString("Item", lsFilename)
    Next
    aoWriter.WriteEndElement()

    aoWriter.WriteEndElement()
  End Sub

End Class
