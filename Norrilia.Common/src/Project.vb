Imports System.IO
Imports System.Threading
Imports System.Xml
Imports System.Xml.XPath
Imports ICSharpCode.SharpZipLib.Zip
Imports LORDATIX
Imports LORDATIX.Collections
Imports LORDATIX.GeoFramework
Imports LORDATIX.Properties
Imports LORDATIX.Units
Imports Norrilia.Readers

''' <summary>
''' The open project document. Its contents live in a working folder under
''' Workspace.ProjectsWorkingPath, listed in Options.ProjectList so that it can be recovered after
''' a crash; Save zips that folder into a .vetaproj file and Open unzips one (or reads a recovery
''' folder) back into a working folder. Layout: "Project.xml", "FilterLibrary.xml",
''' "SpotTests.tds", "SpotTestTypes.xml", "WindowsVM.zip", "Alignments\", and one folder per
''' machine project ("FilterLibrary.xml", "Processed Files\", "Imported Files\").
''' </summary>
Public NotInheritable Class Project
  Implements IDisposable

  ''' <summary>Numbers of the saved properties; existing values must keep their numbers.</summary>
  Public Enum eProperty
    ProjectName = 1
    Comments
    CultureName
    SelectedFilterGroupKey
    SelectedFilterGroupApplied
    SelectedOverrideFilterKey
    ProcessedFilterGroupKey
    ProcessedOverrideFilterKey
    StationInterval
    ServerKey
    SelectedReportType
    UseMetric
  End Enum

  Private Const ciVersion As Integer = 1
  Private Const csProjectFile As String = "Project.xml"
  Private Const csLibraryFile As String = "FilterLibrary.xml"
  Private Const csSpotTestsFile As String = "SpotTests.tds"
  Private Const csSpotTestTypesFile As String = "SpotTestTypes.xml"
  Private Const csViewModelFile As String = "WindowsVM.zip"
  ''' <summary>The password ProjectVM reads "WindowsVM.zip" with.</summary>
  Private Const csViewModelPassword As String = "ZIP_PASSWORD_PLACEHOLDER"

  Public Event StatusUpdate(asStatus As String)
  Public Event PropertyChanged(aiID As eProperty)

  Private ReadOnly Properties As New PropertyCollection
  Private mWorkingPath As String = String.Empty
  Private mDisposed As Boolean
  ''' <summary>The category each reader type produced, so later files of that reader import straight into their machine.</summary>
  Private ReadOnly mReaderCategories As New Dictionary(Of Type, eMachineCategory)

#Region " Constructor "

  Public Sub New()
    Properties.Add(eProperty.ProjectName, "ProjectName", eDataType.String)
    Properties.Add(eProperty.Comments, "Comments", eDataType.String)
    Properties.Add(eProperty.CultureName, "CultureName", eDataType.String)
    Properties.Add(eProperty.SelectedFilterGroupKey, "SelectedFilterGroupKey", eDataType.String)
    Properties.Add(eProperty.SelectedFilterGroupApplied, "SelectedFilterGroupApplied", eDataType.Boolean)
    Properties.Add(eProperty.SelectedOverrideFilterKey, "SelectedOverrideFilterKey", eDataType.String)
    Properties.Add(eProperty.ProcessedFilterGroupKey, "ProcessedFilterGroupKey", eDataType.String)
    Properties.Add(eProperty.ProcessedOverrideFilterKey, "ProcessedOverrideFilterKey", eDataType.String)
    Properties.Add(eProperty.StationInterval, "StationInterval", eDataType.Single)
    Properties.Add(eProperty.ServerKey, "ServerKey", eDataType.String)
    Properties.Add(New ReportType(eProperty.SelectedReportType, "SelectedReportType"))
    Properties.Add(eProperty.UseMetric, "UseMetric", eDataType.Boolean)
    StationInterval.NumericInfo.InitializeUnits(Workspace.Options.UseMetric, eUnit.Feet, eUnit.Meter)
    StationInterval.SetValue(100.0F, If(Workspace.Options.UseMetric, eUnit.Meter, eUnit.Feet))
    SelectedReportType.SetValue(eReportType.PDF)
    CultureName.SetValue(Workspace.Options.CultureName)
    UseMetric.SetValue(Workspace.Options.UseMetric)
    AddHandler Properties.PropertyChanged, AddressOf Properties_PropertyChanged

    For Each liType In {eReportType.PDF, eReportType.Excel, eReportType.Text}
      ReportSettings.Add(New ReportSettings(liType))
    Next
    ' ServerCollection.Read keeps the type of servers added before it, so every kind is added here.
    For Each loServer As ServerBase In {New TelvorixServer(), New TopconServer(), New TccServer(), New VoegeleServer(),
                                        New TelvorixMcaServer(), New Sitelink2Server(), New PavelinkModel()}
      Servers.Add(loServer)
    Next
    ' Machine and design names are one list for the whole project; each machine has its own file table.
    For Each liTable In {eLookupTable.Machine, eLookupTable.DesignName}
      LookupTables.Add(liTable, New DynamicTable(liTable), True)
    Next
    SpotTestTypes = Workspace.Options.SpotTestTypes.CreateDefaultSpotTestTypes()
    CurrentUnits.Update(Workspace.Options.UseMetric, Workspace.Options.LocationUnit)
    DisplaySRS.DistanceUnit = Workspace.Options.LocationUnit
  End Sub

#End Region

#Region " Properties "

  Public ReadOnly Property ProjectName As TGString
    Get
      Return Properties.ItemAsString(eProperty.ProjectName)
    End Get
  End Property

  Public ReadOnly Property Comments As TGString
    Get
      Return Properties.ItemAsString(eProperty.Comments)
    End Get
  End Property

  Public ReadOnly Property CultureName As TGString
    Get
      Return Properties.ItemAsString(eProperty.CultureName)
    End Get
  End Property

  Public ReadOnly Property SelectedFilterGroupKey As TGString
    Get
      Return Properties.ItemAsString(eProperty.SelectedFilterGroupKey)
    End Get
  End Property

  Public ReadOnly Property SelectedFilterGroupApplied As TGBoolean
    Get
      Return Properties.ItemAsBoolean(eProperty.SelectedFilterGroupApplied)
    End Get
  End Property

  Public ReadOnly Property SelectedOverrideFilterKey As TGString
    Get
      Return Properties.ItemAsString(eProperty.SelectedOverrideFilterKey)
    End Get
  End Property

  Public ReadOnly Property ProcessedFilterGroupKey As TGString
    Get
      Return Properties.ItemAsString(eProperty.ProcessedFilterGroupKey)
    End Get
  End Property

  Public ReadOnly Property ProcessedOverrideFilterKey As TGString
    Get
      Return Properties.ItemAsString(eProperty.ProcessedOverrideFilterKey)
    End Get
  End Property

  Public ReadOnly Property StationInterval As TGSingle
    Get
      Return Properties.ItemAsSingle(eProperty.StationInterval)
    End Get
  End Property

  Public ReadOnly Property ServerKey As TGString
    Get
      Return Properties.ItemAsString(eProperty.ServerKey)
    End Get
  End Property

  Public ReadOnly Property SelectedReportType As ReportType
    Get
      Return DirectCast(Properties(eProperty.SelectedReportType), ReportType)
    End Get
  End Property

  ''' <summary>The project's unit system; the Options' units are the default for a new project only.</summary>
  Public ReadOnly Property UseMetric As TGBoolean
    Get
      Return Properties.ItemAsBoolean(eProperty.UseMetric)
    End Get
  End Property

  Public ReadOnly Property SelectedFilterGroup As FilterGroup
    Get
      Return FilterLibrary.GetFilterGroup(SelectedFilterGroupKey.GetValue)
    End Get
  End Property

  Public ReadOnly Property ProcessedFilterGroup As FilterGroup
    Get
      Return FilterLibrary.GetFilterGroup(ProcessedFilterGroupKey.GetValue)
    End Get
  End Property

  Public ReadOnly Property ProcessedOverrideFilter As OverrideFilter
    Get
      Dim loFilter As OverrideFilter = Nothing
      FilterLibrary.OverrideFilters.TryGetValue(ProcessedOverrideFilterKey.GetValue, loFilter)
      Return loFilter
    End Get
  End Property

  ''' <summary>The .vetaproj last opened or saved; empty for a new project.</summary>
  Public ReadOnly Property Filename As String = String.Empty
  Public Property IsDirty As Boolean

  Public ReadOnly Property HasAnalysisResults As Boolean
    Get
      Return MachineProjects.Any(Function(item) item.Analyses.Count > 0)
    End Get
  End Property

  Public ReadOnly Property MachineProjects As New MachineProjectCollection
  Public ReadOnly Property FilterLibrary As New FilterLibrary
  Public ReadOnly Property ProjectAnalysisSettings As New ProjectAnalysisSettings
  Public ReadOnly Property ReportSettings As New ReportSettingsCollection
  Public ReadOnly Property DisplaySRS As New FileInitialization
  Public ReadOnly Property AvailableSRS As New List(Of SpatialReferenceSystem)
  Public ReadOnly Property CurrentUnits As New UnitInformation
  Public ReadOnly Property AlignmentFiles As AlignmentFileCollection
  Public ReadOnly Property ImportedAlignments As New ObservableKeyedCollection(Of String, ImportedAlignmentFile)
  Public ReadOnly Property SpotTests As New SpotTestCollection
  Public ReadOnly Property SpotTestTypes As SpotTestTypeCollection
  Public ReadOnly Property LookupTables As New LookupTables
  Public ReadOnly Property Servers As New ServerCollection

#End Region

#Region " Open / Save "

  ''' <summary>
  ''' Opens an empty project (""), a .vetaproj file or a recovery folder. Anything else, or a file
  ''' without project data, gives VeryOldVersion; a project written by a newer version gives
  ''' NewerVersion.
  ''' </summary>
  Public Function Open(aPath As String) As OpenProjectResult
    Try
      If String.IsNullOrEmpty(aPath) Then
        CreateWorkingPath(Path.Combine(Workspace.ProjectsWorkingPath, Guid.NewGuid.ToString("N")))
        Workspace.Options.ProjectList.PromoteItem(String.Empty, mWorkingPath)
        Return OpenProjectResult.Success
      End If

      RaiseEvent StatusUpdate(Languages.Strings.StatusLoadingProject)
      If Directory.Exists(aPath) Then
        ' A recovery folder is the working folder of a project that was not closed.
        Dim loEntry = Workspace.Options.ProjectList.FirstOrDefault(Function(item) String.Equals(item.RecoveryFolder, aPath, StringComparison.OrdinalIgnoreCase))
        If loEntry IsNot Nothing Then _Filename = loEntry.OriginalPath
        mWorkingPath = aPath
        Dim liResult As OpenProjectResult
        Using loReader As New ProjectReaderFolder(aPath)
          liResult = Read(loReader, Path.DirectorySeparatorChar)
        End Using
        If liResult = OpenProjectResult.Success Then Workspace.Options.ProjectList.PromoteItem(Filename, mWorkingPath)
        ' Recovered work counts as unsaved until the user saves it.
        IsDirty = True
        Return liResult
      End If

      ' A file that is not a zip archive throws when opened below and also gives VeryOldVersion.
      If Not File.Exists(aPath) Then Return OpenProjectResult.VeryOldVersion
      CreateWorkingPath(Path.Combine(Workspace.ProjectsWorkingPath, Guid.NewGuid.ToString("N")))
      Dim liZipResult As OpenProjectResult
      Using loReader As New ZipProjectFile(aPath, Nothing)
        ' The whole archive is copied into the working folder, which then holds the project.
        For Each lsEntry In loReader.GetFiles(String.Empty)
          Dim lsTarget = Path.Combine(mWorkingPath, lsEntry.Replace("/"c, Path.DirectorySeparatorChar))
          Directory.CreateDirectory(Path.GetDirectoryName(lsTarget))
          Using loSource = loReader.OpenStream(lsEntry), loTarget As New FileStream(lsTarget, FileMode.Create)
            loSource.CopyTo(loTarget)
          End Using
        Next
        liZipResult = Read(loReader, "/"c)
      End Using
      If liZipResult = OpenProjectResult.Success Then
        _Filename = aPath
        Workspace.Options.ProjectList.PromoteItem(aPath, mWorkingPath)
      End If
      Return liZipResult
    Catch ex As IOException When IsDiskFull(ex)
      Return OpenProjectResult.DiskFull
    Catch ex As Exception
      Instrumentation.AddException(ex, GetType(Project))
      Return OpenProjectResult.VeryOldVersion
    End Try
  End Function

  ''' <summary>Reads the project parts; machine projects first, because the library reads their libraries.</summary>
  Private Function Read(aoReader As IProjectReader2, acSeparator As Char) As OpenProjectResult
    Dim loNav = aoReader.OpenXPathNavigator(csProjectFile)
    If loNav Is Nothing OrElse loNav.Name <> "Project" Then Return OpenProjectResult.VeryOldVersion
    Dim liVersion = loNav.SelectSingleNode("@Version").ValueAsInt
    If liVersion > ciVersion Then Return OpenProjectResult.NewerVersion
    _AlignmentFiles = New AlignmentFileCollection(Path.Combine(mWorkingPath, "Alignments"))

    PropertiesXmlReader.LoadData(Properties, loNav.SelectSingleNode("Properties"))
    Dim loPart = loNav.SelectSingleNode("LookupTables")
    If loPart IsNot Nothing Then LookupTables.Read(loPart, True)
    For Each loChild As XPathNavigator In loNav.Select("AvailableSRS/SRS")
      AvailableSRS.Add(ReaderUtils.ReadSRS(loChild))
    Next
    loPart = loNav.SelectSingleNode("FileInitialization")
    If loPart IsNot Nothing Then DisplaySRS.Read(loPart, AvailableSRS)
    ' The spot tests keep the system their locations were entered in, whatever system the project
    ' shows; a project saved without it gives them the display system.
    If DisplaySRS.PrimarySRS IsNot Nothing Then SpotTests.SpatialReference = New SpatialReferenceSystem(DisplaySRS.PrimarySRS, eUnit.Meter)
    ReaderUtils.ReadSRS(loNav, "SpotTestsSRS", SpotTests.SpatialReference)
    loPart = loNav.SelectSingleNode("Servers")
    If loPart IsNot Nothing Then Servers.Read(loPart)
    ProjectAnalysisSettings.Read(loNav.SelectSingleNode("Analysis"))
    ReportSettings.Read(loNav.SelectSingleNode("ReportSettingsCollection"))
    loPart = loNav.SelectSingleNode("AlignmentFiles")
    If loPart IsNot Nothing Then AlignmentFiles.Read(loPart)
    For Each loChild As XPathNavigator In loNav.Select("ImportedAlignments/ImportedAlignment")
      Dim loFile As New ImportedAlignmentFile
      loFile.Read(loChild)
      ImportedAlignments.Add(loFile)
    Next

    For Each loChild As XPathNavigator In loNav.Select("Machines/Machine")
      RaiseEvent StatusUpdate(Languages.Strings.StatusLoadingProject)
      Dim loMachine = CreateMachineProject(CType(loChild.SelectSingleNode("@Category").ValueAsInt, eMachineCategory), loChild.SelectSingleNode("@Key").Value)
      loMachine.Read(loChild)
      Dim lsSource = loMachine.Key & acSeparator
      Dim loLibrary = aoReader.OpenXPathNavigator(lsSource & MachineProject.csLibraryFile)
      If loLibrary IsNot Nothing Then loMachine.FilterLibrary.Read(loLibrary, loMachine)
      loMachine.LoadProcessedFiles(aoReader, lsSource, Servers)
      MachineProjects.Add(loMachine)
    Next

    Dim loProjectLibrary = aoReader.OpenXPathNavigator(csLibraryFile)
    If loProjectLibrary IsNot Nothing Then FilterLibrary.Read(loProjectLibrary, Me)

    Using loStream = aoReader.OpenStream(csSpotTestsFile)
      If loStream IsNot Nothing Then SpotTests.Read(loStream)
    End Using
    Using loStream = aoReader.OpenStream(csSpotTestTypesFile)
      If loStream IsNot Nothing Then _SpotTestTypes = DirectCast(New Serialization.XmlSerializer(GetType(SpotTestTypeCollection)).Deserialize(XmlReader.Create(loStream)), SpotTestTypeCollection)
    End Using
    SetUnitSystem(UseMetric.GetValue, DisplaySRS.DistanceUnit)
    IsDirty = False
    Return OpenProjectResult.Success
  End Function

  ''' <summary>
  ''' Writes every part into the working folder and zips it into asFile. Failures are reported as
  ''' Failed, a full disk as OutOfDiskSpace.
  ''' </summary>
  Public Function Save(asFile As String) As SaveResult
    Try
      RaiseEvent StatusUpdate(Languages.Strings.SavingProject)
      WriteParts()
      Dim lsTemp = asFile & ".tmp"
      Using loStream As New FileStream(lsTemp, FileMode.Create), loZip As New ZipOutputStream(loStream)
        loZip.SetLevel(ZipHelpers.DefaultCompressionLevel)
        Dim liRoot = mWorkingPath.TrimEnd(Path.DirectorySeparatorChar).Length + 1
        For Each lsFile In Directory.GetFiles(mWorkingPath, "*", SearchOption.AllDirectories)
          Dim lsName = lsFile.Substring(liRoot).Replace(Path.DirectorySeparatorChar, "/"c)
          loZip.PutNextEntry(New ZipEntry(lsName) With {.DateTime = File.GetLastWriteTime(lsFile)})
          Using loSource As New FileStream(lsFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            loSource.CopyTo(loZip)
          End Using
        Next
        loZip.Finish()
      End Using
      If File.Exists(asFile) Then File.Delete(asFile)
      File.Move(lsTemp, asFile)
      _Filename = asFile
      Workspace.Options.ProjectList.PromoteItem(asFile, mWorkingPath)
      IsDirty = False
      Return SaveResult.Success
    Catch ex As Exception
      Instrumentation.AddException(ex, GetType(Project))
      Return CommonUtils.CreateSaveResult(ex)
    End Try
  End Function

  ''' <summary>Writes the project parts into the working folder.</summary>
  Private Sub WriteParts()
    Dim loSettings As New XmlWriterSettings With {.Encoding = Text.Encoding.Unicode, .Indent = True}
    Using loWriter = XmlWriter.Create(Path.Combine(mWorkingPath, csProjectFile), loSettings)
      loWriter.WriteStartElement("Project")
      loWriter.WriteAttributeString("Version", ciVersion.ToString(Globalization.CultureInfo.InvariantCulture))
      loWriter.WriteStartElement("Properties")
      PropertiesXmlWriter.Write(Properties, loWriter)
      loWriter.WriteEndElement()
      LookupTables.Write(loWriter, True, False)
      DisplaySRS.Write(loWriter)
      loWriter.WriteStartElement("AvailableSRS")
      For Each loSRS In AvailableSRS
        ReaderUtils.WriteSRS(loWriter, "SRS", loSRS)
      Next
      loWriter.WriteEndElement()
      ReaderUtils.WriteSRS(loWriter, "SpotTestsSRS", SpotTests.SpatialReference)
      Servers.Write(loWriter)
      ProjectAnalysisSettings.Write(loWriter)
      loWriter.WriteEndElement() ' Analysis, which ProjectAnalysisSettings.Write leaves open
      ReportSettings.Write(loWriter)
      AlignmentFiles.Write(loWriter)
      loWriter.WriteStartElement("ImportedAlignments")
      For Each loFile In ImportedAlignments
        loFile.Write(loWriter)
      Next
      loWriter.WriteEndElement()
      loWriter.WriteStartElement("Machines")
      For Each loMachine In MachineProjects
        loMachine.Write(loWriter)
      Next
      loWriter.WriteEndElement()
      loWriter.WriteEndElement()
    End Using
    ' FilterLibrary.Write closes the writer it is given, so each library gets a file of its own.
    FilterLibrary.Write(XmlWriter.Create(Path.Combine(mWorkingPath, csLibraryFile), loSettings))
    For Each loMachine In MachineProjects
      loMachine.FilterLibrary.Write(XmlWriter.Create(Path.Combine(loMachine.WorkingPath, MachineProject.csLibraryFile), loSettings))
      ' Writing a processed file flushes its arrays into the files it names.
      For Each loFile In loMachine.ProcessedFiles
        loFile.Write()
      Next
    Next
    Using loStream As New FileStream(Path.Combine(mWorkingPath, csSpotTestsFile), FileMode.Create)
      SpotTests.Write(loStream)
    End Using
    ' Indented, as Options.xml.
    Using loWriter = XmlWriter.Create(Path.Combine(mWorkingPath, csSpotTestTypesFile), loSettings)
      Dim loSerializer As New Serialization.XmlSerializer(GetType(SpotTestTypeCollection))
      loSerializer.Serialize(loWriter, SpotTestTypes)
    End Using
  End Sub

  ''' <summary>Stores the view-model XML as asEntryName inside "WindowsVM.zip".</summary>
  Public Function SaveViewModel(aoStream As Stream, asEntryName As String) As Boolean
    Try
      Using loFile As New FileStream(Path.Combine(mWorkingPath, csViewModelFile), FileMode.Create), loZip As New ZipOutputStream(loFile)
        loZip.Password = csViewModelPassword
        loZip.PutNextEntry(New ZipEntry(asEntryName) With {.AESKeySize = 0})
        aoStream.Position = 0
        aoStream.CopyTo(loZip)
        loZip.Finish()
      End Using
      Return True
    Catch ex As Exception
      Instrumentation.AddException(ex, GetType(Project))
      Return False
    End Try
  End Function

  ''' <summary>A reader over the working folder, which always holds the current project.</summary>
  Public Function CreateReader() As IProjectReader2
    Return New ProjectReaderFolder(mWorkingPath)
  End Function

#End Region

#Region " Import "

  ''' <summary>
  ''' Imports every file source of the manager into the machine project of its machine category,
  ''' creating that machine project when the project has none yet.
  ''' </summary>
  Public Function AddFiles(aoManager As NorriliaFileSourceManager, aoInit As FileInitialization, aoToken As CancellationToken) As FileImportResultCollection
    If aoManager Is Nothing Then Throw New ArgumentNullException(NameOf(aoManager))
    Dim loResults As New FileImportResultCollection
    aoManager.DetermineFileTypes()
    For Each loSource In aoManager.FileSources.ToList()
      If aoToken.IsCancellationRequested Then Exit For
      RaiseEvent StatusUpdate(loSource.FriendlyName)
      Dim loResult As New FileImportResult With {.Filename = If(String.IsNullOrEmpty(loSource.FullPath), loSource.FriendlyName, loSource.FullPath), .FriendlyName = loSource.FriendlyName}
      Try
        ImportSource(aoManager, loSource, aoInit, loResult, aoToken)
      Catch ex As OperationCanceledException
        loResult.Result = eFileImportResult.Canceled
      Catch ex As Exception
        Instrumentation.AddException(ex, GetType(Project))
        loResult.Result = eFileImportResult.Failed
        loResult.ErrorDetails = ex.Message
      End Try
      loResults.Add(loResult)
    Next
    If loResults.HasSuccess Then
      IsDirty = True
      For Each loMachine In MachineProjects
        For Each loFilter In loMachine.FilterLibrary.DataFilters
          loFilter.RefreshApplicability(loMachine)
        Next
      Next
      ' The working folder is what Recover opens, so it gets the files added since the last save.
      WriteParts()
    End If
    Return loResults
  End Function

  Private Sub ImportSource(aoManager As NorriliaFileSourceManager, aoSource As FileSource, aoInit As FileInitialization,
                           aoResult As FileImportResult, aoToken As CancellationToken)
    If aoManager.RetrieveData(aoSource, True, aoToken).Result <> eFileSourceResult.Success Then
      aoResult.Result = eFileImportResult.NotFound
      Return
    End If
    Dim loProbe = TryCast(aoManager.CreateReader(aoSource), DataFileReaderBase)
    If loProbe Is Nothing Then
      aoResult.Result = eFileImportResult.FileNotDetected
      Return
    End If
    Dim loInit = If(DataFileReaderBase.ReadImportSettings(aoSource), aoInit)
    If loInit Is Nothing OrElse loInit.PrimarySRS Is Nothing Then
      ' "Automatically detect" leaves PrimarySRS Nothing: the file is read in the system its reader
      ' detects, with the distance unit and width the user did set.
      Dim loDetected = loProbe.CreateImportSettings(aoManager, aoSource)
      If loInit?.DistanceUnit <> eUnit.None Then loDetected.DistanceUnit = loInit.DistanceUnit
      If loInit?.DrumWidth.GetValue <> 0 Then loDetected.DrumWidth.SetValue(loInit.DrumWidth.GetValue, loInit.DrumWidth.NumericInfo.Unit.ID)
      loInit = loDetected
    End If

    ' The reader writes the file's arrays into the manager's mapping path, so the machine is
    ' chosen first: the one this reader type filled before, else a new one, which is dropped again
    ' when the file turns out to belong to an existing machine (the file is then read once more).
    Dim liCategory As eMachineCategory
    Dim loMachine As MachineProject = Nothing
    If mReaderCategories.TryGetValue(loProbe.GetType, liCategory) Then loMachine = MachineProjects(liCategory)
    Dim lsNewKey As String = Nothing
    If loMachine Is Nothing Then
      lsNewKey = ReaderUtils.CreateKey()
      aoManager.MappingPath = Path.Combine(mWorkingPath, lsNewKey, "Processed Files")
      aoManager.LookupTables = New LookupTables(LookupTables)
    Else
      aoManager.MappingPath = loMachine.ProcessedFilesPath
      aoManager.LookupTables = loMachine.LookupTables
    End If
    Directory.CreateDirectory(aoManager.MappingPath)
    Dim loReader = TryCast(aoManager.CreateReader(aoSource), DataFileReaderBase)
    loReader.ImportData(aoManager, aoSource, loInit, aoResult, aoToken)
    If aoResult.Result <> eFileImportResult.Success OrElse aoResult.File Is Nothing Then
      If lsNewKey IsNot Nothing Then Utility.DeleteDirectory(Path.Combine(mWorkingPath, lsNewKey))
      Return
    End If
    liCategory = aoResult.File.MachineCategory.GetValue
    mReaderCategories(loReader.GetType) = liCategory

    If lsNewKey IsNot Nothing Then
      loMachine = MachineProjects(liCategory)
      If loMachine Is Nothing Then
        loMachine = CreateMachineProject(liCategory, lsNewKey)
        loMachine.SetUnitSystem(CurrentUnits)
        ' The machine adopts the lookup tables its first file was read with.
        loMachine.LookupTables.Read(ToNavigator(aoManager.LookupTables), False)
        MachineProjects.Add(loMachine)
      Else
        aoResult.File.Dispose()
        Utility.DeleteDirectory(Path.Combine(mWorkingPath, lsNewKey))
        Dim loRetry As New FileImportResult With {.Filename = aoResult.Filename, .FriendlyName = aoResult.FriendlyName}
        aoManager.MappingPath = loMachine.ProcessedFilesPath
        aoManager.LookupTables = loMachine.LookupTables
        loReader = TryCast(aoManager.CreateReader(aoSource), DataFileReaderBase)
        loReader.ImportData(aoManager, aoSource, loInit, loRetry, aoToken)
        CopyResult(loRetry, aoResult)
        If aoResult.Result <> eFileImportResult.Success OrElse aoResult.File Is Nothing Then Return
      End If
    End If
    loMachine.AddImportedFile(aoSource, loReader, loInit, aoResult)
    ' The first import's system is the one the project shows, and one of its systems.
    If aoResult.Result = eFileImportResult.Success AndAlso DisplaySRS.PrimarySRS Is Nothing Then
      DisplaySRS.PrimarySRS = aoResult.SpatialReference
      AvailableSRS.Add(aoResult.SpatialReference)
    End If
    ' Spot tests keep their locations in the project's coordinate system, in meters as the data.
    If SpotTests.SpatialReference Is Nothing Then SpotTests.SpatialReference = aoResult.SpatialReference
  End Sub

  Private Shared Sub CopyResult(aoFrom As FileImportResult, aoTo As FileImportResult)
    aoTo.Result = aoFrom.Result
    aoTo.File = aoFrom.File
    aoTo.NumDataFound = aoFrom.NumDataFound
    aoTo.NumImported = aoFrom.NumImported
    aoTo.NumDuplicates = aoFrom.NumDuplicates
    aoTo.ErrorDetails = aoFrom.ErrorDetails
    aoTo.FirstEasting = aoFrom.FirstEasting
    aoTo.FirstNorthing = aoFrom.FirstNorthing
    aoTo.SpatialReference = aoFrom.SpatialReference
  End Sub

  Private Shared Function ToNavigator(aoTables As LookupTables) As XPathNavigator
    Using loStream As New MemoryStream
      Using loWriter = XmlWriter.Create(loStream)
        aoTables.Write(loWriter, True, True)
      End Using
      loStream.Position = 0
      Dim loNav = New XPathDocument(loStream).CreateNavigator()
      loNav.MoveToFirstChild()
      Return loNav
    End Using
  End Function

  Private Function CreateMachineProject(aiCategory As eMachineCategory, asKey As String) As MachineProject
    Dim loLegends = DataLegendCollection.LoadSystemDefaults(aiCategory)
    Select Case aiCategory
      Case eMachineCategory.Compactor
        Return New CompactorProject(mWorkingPath, LookupTables, loLegends, asKey)
      Case eMachineCategory.DielectricProfiler
        Return New DielectricProfilerProject(mWorkingPath, LookupTables, loLegends, asKey)
      Case Else
        Return New ThermalProfilerProject(mWorkingPath, LookupTables, loLegends, asKey)
    End Select
  End Function

#End Region

#Region " Settings "

  ''' <summary>
  ''' Writes the legends of every machine project in one "Legends" root, as
  ''' DataLegendCollection.LoadFromFile reads them (their keys carry the machine category).
  ''' </summary>
  Public Sub SaveLegends(asFile As String)
    Dim loSettings As New XmlWriterSettings With {.Indent = True}
    Using loWriter = XmlWriter.Create(asFile, loSettings)
      loWriter.WriteStartElement("Legends")
      loWriter.WriteAttributeString("Version", "6")
      For Each loMachine In MachineProjects
        For Each loLegend In loMachine.DataLegends.Items.Values
          loLegend.Write(loWriter)
        Next
      Next
      loWriter.WriteEndElement()
    End Using
  End Sub

  Public Sub SetUnitSystem(abUseMetric As Boolean, aiLocationUnit As eUnit)
    UseMetric.SetValue(abUseMetric)
    CurrentUnits.Update(abUseMetric, aiLocationUnit)
    DisplaySRS.DistanceUnit = aiLocationUnit
    StationInterval.SetUnitSystem(abUseMetric)
    FilterLibrary.SetUnitSystem(CurrentUnits)
    For Each loMachine In MachineProjects
      loMachine.SetUnitSystem(CurrentUnits)
    Next
  End Sub

#End Region

#Region " Helpers "

  Private Sub CreateWorkingPath(asPath As String)
    mWorkingPath = asPath
    Directory.CreateDirectory(mWorkingPath)
    _AlignmentFiles = New AlignmentFileCollection(Path.Combine(mWorkingPath, "Alignments"))
  End Sub

  Private Shared Function IsDiskFull(ex As IOException) As Boolean
    Return CommonUtils.CreateSaveResult(ex) = SaveResult.OutOfDiskSpace
  End Function

  Private Sub Properties_PropertyChanged(sender As PropertyBase, e As ComponentModel.PropertyChangedEventArgs)
    IsDirty = True
    ' The selected group and override are the ones the maps, the data search and the reports process.
    Select Case CType(sender.ID, eProperty)
      Case eProperty.SelectedFilterGroupKey
        ProcessedFilterGroupKey.SetValue(SelectedFilterGroupKey.GetValue)
        SelectedFilterGroupApplied.SetValue(True)
      Case eProperty.SelectedOverrideFilterKey
        ProcessedOverrideFilterKey.SetValue(SelectedOverrideFilterKey.GetValue)
    End Select
    RaiseEvent PropertyChanged(CType(sender.ID, eProperty))
  End Sub

  ''' <summary>Releases the data and removes the working folder and its recovery entry.</summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    If mDisposed Then Return
    mDisposed = True
    For Each loMachine In MachineProjects
      loMachine.Dispose()
    Next
    ProjectAnalysisSettings.Dispose()
    If Not String.IsNullOrEmpty(mWorkingPath) Then
      Workspace.Options.ProjectList.RemoveWorkingPath(mWorkingPath)
      Utility.DeleteDirectory(mWorkingPath)
    End If
    GC.SuppressFinalize(Me)
  End Sub

#End Region

End Class
