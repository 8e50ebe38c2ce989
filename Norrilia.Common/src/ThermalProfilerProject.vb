' Sets up a machine project for thermal profiling and decides, when a project is reopened, whether
' its processed files can be kept. The constructor fixes the allowed data sources and default
' analysis settings. LoadProcessedFiles compares stored versions with the post-processor constant
' and the importer's versions, clears the files or passes the reader on for reprocessing, copies
' processed files into the working folder and reads them. UpdateFileVersions stores the versions
' those checks compare against.
Imports System.IO
Imports LORDATIX.Collections
Imports LORDATIX.Properties
Imports LORDATIX.Extensions.Collections.Generic.ImmutableArrayExtensions
Imports Norrilia.Readers

Public Class ThermalProfilerProject
    Inherits MachineProject

#Region " Constants "
    Private Const cPostProcessorVersionThermal As Integer = 10
#End Region

#Region " Constructors "
    Friend Sub New(asParentWorkingPath As String, aoSharedLookupTables As LookupTables, aoDefaultLegends As DataLegendCollection, asKey As String)
        MyBase.New(asParentWorkingPath, aoSharedLookupTables, aoDefaultLegends, eMachineCategory.C532, asKey)

        'Project initial settings
        Me.AllowedDataSources = New List(Of eDataSource) From {eDataSource.RawData, eDataSource.PavementTemperature}.AsReadOnly
        ' The measurements start as exactly the allowed sources, raw data and pavement
        ' temperature.
        Me.AnalysisSettings.Measurements.SetValues(Me.AllowedDataSources.ToArray)

        'Project initial settings
        Me.AnalysisSettings.SublotLength.SetValue(150.0, LORDATIX.Units.eUnit.uFeet)

        ' The raw-data spec is built with quality control and set to the project's current units;
        ' the temperature spec is added as constructed.
        Dim loSpec As New DataSpec(eDataSource.RawData, True)
        loSpec.SetUnitSystem(Me.CurrentUnits)
        Me.AnalysisSettings.Specification.DataSpecifications.Add(loSpec)
        Me.AnalysisSettings.Specification.DataSpecifications.Add(New DataSpecTemperature)
    End Sub
#End Region

#Region " Methods "
    Friend Overrides Function LoadProcessedFiles(ByVal aoReader As IProjectReader2, ByVal asSourcePath As String, ByVal aoServers As ServerCollection) As Boolean
        Dim lbImporterIssue As Boolean
        Dim loRDReader As Norrilia.Readers.DataFileReaderBase = Nothing
        Dim loRDProcessor As DataFileReaderBase = Nothing
        Dim lsSourcePath As String

        ' A stored post-processor version below the constant, for example 9 against 10, discards
        ' the processed files.
        If cPostProcessorVersionThermal > Me.ProcessedFiles.PostProcessorVersion.GetValue Then
            'Incompatible project then
            Me.ProcessedFiles.Clear()
        End If

        'Get reader for imported files
        Dim loSettings = Me.ImportedFiles.CreateSettings(Me.ImportedFilesPath)
        ' Only the first reader from the imported-file settings is used for the version checks;
        ' with no settings loRDReader stays Nothing and the method returns False.
        If loSettings.Count > 0 Then
            Using loSourceManager As New Readers.FileSourceManagerDataFile(loSettings, Workspace.TempPath, aoServers)

                loSourceManager.DetermineFileTypes()

                loRDReader = TryCast(loSourceManager.CreateReader(0), Readers.DataFileReaderBase)
            End Using
        End If

        If loRDReader IsNot Nothing Then
            'Check if Importer has a new version
            If loRDReader.RawVersion > Me.ProcessedFiles.RDImporterVersion.GetValue Then
                'There is a newer version of the importer used on this data.  Clear out the file collections so
                'they will be parsed again with the new version.
                Me.ProcessedFiles.Clear()
                lbImporterIssue = True
            ElseIf loRDReader.RawProcessorVersion > Me.ProcessedFiles.RDProcessorVersion.GetValue Then
                ' A newer processor version only hands this reader to ReadProcessedFile; otherwise
                ' it receives Nothing.
                loRDProcessor = loRDReader
            End If

            'Copy processed files
            If Me.ProcessedFiles.Filenames.Count > 0 Then
                ' The path is built by plain concatenation, so asSourcePath must end in a
                ' separator, as in Proj\ giving Proj\Processed Files.
                lsSourcePath = asSourcePath & "Processed Files"
                For Each lsSourceFile In aoReader.GetFiles(lsSourcePath)
                    Dim lsDestinationFile As String

                    'Only copy file if it doesn't already exist.
                    lsDestinationFile = Path.Combine(Me.WorkingPath, "Processed Files", Path.GetFileName(lsSourceFile))
                    ' Files already in the working folder are left as they are, not overwritten.
                    If Not File.Exists(lsDestinationFile) Then
                        Using loDestination As New FileStream(lsDestinationFile, FileMode.Create)
                            Using loSource As IO.Stream = aoReader.OpenStream(lsSourceFile)
                                loSource.CopyTo(loDestination)
                            End Using
                        End Using
                    End If
                Next
            End If

            'Read
            For Each lsFile In Me.ProcessedFiles.Filenames
                ' The loop stops at the first file for which ReadProcessedFile returns False, and
                ' the flag keeps the last result.
                lbImporterIssue = Me.ReadProcessedFile(aoReader, lsFile, loRDProcessor)
                If Not lbImporterIssue Then Exit For
            Next

            If lbImporterIssue Then
                Dim liNumAdded As Integer = Me.ImportedFiles.Sum(Function(item) item.NumAdded)
                If lbImporterIssue Then
                    ' When the sum of NumAdded over imported files differs from the total
                    ' timestamp count across processed files, the processed files are cleared.
                    If liNumAdded <> Me.ProcessedFiles.Sum(Function(item) item.Timestamp.Length) Then Me.ProcessedFiles.Clear()
                End If
            End If
        End If

        Return lbImporterIssue
    End Function

    Protected Overrides Sub UpdateFileVersions(aoReader As Readers.DataFileReaderBase)
        If aoReader Is Nothing Then Throw New ArgumentNullException(NameOf(aoReader))

        ' Storing these lets the next LoadProcessedFiles find no newer importer or processor
        ' version.
        Me.ProcessedFiles.RDImporterVersion.SetValue(aoReader.RawVersion)
        Me.ProcessedFiles.RDProcessorVersion.SetValue(aoReader.RawProcessorVersion)
        Me.ProcessedFiles.PostProcessorVersion.SetValue(cPostProcessorVersionThermal)
    End Sub

    Protected Overrides Function IsFileCompatible(ByVal aoFile As Readers.DataFile) As Boolean
        If aoFile Is Nothing Then Throw New ArgumentNullException(NameOf(aoFile))

        ' Every non-null file is accepted.
        Return True
    End Function

#End Region

End Class
