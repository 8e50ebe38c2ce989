Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.IO
Imports System.Threading
Imports System.Xml
Imports System.Xml.XPath
Imports ICSharpCode.SharpZipLib.Zip
Imports LORDATIX
Imports LORDATIX.Properties
Imports Norrilia.Readers

''' <summary>
''' The analyses of a machine project, by key. Changes are reported like an observable collection.
''' </summary>
Public NotInheritable Class MachineAnalysisCollection
  Inherits Dictionary(Of String, MachineAnalysis)
  Implements INotifyCollectionChanged

  Public Event CollectionChanged As NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged

  Public Shadows Sub Add(asKey As String, aoItem As MachineAnalysis)
    MyBase.Add(asKey, aoItem)
    RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, aoItem))
  End Sub

  Public Shadows Function Remove(asKey As String) As Boolean
    Dim loItem As MachineAnalysis = Nothing
    If Not TryGetValue(asKey, loItem) Then Return False
    MyBase.Remove(asKey)
    RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, loItem))
    loItem.Dispose()
    Return True
  End Function

  Public Shadows Sub Clear()
    Dim loItems = Values.ToList()
    MyBase.Clear()
    RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
    For Each loItem In loItems
      loItem.Dispose()
    Next
  End Sub
End Class

''' <summary>
''' The data of one machine in a project: its imported originals (ImportedFilesPath, one
''' "&lt;key&gt;.vetaimport" each), its processed files ("Processed Files" under WorkingPath), filters,
''' legends, analysis settings and results. Derived classes know the machine's file versions.
''' </summary>
Public MustInherit Class MachineProject
  Implements IDisposable

  ''' <summary>Password of the .vetaimport archives; the same value FileSourceManagerDataFile opens them with.</summary>
  Friend Const csImportPassword As String = "<VETAIMPORT_ARCHIVE_PASSWORD>"
  Friend Const csSettingsFile As String = "Machine.xml"
  Friend Const csLibraryFile As String = "FilterLibrary.xml"

  Private mDisposed As Boolean
  Private ReadOnly mViews As New Dictionary(Of eCoverageType, MachineDataView)
  Private ReadOnly mFileMaps As New FileMapManager

#Region " Constructor "

  Protected Sub New(asParentWorkingPath As String, aoSharedLookupTables As LookupTables, aoDefaultLegends As DataLegendCollection,
                    aiCategory As eMachineCategory, asKey As String)
    Key = asKey
    Category = aiCategory
    WorkingPath = Path.Combine(asParentWorkingPath, asKey)
    ImportedFilesPath = Path.Combine(WorkingPath, "Imported Files")
    Directory.CreateDirectory(ProcessedFilesPath)
    Directory.CreateDirectory(ImportedFilesPath)

    LookupTables = New LookupTables(aoSharedLookupTables)
    LookupTables.Add(eLookupTable.File, New DynamicTable(eLookupTable.File), False)
    CurrentUnits = New UnitInformation
    CurrentUnits.Update(Workspace.Options.UseMetric, Workspace.Options.LocationUnit)
    DataLegends = If(aoDefaultLegends, New DataLegendCollection(aiCategory))
    DataLegends.SetUnits(CurrentUnits)
    AddHandler DataLegends.ItemChanged, AddressOf OnDataLegendsItemChanged

    ProcessedFiles = New ProcessedFileCollection(ProcessedFilesPath)
    AddHandler ProcessedFiles.CollectionChanged, AddressOf ProcessedFiles_CollectionChanged
    ImportedFiles = New ImportedFileCollection
    AnalysisSettings = New MachineAnalysisSettings
    ' A machine that is not gridded has one coverage, its raw trace; the setup screen hides that one choice.
    If Not GriddingAllowed Then AnalysisSettings.Coverages.SetValues({CInt(eCoverageType.RawData)})
    FilterLibrary = New FilterLibrary
    FilterReview = New FilterReview
    Analyses = New MachineAnalysisCollection
    AllowedDataSources = New List(Of eDataSource)().AsReadOnly
  End Sub

#End Region

#Region " Properties "

  Public ReadOnly Property Key As String
  Public ReadOnly Property Category As eMachineCategory
  ''' <summary>Folder of this machine inside the project's working folder.</summary>
  Protected Friend ReadOnly Property WorkingPath As String
  Protected Friend ReadOnly Property ImportedFilesPath As String

  Friend ReadOnly Property ProcessedFilesPath As String
    Get
      Return Path.Combine(WorkingPath, "Processed Files")
    End Get
  End Property

  Public Property AllowedDataSources As ReadOnlyCollection(Of eDataSource)
  Public ReadOnly Property AnalysisSettings As MachineAnalysisSettings
  Public ReadOnly Property Analyses As MachineAnalysisCollection
  Public ReadOnly Property CurrentUnits As UnitInformation
  Public ReadOnly Property DataLegends As DataLegendCollection
  Public ReadOnly Property FilterLibrary As FilterLibrary
  Public ReadOnly Property FilterReview As FilterReview
  Public ReadOnly Property ImportedFiles As ImportedFileCollection
  Public ReadOnly Property LookupTables As LookupTables
  Public ReadOnly Property ProcessedFiles As ProcessedFileCollection

  ''' <summary>Only compactor data is gridded into coverage.</summary>
  Public ReadOnly Property GriddingAllowed As Boolean
    Get
      Return Category = eMachineCategory.Compactor
    End Get
  End Property

  Public ReadOnly Property MaxSensorCount As Integer
    Get
      Return If(ProcessedFiles.Count = 0, 0, ProcessedFiles.Max(Function(item) item.MaxSensorCount.GetValue))
    End Get
  End Property

  Public ReadOnly Property MinTimestamp As TGDateTime
    Get
      Dim loValue As New TGDateTime
      If ProcessedFiles.Count > 0 Then loValue.SetValue(ProcessedFiles.Min(Function(item) item.MinTimestamp.GetValue))
      Return loValue
    End Get
  End Property

  Public ReadOnly Property MaxTimestamp As TGDateTime
    Get
      Dim loValue As New TGDateTime
      If ProcessedFiles.Count > 0 Then loValue.SetValue(ProcessedFiles.Max(Function(item) item.MaxTimestamp.GetValue))
      Return loValue
    End Get
  End Property

#End Region

#Region " Overridables "

  Friend MustOverride Function LoadProcessedFiles(aoReader As IProjectReader2, asSourcePath As String, aoServers As ServerCollection) As Boolean
  Protected MustOverride Sub UpdateFileVersions(aoReader As DataFileReaderBase)
  Protected MustOverride Function IsFileCompatible(aoFile As DataFile) As Boolean

  ''' <summary>True when any processed file's view holds the measurement.</summary>
  Public Overridable Function CanContain(aiMeasurement As eDataSource) As Boolean
    For Each liCoverage In ProcessedFiles.Select(Function(item) item.CoverageType.GetValue).Distinct().ToList()
      Dim loView = ObtainDataView(liCoverage)
      If loView IsNot Nothing AndAlso loView.HasData(aiMeasurement) Then Return True
    Next
    Return False
  End Function

  ''' <summary>A legend change makes the maps drawn with it stale.</summary>
  Protected Overridable Sub OnDataLegendsItemChanged(asKey As String)
    mFileMaps.ClearByData(DataLegendCollection.KeyToMeasurement(asKey))
  End Sub

#End Region

#Region " Data views and maps "

  ''' <summary>
  ''' The unfiltered view of all processed files of a coverage type, kept until the files change;
  ''' Nothing when there are none.
  ''' </summary>
  Public Function ObtainDataView(aiCoverage As eCoverageType) As MachineDataView
    SyncLock mViews
      Dim loView As MachineDataView = Nothing
      If mViews.TryGetValue(aiCoverage, loView) Then Return loView
      Dim loFiles = ProcessedFiles.Where(Function(item) item.CoverageType.GetValue = aiCoverage).OrderBy(Function(item) item.MinTimestamp.GetValue).ToList()
      ' Without files of its own, the final coverage is made from the all-passes view.
      If loFiles.Count = 0 AndAlso aiCoverage = eCoverageType.FinalCoverage Then
        Dim loAll = ObtainDataView(eCoverageType.AllPasses)
        If loAll IsNot Nothing Then mViews.Add(aiCoverage, New FinalCoverageView(loAll))
        Return If(loAll Is Nothing, Nothing, mViews(aiCoverage))
      End If
      If loFiles.Count = 0 Then Return Nothing
      ' The view needs a collection of its own; this one only lists files the project owns and is
      ' never cleared, so it disposes none of them.
      Dim loSubset As New ProcessedFileCollection(String.Empty)
      For Each loFile In loFiles
        loSubset.Add(loFile)
      Next
      loView = New MachineDataView(loSubset, ImportedFiles, LookupTables.Item(eLookupTable.File))
      loView.UpdateUnits(CurrentUnits)
      mViews.Add(aiCoverage, loView)
      Return loView
    End SyncLock
  End Function

  ''' <summary>
  ''' A view of a coverage type filtered by a filter group (Nothing without data). The caller owns
  ''' the returned view; abFilterOnly limits it to the filter step.
  ''' </summary>
  Public Function ObtainDataView(aiCoverage As eCoverageType, aoGroup As CombinedFilterGroup, abFilterOnly As Boolean, abKeep As Boolean) As MachineDataView
    Dim loBase = ObtainDataView(aiCoverage)
    If loBase Is Nothing Then Return Nothing
    If aoGroup Is Nothing Then Return loBase
    If TypeOf loBase Is FinalCoverageView Then Return New FinalCoverageView(DirectCast(loBase, FinalCoverageView), aoGroup, loBase.Inputs)
    Return New MachineDataView(loBase, aoGroup, abFilterOnly)
  End Function

  Public Function ObtainDataMap(aoView As MachineDataView, aoLegend As DataLegend, aiZoom As Integer) As FileMap
    Return mFileMaps.CreateGetFileMap(aoView, aoLegend, aiZoom)
  End Function

  Private Sub ProcessedFiles_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
    ClearViews()
  End Sub

  Friend Sub ClearViews()
    SyncLock mViews
      For Each loView In mViews.Values
        loView.Dispose()
      Next
      mViews.Clear()
    End SyncLock
  End Sub

#End Region

#Region " Import "

  ''' <summary>
  ''' Takes an imported file into the machine: checks it fits, processes it, writes it to
  ''' "Processed Files", records the import and keeps the original as "&lt;key&gt;.vetaimport".
  ''' </summary>
  Friend Sub AddImportedFile(aoSource As FileSource, aoReader As DataFileReaderBase, aoInit As FileInitialization, aoResult As FileImportResult)
    Dim loFile = aoResult.File
    If Not IsFileCompatible(loFile) Then
      aoResult.Result = eFileImportResult.Incompatible
      loFile.Dispose()
      aoResult.File = Nothing
      Return
    End If
    If Not aoReader.Process(loFile) OrElse Not loFile.Write() Then
      aoResult.Result = eFileImportResult.Failed
      Return
    End If
    ProcessedFiles.Add(loFile)
    ' The result carries the file's coordinate system to the project (its display SRS) and AddFilesVM.
    aoResult.SpatialReference = loFile.SpatialReference
    ' A compactor's raw trace is gridded into all passes, which its coverage views read.
    If Category = eMachineCategory.Compactor AndAlso loFile.CoverageType.GetValue = eCoverageType.RawData Then
      Dim loPasses = New FileProcessor(Microsoft.Extensions.Logging.LoggerFactoryExtensions.CreateLogger(Of FileProcessor)(ReaderUtils.LoggerFactory)).CreatePasses(loFile, ProcessedFilesPath)
      If loPasses IsNot Nothing Then ProcessedFiles.Add(loPasses)
    End If
    UpdateFileVersions(aoReader)

    Dim loImported As New ImportedFile(aoSource, aoSource.ID, Category)
    loImported.UpdateResults(aoResult, loFile.Key)
    If ImportedFiles.Contains(loImported.Key) Then ImportedFiles.Remove(loImported.Key)
    ImportedFiles.Add(loImported)
    StoreOriginal(aoSource, aoInit)
    Analyses.Clear()
  End Sub

  ''' <summary>Writes the source's files and its import settings into a password zip.</summary>
  Private Sub StoreOriginal(aoSource As FileSource, aoInit As FileInitialization)
    Using loStream As New FileStream(Path.Combine(ImportedFilesPath, aoSource.ID & ".vetaimport"), FileMode.Create),
          loZip As New ZipOutputStream(loStream)
      loZip.Password = csImportPassword
      For Each lsPath In aoSource.Paths
        Using loEntry = aoSource.OpenStream(lsPath)
          If loEntry Is Nothing Then Continue For
          loZip.PutNextEntry(New ZipEntry(lsPath) With {.AESKeySize = 0})
          loEntry.CopyTo(loZip)
        End Using
      Next
      If aoInit IsNot Nothing AndAlso Not aoSource.Paths.Contains("ImportParameters.xml") Then
        loZip.PutNextEntry(New ZipEntry("ImportParameters.xml"))
        Using loWriter = XmlWriter.Create(loZip, New XmlWriterSettings With {.CloseOutput = False})
          aoInit.Write(loWriter)
        End Using
      End If
      loZip.Finish()
    End Using
  End Sub

  ''' <summary>Extracts the originals of the named imported files into asTargetPath.</summary>
  Public Function ExportImportedFiles(asNames As String(), aoServers As ServerCollection, asTargetPath As String, aoToken As CancellationToken) As Task
    Return Task.Run(
      Sub()
        For Each lsKey In asNames
          aoToken.ThrowIfCancellationRequested()
          Dim lsArchive = Path.Combine(ImportedFilesPath, lsKey & ".vetaimport")
          If Not File.Exists(lsArchive) Then Continue For
          Using loZip As New ZipFile(lsArchive)
            loZip.Password = csImportPassword
            For Each loEntry As ZipEntry In loZip
              If Not loEntry.IsFile OrElse loEntry.Name = "ImportParameters.xml" Then Continue For
              Using loInput = loZip.GetInputStream(loEntry),
                    loOutput As New FileStream(Path.Combine(asTargetPath, Path.GetFileName(loEntry.Name)), FileMode.Create)
                loInput.CopyTo(loOutput)
              End Using
            Next
          End Using
        Next
      End Sub, aoToken)
  End Function

  ''' <summary>
  ''' Reads one processed file from "Processed Files" of the working folder. A reader given for
  ''' reprocessing processes and writes it again. False when anything is thrown.
  ''' </summary>
  Protected Function ReadProcessedFile(aoReader As IProjectReader2, asFile As String, aoReprocessReader As DataFileReaderBase) As Boolean
    Try
      Dim loDoc As XPathDocument
      Using loStream As New FileStream(Path.Combine(ProcessedFilesPath, asFile), FileMode.Open, FileAccess.Read)
        loDoc = New XPathDocument(loStream)
      End Using
      Dim loNav = loDoc.CreateNavigator()
      loNav.MoveToFirstChild()
      Dim loFile As New DataFile(ProcessedFilesPath)
      loFile.Read(loNav, Category)
      If aoReprocessReader IsNot Nothing Then
        aoReprocessReader.Process(loFile)
        loFile.Write()
      End If
      ProcessedFiles.Add(loFile)
      Return True
    Catch ex As Exception
      Instrumentation.AddException(ex, GetType(MachineProject))
      Return False
    End Try
  End Function

#End Region

#Region " Read / Write "

  Friend Sub Read(aoNavigator As XPathNavigator)
    Dim loTables = aoNavigator.SelectSingleNode("LookupTables")
    If loTables IsNot Nothing Then LookupTables.Read(loTables, False)
    Dim loNav = aoNavigator.SelectSingleNode("ImportedFiles")
    If loNav IsNot Nothing Then ImportedFiles.Read(loNav)
    loNav = aoNavigator.SelectSingleNode("ProcessedFiles")
    If loNav IsNot Nothing Then ProcessedFiles.Read(loNav)
    AnalysisSettings.Read(aoNavigator.SelectSingleNode("Analysis"))
    FilterReview.Read(aoNavigator.SelectSingleNode("FilterReview"))
    loNav = aoNavigator.SelectSingleNode("Legends")
    If loNav IsNot Nothing Then DataLegends.Read(loNav)
  End Sub

  Friend Sub Write(aoWriter As XmlWriter)
    aoWriter.WriteStartElement("Machine")
    aoWriter.WriteAttributeString("Key", Key)
    aoWriter.WriteAttributeString("Category", CInt(Category).ToString(Globalization.CultureInfo.InvariantCulture))
    LookupTables.Write(aoWriter, False, True)
    ImportedFiles.Write(aoWriter)
    ProcessedFiles.Write(aoWriter)
    AnalysisSettings.Write(aoWriter)
    FilterReview.Write(aoWriter)
    DataLegends.Save(aoWriter)
    aoWriter.WriteEndElement()
  End Sub

  Friend Sub SetUnitSystem(aoUnits As UnitInformation)
    CurrentUnits.Update(aoUnits.UsingMetric, aoUnits.LocationUnit)
    FilterLibrary.SetUnitSystem(CurrentUnits)
    AnalysisSettings.SetUnitSystem(CurrentUnits)
    DataLegends.SetUnits(CurrentUnits)
    FilterReview.UpdateUnits(CurrentUnits)
    For Each loAnalysis In Analyses.Values
      loAnalysis.SetUnitSystem(CurrentUnits)
    Next
    SyncLock mViews
      For Each loView In mViews.Values
        loView.UpdateUnits(CurrentUnits)
      Next
    End SyncLock
  End Sub

#End Region

  ''' <summary>Display name of a measurement, from the language resources where one is given.</summary>
  Public Shared Function MeasurementToString(aiMeasurement As eDataSource) As String
    ' The readers' display name first: a value with several enum names prints as any of them.
    If DataSourceType.ToString(aiMeasurement) <> "Other" Then Return DataSourceType.ToString(aiMeasurement)
    Dim lsName = Languages.Strings.ResourceManager.GetString(aiMeasurement.ToString(), Languages.Strings.Culture)
    Return If(String.IsNullOrEmpty(lsName), aiMeasurement.ToString(), lsName)
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    If mDisposed Then Return
    mDisposed = True
    ClearViews()
    mFileMaps.Dispose()
    Analyses.Clear()
    For liIndex = ProcessedFiles.Count - 1 To 0 Step -1
      ProcessedFiles(liIndex).Dispose()
    Next
    AnalysisSettings.Dispose()
    GC.SuppressFinalize(Me)
  End Sub

End Class
