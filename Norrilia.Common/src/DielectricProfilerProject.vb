Imports LORDATIX
Imports LORDATIX.Units
Imports Norrilia.Readers

''' <summary>
''' Contains machine-specific code for a dielectric profiler project.
''' </summary>
''' <remarks></remarks>
Public Class DielectricProfilerProject
  Inherits MachineProject

  ''' <summary>
  ''' Raising this value clears the processed files of projects saved with a lower value on their
  ''' next load.
  ''' </summary>
  Private Const cPostProcessorVersion As Integer = 7

  Friend Sub New(asParentWorkingPath As String, aoSharedLookupTables As LookupTables,
                 aoDefaultLegends As DataLegendCollection, asKey As String)

    MyBase.New(asParentWorkingPath, aoSharedLookupTables, aoDefaultLegends,
               eMachineCategory.DielectricProfiler, asKey)

    'set allowed datasources
    Dim loAllowedSources As New List(Of eDataSource)(5)
    loAllowedSources.Add(eDataSource.SpotDensityWithOffset)
    loAllowedSources.Add(eDataSource.DielectricMce)
    loAllowedSources.Add(eDataSource.ElnoxDepth)
    loAllowedSources.Add(eDataSource.LiftThickness)
    loAllowedSources.Add(eDataSource.Temperature)

    AllowedDataSources = loAllowedSources.AsReadOnly
    AnalysisSettings.Measurements.SetValues(loAllowedSources.ToArray)

    'set UI options - a subset of the allowed options
    AnalysisSettings.SublotLength.SetValue(150, eUnit.Meter)

    'specs - create specs in the intended order; this matters in the UI and reporting
    Dim loSpec = New DataSpec(eDataSource.ElnoxDepth, False)
    loSpec.SetUnitSystem(CurrentUnits)
    AnalysisSettings.Specification.DataSpecifications.Add(loSpec)

    loSpec = New DataSpec(eDataSource.SpotDensityWithOffset, False)
    AnalysisSettings.Specification.DataSpecifications.Add(loSpec)

    loSpec = New DataSpec(eDataSource.DielectricMce, False)
    loSpec.SetUnitSystem(CurrentUnits)
    AnalysisSettings.Specification.DataSpecifications.Add(loSpec)

    'The following three are required by this software but not shown to the user.
    loSpec = New DataSpec(eDataSource.DielectricAverage, False)
    loSpec.SetUnitSystem(CurrentUnits)
    AnalysisSettings.Specification.DataSpecifications.Add(loSpec)

    loSpec = New DataSpec(eDataSource.DielectricInterval, False)
    AnalysisSettings.Specification.DataSpecifications.Add(loSpec)

    loSpec = New DataSpec(eDataSource.LiftThickness, False)
    loSpec.SetUnitSystem(CurrentUnits)
    AnalysisSettings.Specification.DataSpecifications.Add(loSpec)

    loSpec = New DataSpec(eDataSource.Temperature, False)
    loSpec.SetUnitSystem(CurrentUnits)
    AnalysisSettings.Specification.DataSpecifications.Add(loSpec)

  End Sub


  ''' <summary>
  ''' Unlike the compactor project, a post-processor clear does not stop loading: the imported
  ''' files are still read and checked below.
  ''' </summary>
  Friend Overrides Function LoadProcessedFiles(aoReader As IProjectReader2, asSourcePath As String, aoServers As ServerCollection) As Boolean

    Dim lbDataRemoved As Boolean

    If cPostProcessorVersion > ProcessedFiles.PostProcessorVersion.GetValue Then
      ' The flag is left unset here, so the return value does not report this clear.
      ProcessedFiles.Clear()
      'This loop used to be an else clause, but I changed it to compare inequality.
      'I'm not sure if that's right, but I figure in the interim, the imported file counts
      'can be reconciled with the processed files and that seems like a good idea anyway.
    End If

    'now open the processed files
    ' - first, determine root importer and processor versions
    ' - if root data needs to be triggered, rebuild all files; otherwise, rebuild only outdated files

    Dim loRawFileSettings As List(Of FileSourceSettings) = ImportedFiles.CreateSettings(ImportedFilesPath)
    Dim loRawFileReader As DataFileReaderBase = Nothing

    If loRawFileSettings.Count > 0 Then
      'get root from cache
      Using loFileSources As New FileSourceManagerDataFile(loRawFileSettings, Workspace.TempPath, aoServers)

        'load the file type; do not read columns
        loFileSources.DetermineFileTypes()

        ' Only the first imported source's reader supplies the versions.
        loRawFileReader = TryCast(loFileSources.CreateReader(0), DataFileReaderBase)
      End Using
    End If

    Dim loReprocReader As DataFileReaderBase = Nothing
    Dim liTotalAdded As Integer

    ' A newer raw importer clears everything. A newer raw processor only passes the reader on,
    ' so ReadProcessedFile remakes each file.
    If loRawFileReader IsNot Nothing Then

      'check raw data version
      If loRawFileReader.RawImporterVersionDps > ProcessedFiles.RDImporterVersion.GetValue Then
        'clear processed files
        ProcessedFiles.Clear()

        lbDataRemoved = True
      Else

        'check raw data processor version
        If loRawFileReader.RawProcessorVersion > ProcessedFiles.RDProcessorVersion.GetValue Then
          'all processed files will need to be remade
          loReprocReader = loRawFileReader
        End If
      End If

      'read any aucillary/post processed data
      'saving this for potential per file or group actions
      If ProcessedFiles.Filenames.Count > 0 Then

        'check for files added externally
        Dim lsSourcePath As String = asSourcePath & "Processed Files"

        ' External files are copied only when processed files are listed, and only when no local
        ' file has that name. asSourcePath must end with a separator.
        For Each lsFile As String In aoReader.GetFiles(lsSourcePath)

          'get the local path for the file
          Dim lsLocalPath As String
          lsLocalPath = System.IO.Path.Combine(WorkingPath, "Processed Files", System.IO.Path.GetFileName(lsFile))

          'check if it is already local
          If Not System.IO.File.Exists(lsLocalPath) Then
            'copy the file
            Using loFile As New IO.FileStream(lsLocalPath, IO.FileMode.Create),
                  loStream As IO.Stream = aoReader.OpenStream(lsFile)

              loStream.CopyTo(loFile)
            End Using
          End If
        Next lsFile
      End If

      For Each lsFile As String In ProcessedFiles.Filenames
        ' Each read replaces the flag; a False read stops the loop and skips the row check.
        lbDataRemoved = ReadProcessedFile(aoReader, lsFile, loReprocReader)

        'if something was thrown, then bail.
        If Not lbDataRemoved Then
          Exit For
        End If
      Next lsFile

      'check that the rows held by the processed files agree with the sum of rows
      'added from the imported files; if not, the processed files are cleared.

      If lbDataRemoved Then
        ' Example: imported files adding 1200 and 800 rows give 2000; processed files holding
        ' 1999 timestamps in all are cleared. The flag stays True after this clear.
        liTotalAdded = ImportedFiles.Sum(Function(item) item.NumAdded)

        If lbDataRemoved AndAlso
           liTotalAdded <> ProcessedFiles.Sum(Function(item) item.Timestamp.Length) Then

          ProcessedFiles.Clear()
        End If
      End If
    End If

    Return lbDataRemoved
  End Function

  Protected Overrides Sub UpdateFileVersions(aoReader As DataFileReaderBase)

    ' Only raw-data and post-processor versions are stored for this project type, with no
    ' all-passes versions.
    If aoReader Is Nothing Then Throw New ArgumentNullException("aoReader")

    ProcessedFiles.RDImporterVersion.SetValue(aoReader.RawImporterVersionDps)
    ProcessedFiles.RDProcessorVersion.SetValue(aoReader.RawProcessorVersion)
    ProcessedFiles.PostProcessorVersion.SetValue(cPostProcessorVersion)

  End Sub

  Protected Overrides Function IsFileCompatible(aoFile As DataFile) As Boolean

    ' Any non-null file is accepted, with no sample-geometry check as in the compactor project.
    If aoFile Is Nothing Then Throw New ArgumentNullException("aoFile")

    Return True
  End Function

  Public Overrides Function CanContain(aiMeasurement As eDataSource) As Boolean
    For Each loFile As DataFile In ProcessedFiles

      'is the file base data contained
      Dim loView As MachineDataView = ObtainDataView(loFile.CoverageType.GetValue)

      If loView IsNot Nothing Then

        If loView.HasData(aiMeasurement) Then
          Return True
        End If

        'allow ElnoxDepth to be contained if SpotDensityWithOffset is there. this is a big hack to solve
        'the fact that a dielectric MCE spec can be added to a project that needs lift thickness
        'calculated from the MCE value and DNA curve - to avoid calculating the lift that may
        'include spot DMI, we require that signal
        If aiMeasurement = eDataSource.ElnoxDepth AndAlso loView.HasData(eDataSource.SpotDensityWithOffset) Then
          Return True
        End If

        ' DielectricMce follows the same SpotDensityWithOffset rule as ElnoxDepth.
        If aiMeasurement = eDataSource.DielectricMce AndAlso loView.HasData(eDataSource.SpotDensityWithOffset) Then
          Return True
        End If

      End If
    Next loFile

    Return False
  End Function


End Class
