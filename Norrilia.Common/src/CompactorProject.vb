Imports LORDATIX
Imports LORDATIX.Units
Imports Norrilia.Readers
Imports System.IO

''' <summary>
''' Holds information specific to compactor projects
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class CompactorProject
  Inherits MachineProject

  ''' <summary>
  ''' Written to the processed-file versions on save; this class never compares it when loading.
  ''' </summary>
  Private Const cAPCreatorVersion As Integer = 15
  ''' <summary>
  ''' Raising this value makes LoadProcessedFiles clear every processed file of a project saved
  ''' with a lower value.
  ''' </summary>
  Private Const cPostProcessorVersion As Integer = 8

  ''' <summary>
  ''' A change to the 100% covered-area legend discards every analysis whose coverage already
  ''' holds bin compaction areas.
  ''' </summary>
  Protected Overrides Sub OnDataLegendsItemChanged(asKey As String)

    'remove existing completed all passes if machine is exempt
    If DataLegendCollection.KeyToMeasurement(asKey) = eDataSource.AllPass100PercentCoveredArea Then

      'iterate backward for easy removal
      For Each loAnalysis As MachineAnalysis In Enumerable.Reverse(Analyses.Values)
        ' Reverse buffers Analyses.Values before yielding, so the Remove below does not disturb
        ' this loop. The flag ends the result loop once the analysis is gone, so it is removed
        ' only once.
        Dim lbComplete As Boolean = False

        'remove any analysis with complete results
        For Each loResult As AnalysisResults In loAnalysis.OverallResults
          For Each loCoverage As CoverageResults In loResult.Coverage.Values
            ' A non-empty bin area array marks the result as complete.
            If Not loCoverage.BinCompactionArea.Length = 0 Then
              Analyses.Remove(loAnalysis.Key)
              lbComplete = True
              Exit For
            End If
          Next loCoverage

          If lbComplete Then
            Exit For
          End If
        Next loResult
      Next loAnalysis
    End If

    ' The base runs after pruning, so it sees only the analyses that remain.
    MyBase.OnDataLegendsItemChanged(asKey)
  End Sub

  Friend Sub New(asParentWorkingPath As String, aoSharedLookupTables As LookupTables,
                 aoDefaultLegends As DataLegendCollection, asKey As String)

    MyBase.New(asParentWorkingPath, aoSharedLookupTables, aoDefaultLegends, eMachineCategory.Compactor, asKey)

    'set allowed datasources
    Dim loAllowedSources As New List(Of eDataSource)(30)
    loAllowedSources.Add(eDataSource.AllPassesPassCount) 'required for sublots
    loAllowedSources.Add(eDataSource.AllPassAverageCoverage) 'required for all passes analysis
    loAllowedSources.Add(eDataSource.RotationCount) 'need pass counts for sublotting
    For Each diSource As eDataSource In DataSourceType.IcmvSources
      loAllowedSources.Add(diSource)
    Next
    loAllowedSources.Add(eDataSource.AllPass100PercentCoveredArea)
    loAllowedSources.Add(eDataSource.LiftThickness)
    loAllowedSources.Add(eDataSource.Temperature)

    AllowedDataSources = loAllowedSources.AsReadOnly

    ' Every allowed source starts out selected as a measurement.
    AnalysisSettings.Measurements.SetValues(loAllowedSources.ToArray)

    'set UI options - a subset of the allowed options
    AnalysisSettings.SublotLength.SetValue(600, eUnit.Meter)

    'specs - create specs in the intended order; this matters in the UI and reporting
    Dim loSpec = New DataSpec(eDataSource.AllPassesPassCount, False)
    loSpec.SetUnitSystem(CurrentUnits)
    AnalysisSettings.Specification.DataSpecifications.Add(loSpec)

    loSpec = New DataSpec(eDataSource.AllPassAverageCoverage, False)
    loSpec.SetUnitSystem(CurrentUnits)
    AnalysisSettings.Specification.DataSpecifications.Add(loSpec)

    loSpec = New DataSpec(eDataSource.LiftThickness, True)
    loSpec.SetUnitSystem(CurrentUnits)
    AnalysisSettings.Specification.DataSpecifications.Add(loSpec)

    'AddDataSpecIcmv(eDataSource.x) was introduced to synchronize the spec, pass target,
    'and compaction stat logic. Also, as a result of this, the structure for the requirement is done in one step.
    Dim loSpecIcmv = New DataSpecIcmv(eDataSource.Temperature)
    loSpecIcmv.SetUnitSystem(CurrentUnits)
    AddDataSpecIcmv(loSpecIcmv)

    loSpec = New DataSpec(eDataSource.RotationCount, True)
    AnalysisSettings.Specification.DataSpecifications.Add(loSpec)

    loSpecIcmv = New DataSpecIcmv(eDataSource.EVS2)
    loSpecIcmv.SetUnitSystem(CurrentUnits)
    AddDataSpecIcmv(loSpecIcmv)

    ' These specs get no unit system here; AddDataSpecIcmv uses whatever unit their overall
    ' minimum already carries.
    AddDataSpecIcmv(New DataSpecIcmv(eDataSource.EVS1))
    AddDataSpecIcmv(New DataSpecIcmv(eDataSource.EVS3))
    AddDataSpecIcmv(New DataSpecIcmv(eDataSource.EVS4))
    AddDataSpecIcmv(New DataSpecIcmv(eDataSource.EVS5))
    AddDataSpecIcmv(New DataSpecIcmv(eDataSource.EVS6))
    AddDataSpecIcmv(New DataSpecIcmv(eDataSource.EVS_Modulus_2))
    AddDataSpecIcmv(New DataSpecIcmv(eDataSource.PTF))
    AddDataSpecIcmv(New DataSpecIcmv(eDataSource.CMV))
    AddDataSpecIcmv(New DataSpecIcmv(eDataSource.KBI))
    AddDataSpecIcmv(New DataSpecIcmv(eDataSource.SpotDensity))
    AddDataSpecIcmv(New DataSpecIcmv(eDataSource.MDP))
    AddDataSpecIcmv(New DataSpecIcmv(eDataSource.RollerFrequency))
    AddDataSpecIcmv(New DataSpecIcmv(eDataSource.Evib))
    AddDataSpecIcmv(New DataSpecIcmv(eDataSource.CCV))
    AddDataSpecIcmv(New DataSpecIcmv(eDataSource.Ks))
    AddDataSpecIcmv(New DataSpecIcmv(eDataSource.Omega))

    loSpec = New DataSpec(eDataSource.AllPass100PercentCoveredArea, False)
    ' Zero decimal digits on both bounds, so covered-area limits show as whole numbers.
    loSpec.Overall.MaxValue.NumericInfo.NumberDecimalDigits = 0
    loSpec.Overall.MinValue.NumericInfo.NumberDecimalDigits = 0
    AnalysisSettings.Specification.DataSpecifications.Add(loSpec)

  End Sub


  ''' <summary>
  ''' Gives the spec ten pass targets, bins 1 to 10, in the spec's own unit, then adds it. Set the
  ''' spec's unit system before calling, or SetUnitSystem is never called on the targets.
  ''' </summary>
  Private Sub AddDataSpecIcmv(aoSpec As DataSpecIcmv)

    'get the current unit used by the overall spec
    Dim liUnit As eUnit
    ' liUnit keeps its default value when the overall minimum has no units.
    If aoSpec.Overall.MinValue.NumericInfo.HasUnits Then
      liUnit = aoSpec.Overall.MinValue.NumericInfo.Unit.ID
    End If


    'create the targets based on # bins
    For liBin As Integer = 1 To 10

      Dim loNew = New SpecTargetCompactor(liBin)

      If Not liUnit = eUnit.Undefined Then
        loNew.SetUnitSystem(liUnit)
      End If

      aoSpec.PassTargets.Add(loNew)
    Next

    AnalysisSettings.Specification.DataSpecifications.Add(aoSpec)

  End Sub

  ''' <summary>
  ''' The flag is set True by a version clear, but each ReadProcessedFile call replaces it. It
  ''' stays False when no reader for the imported files is obtained.
  ''' </summary>
  Friend Overrides Function LoadProcessedFiles(aoReader As IProjectReader2, asSourcePath As String, aoServers As ServerCollection) As Boolean

    Dim lbDataRemoved As Boolean
    Dim liRawDataCount As Integer
    Dim liAutoTypeCount As Integer
    Dim loRawFileReader As DataFileReaderBase = Nothing
    Dim loReprocReader As DataFileReaderBase = Nothing

    'if the PostProcessor version is too low, clear everything 
    If cPostProcessorVersion > ProcessedFiles.PostProcessorVersion.GetValue Then
      ' A stored post-processor version below cPostProcessorVersion drops everything. The reader
      ' stays Nothing, so no further checks or reads happen.
      ProcessedFiles.Clear()

      lbDataRemoved = True

      'no import check required here due to 1.) the above removing everything and flag 2.) this check was made in InitializeFileInfo to allow for project merge
    Else
      'check for files added externally
      Dim lsSourcePath As String = asSourcePath & "Processed Files"

      ' asSourcePath must end with a separator, since the folder name is appended by
      ' concatenation. Only files missing locally are copied; an existing local file of the same
      ' name is kept.
      For Each lsFile As String In aoReader.GetFiles(lsSourcePath)

        'get the local path for the file
        Dim lsLocalPath As String
        lsLocalPath = System.IO.Path.Combine(WorkingPath, "Processed Files", System.IO.Path.GetFileName(lsFile))

        'check if it is already local
        If Not File.Exists(lsLocalPath) Then
          'copy the file
          Using loFile As New FileStream(lsLocalPath, FileMode.Create),
                loStream As Stream = aoReader.OpenStream(lsFile)

            loStream.CopyTo(loFile)
          End Using
        End If
      Next lsFile

      'now open the processed files
      ' - first, determine root importer and processor versions
      ' - if root data needs to be triggered, rebuild all files; otherwise, rebuild only outdated files

      Dim loRawFileSettings As List(Of FileSourceSettings) = ImportedFiles.CreateSettings(ImportedFilesPath)

      'case of the root file removed or suppressed
      'this happens with the post-cal sub-project when there are no post-cals
      'determine the versions and reimport if necessary, which will throw the file and remove from processed queue
      If loRawFileSettings.Count > 0 Then
        'get root from cache
        Using loFileSources As New FileSourceManagerDataFile(loRawFileSettings, Workspace.TempPath, aoServers)

          'load the file type; do not read columns
          loFileSources.DetermineFileTypes()
          ' These counts decide which version family is checked below: raw-data importer and
          ' processor, or all-passes.
          liRawDataCount = loFileSources.FileTypeCount(Category, eCoverageType.RawData)
          liAutoTypeCount = loFileSources.FileTypeCount(Category, eCoverageType.AllPasses)

          ' Only the first imported source's reader supplies the versions for the whole project.
          loRawFileReader = TryCast(loFileSources.CreateReader(0), DataFileReaderBase)
        End Using
      End If
    End If

    If loRawFileReader IsNot Nothing Then

      'check raw data version     
      If liRawDataCount > 0 Then
        ' A newer raw importer or processor clears everything. Raw data takes precedence, so
        ' all-pass versions are not checked when any raw data exists.
        If loRawFileReader.RawVersion > ProcessedFiles.RDImporterVersion.GetValue OrElse
           loRawFileReader.RawProcessorVersionIC > ProcessedFiles.RDProcessorVersion.GetValue Then
          ProcessedFiles.Clear()

          lbDataRemoved = True
        End If

      ElseIf liAutoTypeCount > 0 Then
        'only check all-pass things if no real raw data
        'check all-passes Ver
        If loRawFileReader.AllPassesVersion > ProcessedFiles.APImporterVersion.GetValue Then
          'clear processed files
          ProcessedFiles.Clear()

          lbDataRemoved = True
        Else

          'check all-passes processor
          If loRawFileReader.AllPassesProcessorVersion > ProcessedFiles.APProcessorVersion.GetValue Then
            ' A newer all-passes processor keeps the files but hands this reader to
            ' ReadProcessedFile, so they are rebuilt.
            loReprocReader = loRawFileReader
          End If
        End If
      End If

      'read any aucillary/post processed data
      'saving this for potential per file or group actions
      If ProcessedFiles.Filenames.Count > 0 Then
        For Each lsFile As String In ProcessedFiles.Filenames
          ' Each read replaces the flag; a False read stops the loop and becomes the return
          ' value.
          lbDataRemoved = ReadProcessedFile(aoReader, lsFile, loReprocReader)

          'if something was thrown, then bail.
          If Not lbDataRemoved Then
            Exit For
          End If
        Next lsFile
      End If
    End If

    Return lbDataRemoved

  End Function

  Protected Overrides Sub UpdateFileVersions(aoReader As DataFileReaderBase)

    'always set versions because a fresh project will not have them set

    ProcessedFiles.RDImporterVersion.SetValue(aoReader.RawVersion)
    ProcessedFiles.RDProcessorVersion.SetValue(aoReader.RawProcessorVersionIC)
    ' The two constants are stored alongside the reader's versions, so the next load compares
    ' against exactly these values.
    ProcessedFiles.APCreatorVersion.SetValue(cAPCreatorVersion)
    ProcessedFiles.APImporterVersion.SetValue(aoReader.AllPassesVersion)
    ProcessedFiles.APProcessorVersion.SetValue(aoReader.AllPassesProcessorVersion)
    ProcessedFiles.PostProcessorVersion.SetValue(cPostProcessorVersion)

  End Sub

  ''' <summary>
  ''' The first file, and any AreaTotal coverage file, is always accepted. Any other file is
  ''' rejected when it brings an ICMV source that no processed file has while some processed file
  ''' carries a different one.
  ''' </summary>
  Protected Overrides Function IsFileCompatible(aoFile As DataFile) As Boolean

    'if there are no files, this file will be imported and so it defines the file requirements
    If ProcessedFiles.Count = 0 OrElse aoFile.CoverageType.GetValue = eCoverageType.AreaTotal Then
      Return True
    End If

    'set to false and prove compatible via comparing file sets or geometry
    Dim lbCompare As Boolean

    Dim liCheckedDataSource As eDataSource = aoFile.FindIcmvDataSource
    If liCheckedDataSource = eDataSource.Undefined Then
      lbCompare = True
    Else

      'does the first file with this data already exist
      If ProcessedFiles.Any(Function(item As DataFile) item.FindIcmvDataSource = liCheckedDataSource) Then
        lbCompare = True
      Else 'check for lack of known data; may need another layer of data
        If ProcessedFiles.All(Function(item As DataFile) item.FindIcmvDataSource = eDataSource.Undefined) Then
          lbCompare = True
        End If
      End If
    End If

    If lbCompare Then

      ' Only the first processed file is compared. Sample length and width must match within
      ' 0.001 ft; for example, 3.2808 and 3.2812 ft differ by 0.0004 and pass.
      Dim loCompare As DataFile = ProcessedFiles(0)

      'check that headers match
      If Math.Abs(aoFile.SampleLength.GetValue(eUnit.Length_ft) - loCompare.SampleLength.GetValue(eUnit.Length_ft)) < 0.001F AndAlso
         Math.Abs(aoFile.SampleWidth.GetValue(eUnit.Length_ft) - loCompare.SampleWidth.GetValue(eUnit.Length_ft)) < 0.001F Then

        'if getting to this point, the sample lengths are compatible and we only need to compare
        'the data already in the file collection - but i see no need for anything additional; comparing
        'one file should be sufficient

        Return True

      End If
    End If

    Return False

  End Function

  ''' <summary>
  ''' True when any file's view holds the measurement. For a percent-change measurement, any file
  ''' whose view holds the base source also counts.
  ''' </summary>
  Public Overrides Function CanContain(aiMeasurement As eDataSource) As Boolean

    'iterate over all files - return true is any can contain the datasource
    For Each loFile As DataFile In ProcessedFiles

      'is the file base data contained
      Dim loView As MachineDataView = ObtainDataView(loFile.CoverageType.GetValue)

      If loView IsNot Nothing Then

        If loView.HasData(aiMeasurement) Then
          Return True
        End If

        If DataSourceType.IcmvPercentChangeSources.Contains(aiMeasurement) Then
          Dim liRequirement As eDataSource = IcmvPercentChangeRequirement(aiMeasurement)
          If loView.HasData(liRequirement) Then
            Return True
          End If
        End If
      End If

    Next loFile

    Return False
  End Function

  ''' <summary>
  ''' Maps each percent-change source to its base ICMV source; anything unlisted gives Undefined.
  ''' A new entry in IcmvPercentChangeSources needs a case here.
  ''' </summary>
  Private Shared Function IcmvPercentChangeRequirement(aItem As eDataSource) As eDataSource

    Select Case aItem

      Case eDataSource.PctEVS1
        Return eDataSource.EVS1

      Case eDataSource.PctEVS3
        Return eDataSource.EVS3

      Case eDataSource.PctEVS4
        Return eDataSource.EVS4

      Case eDataSource.PctEVS5
        Return eDataSource.EVS5

      Case eDataSource.PctEVS6
        Return eDataSource.EVS6

      Case eDataSource.PctEVS_Modulus_2
        Return eDataSource.EVS_Modulus_2

      Case eDataSource.PctPtf
        Return eDataSource.PTF

      Case eDataSource.PctCmv
        Return eDataSource.CMV

      Case eDataSource.PctEVS2
        Return eDataSource.EVS2

      Case eDataSource.PctKbi
        Return eDataSource.KBI

      Case eDataSource.PctMdp
        Return eDataSource.MDP

      Case eDataSource.PctEvib
        Return eDataSource.Evib

      Case eDataSource.PctCcv
        Return eDataSource.CCV

      Case eDataSource.PctOmega
        Return eDataSource.Omega

      Case eDataSource.PctSpotDensity
        Return eDataSource.SpotDensity

      Case eDataSource.PctRollerFrequency
        Return eDataSource.RollerFrequency

      Case eDataSource.PctKs
        Return eDataSource.Ks

      Case Else

        Return eDataSource.Undefined

    End Select

  End Function

End Class
