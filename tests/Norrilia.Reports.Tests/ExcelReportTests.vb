Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports NPOI.XSSF.UserModel
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.Reports
Imports Xunit

''' <summary>Report jobs on the unsaved working group of a new project, the "(Empty group)" with key "".</summary>
Partial Public Class ReportJobTests

    ''' <summary>
    ''' Imports the sample into a new project, puts an operation filter over all designs into the
    ''' working group as the filter screens do, lets aoSetup set the machine's analysis and analyses it.
    ''' </summary>
    Private Shared Function AnalyseEmptyGroup(asFile As String, aiCategory As eMachineCategory, aoSetup As Action(Of MachineProject, OperationFilter), Optional afDrumWidth As Single = 0) As Project
        Dim loProject As New Project()
        Assert.Equal(OpenProjectResult.Success, loProject.Open(String.Empty))
        Using loManager As New FileSourceManagerDataFile({Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", asFile)}, Workspace.TempPath, loProject.Servers)
            Dim loInit As FileInitialization = Nothing
            If afDrumWidth > 0 Then
                loManager.DetermineFileTypes()
                loInit = DirectCast(loManager.CreateReader(0), DataFileReaderBase).CreateImportSettings(loManager, loManager.FileSources(0))
                loInit.DrumWidth.SetValue(afDrumWidth, LORDATIX.Units.eUnit.Meter)
            End If
            Assert.Equal(eFileImportResult.Success, loProject.AddFiles(loManager, loInit, CancellationToken.None).Single().Result)
        End Using
        Dim loFilter = AddDesignsFilter(loProject)
        aoSetup(loProject.MachineProjects(aiCategory), loFilter)
        loProject.ProjectAnalysisSettings.UseCurrentSelections.SetValue(True)
        loProject.ProjectAnalysisSettings.SelectedMachines.SetValues({CInt(aiCategory)})
        Assert.Equal(eAnalysisStatus.Success, New ProjectAnalyzer().Analyze(loProject, CancellationToken.None).Status)
        Return loProject
    End Function

    ''' <summary>
    ''' thermal.log with sublots, differential alerts and the semivariogram on gives DRS and TSI
    ''' results; the Excel report with sublot details then looks the analysis's group up for the
    ''' lift and data lot workbooks (none is made for the empty group) and completes.
    ''' </summary>
    <Fact>
    Public Sub ExcelDrsTsiOfEmptyGroup()
        Using loProject = AnalyseEmptyGroup("thermal.log", eMachineCategory.Paver, AddressOf SetUpDrsTsi)
            Dim loPaver = loProject.MachineProjects(eMachineCategory.Paver)
            Assert.True(loPaver.Analyses.Values.Single().HasDrsResults() AndAlso loPaver.Analyses.Values.Single().HasTsiResults())
            Dim loSettings = Settings(eReportType.Excel, loProject, eCoverageType.Project, eDataSource.Temperature)
            loSettings.IncludeSublotDetails.SetValue(True)
            Assert.True(ExcelGenerator.Create(loProject, loPaver, NewFolder(), loSettings))
        End Using
    End Sub

    ''' <summary>
    ''' The paver of ExcelDrsTsiOfEmptyGroup. Quality Control (QCSublotsVM) offers the differential chart when
    ''' its sublot lookup finds differentials, which its chart (QualityControlCharts) then reads; the data-lot
    ''' temperature page gets its TSI chart and its IC tab from its lookups. Both pages hold WPF types, which
    ''' Mono lacks, so their lookups are made here as they make them.
    ''' </summary>
    <Fact>
    Public Sub PaverQualityControlAndDataLotLookupsFindItsResults()
        Using loProject = AnalyseEmptyGroup("thermal.log", eMachineCategory.Paver, AddressOf SetUpDrsTsi)
            Dim loAnalysis = loProject.MachineProjects(eMachineCategory.Paver).Analyses.Values.Single()
            Dim loSublots = loAnalysis.Sublots.Values.Single()
            Dim loResults As AnalysisResultsCollection = Nothing
            If Not loSublots.TryGetAnalysis(eCoverageType.Large, eDataSource.TemperatureProbe, loResults) Then loSublots.TryGetAnalysis(eCoverageType.Sublot, eDataSource.TemperatureProbe, loResults)
            Assert.Contains(loResults, Function(item) item.Differentials IsNot Nothing)
            If Not loSublots.TryGetAnalysis(eCoverageType.eEntire, eDataSource.SurfaceTemperature, loResults) Then Assert.True(loSublots.TryGetAnalysis(eCoverageType.eDevice, eDataSource.SurfaceTemperature, loResults))
            Assert.True(loSublots.TryGetAnalysis(eCoverageType.Temperature, eDataSource.All, loResults))
            Assert.Contains(loResults, Function(item) item.TransverseSemivariogram IsNot Nothing)
            Assert.NotNull(loAnalysis.OverallResults.GetItem(eCoverageType.PassCount, eDataSource.All))
        End Using
    End Sub

    ''' <summary>
    ''' grid.csv (four all-pass cells along 3 m, CCV 20..50) analysed over its final coverage with 1 m sublots: the sublot
    ''' summary (DetailsToTable, as AnalysisSublotsAllDataVM fills it) has its CCV column.
    ''' </summary>
    <Fact>
    Public Sub RollerSublotSummaryHasItsCcvColumn()
        Using loProject = AnalyseEmptyGroup("grid.csv", eMachineCategory.Compactor,
                Sub(aoRoller, aoFilter)
                    aoRoller.AnalysisSettings.Coverages.SetValues({eCoverageType.FullCoverage})
                    aoRoller.AnalysisSettings.Measurements.SetValues({eDataSource.CCV})
                    aoRoller.AnalysisSettings.IncludeSublots.SetValue(True)
                    aoRoller.AnalysisSettings.SublotLength.SetValue(1.0F, LORDATIX.Units.eUnit.Meter)
                End Sub)
            Dim loRoller = loProject.MachineProjects(eMachineCategory.Compactor)
            Using loTable As New DataTable
                Assert.True(SublotReports.DetailsToTable(loRoller, loRoller.Analyses.Values.Single().Sublots.Values.Single(), loTable, True))
                Assert.Contains(loTable.Columns.Cast(Of DataColumn)(), Function(c) c.Caption.StartsWith(MachineProject.MeasurementToString(eDataSource.CCV), StringComparison.Ordinal))
            End Using
        End Using
    End Sub

    ''' <summary>Sublots, the semivariogram and differential alerts on: the paver's analyses give DRS and TSI results.</summary>
    Private Shared Sub SetUpDrsTsi(aoPaver As MachineProject, aoFilter As OperationFilter)
        Dim loSpec As DataSpecTemperature = Nothing
        aoPaver.AnalysisSettings.IncludeSublots.SetValue(True)
        aoPaver.AnalysisSettings.IncludeSVG.SetValue(True)
        Assert.True(aoPaver.AnalysisSettings.Specification.TryGetValue(Of DataSpecTemperature)(eDataSource.Temperature, loSpec))
        loSpec.DifferentialThresholds.IsEnabled.SetValue(True)
    End Sub

    ''' <summary>
    ''' As ExcelDrsTsiOfEmptyGroup, with the empty group analysed beside an AASHTO lift group ("Add
    ''' data lot", given the working group's operation filter) or data-lot group ("Add daily filter"):
    ''' the Excel report completes, and the Lift or Data Lot workbook's differential sheet holds the group's row.
    ''' </summary>
    <Theory>
    <InlineData(False, " - Lift - ")>
    <InlineData(True, " - Data Lot - ")>
    Public Sub ExcelLiftAndDataLotBesideEmptyGroup(abDataLot As Boolean, asWorkbook As String)
        ' Their pricing headers take the currency of the culture's region, which the invariant culture has not.
        Dim loCulture = CultureInfo.CurrentCulture
        CultureInfo.CurrentCulture = New CultureInfo("en-US")
        Using loProject = AnalyseEmptyGroup("thermal.log", eMachineCategory.Paver, AddressOf SetUpDrsTsi)
            Dim loTemplate = DirectCast(loProject.FilterLibrary.GroupGenerators.Item("2"), FilterNameTemplateAASHTO)
            Dim loGroup As FilterGroup
            If abDataLot Then
                Dim loFilters As New FilterLibraryCollection(loProject.FilterLibrary)
                loFilters.Add(eMachineCategory.Paver, loProject.MachineProjects(eMachineCategory.Paver).FilterLibrary)
                loGroup = loProject.FilterLibrary.Groups(loTemplate.CreateGroups(loProject, loFilters, New AashtoFilterGroupInfo With {.Number = "7", .Lift = "2", .CenterlineOffset = "R"}))
            Else
                loTemplate.CreateGroups(loProject.FilterLibrary.Groups, New AashtoDataLotInfo With {.RouteName = "12", .Material = "AC"})
                loGroup = loProject.FilterLibrary.Groups.Find("12-AC-L1", "1649ECBF6950445BB3F1F50C257E270C")
                loGroup.OperationFilterKeys.Append(loProject.SelectedFilterGroup.OperationFilterKeys(0))
            End If
            loProject.ProjectAnalysisSettings.UseCurrentSelections.SetValue(False)
            loProject.ProjectAnalysisSettings.UseCustomSelections.SetValue(True)
            loProject.ProjectAnalysisSettings.SelectedFilterGroups.SetValues({"", loGroup.Key})
            Assert.Equal(eAnalysisStatus.Success, New ProjectAnalyzer().Analyze(loProject, CancellationToken.None).Status)
            Dim loSettings = Settings(eReportType.Excel, loProject, eCoverageType.Project, eDataSource.Temperature)
            loSettings.IncludeSublotDetails.SetValue(True)
            Dim lsFolder = NewFolder()
            Assert.True(ExcelGenerator.Create(loProject, loProject.MachineProjects(eMachineCategory.Paver), lsFolder, loSettings))
            Using loBook As New XSSFWorkbook(Directory.GetFiles(lsFolder, "*" & asWorkbook & "*").Single())
                Assert.Equal(loGroup.Name, loBook.GetSheetAt(0).GetRow(1).GetCell(0).StringCellValue)
            End Using
        End Using
        CultureInfo.CurrentCulture = loCulture
    End Sub

    ''' <summary>
    ''' roller3.csvr with a 12-cell inclusion area, as CoverageGoesToPdfAndWorkbook: the coverage pie of the
    ''' pass count legend (levels 8 down to 1 pass, purple to red) colours each pass bin by the level its
    ''' pass count falls in; the no-pass bin has no level.
    ''' </summary>
    <Fact>
    Public Sub CoveragePieSlicesTakeTheirLevelsColours()
        Using loProject = AnalyseEmptyGroup("roller3.csvr", eMachineCategory.Compactor,
                Sub(aoRoller, aoFilter)
                    Dim loArea = aoFilter.LocationFilters.Inclusion()
                    loArea.Source.SetValue(eLocationFilterSource.Custom)
                    For Each laCorner In {({512345.3304, 5399999.868}), ({512346.5496, 5399999.868}), ({512346.5496, 5400000.7824}), ({512345.3304, 5400000.7824})}
                        loArea.AddLocation(laCorner(0), laCorner(1), LORDATIX.GeoFramework.KnownSpatialReferences.FromUTMZoneID(32, LORDATIX.GeoFramework.eHemisphere.North))
                    Next
                    aoRoller.AnalysisSettings.Coverages.SetValues({eCoverageType.FullCoverage})
                    aoRoller.AnalysisSettings.Measurements.SetValues({eDataSource.AllPassesPassCount})
                End Sub, 0.6F)
            Dim loRoller = loProject.MachineProjects(eMachineCategory.Compactor)
            Using loChart As New DXChartEx()
                CoverageReports.DrawPieChart(loChart, loRoller.Analyses.Values.Single().OverallResults.Single().Coverage(String.Empty), loRoller.DataLegends.ItemByType(eDataSource.PassCount), String.Empty)
                Assert.Equal({Color.Purple, Color.Blue, Color.CornflowerBlue, Color.LightBlue, Color.Green, Color.Yellow, Color.Orange, Color.Red, Color.Empty}.Select(Function(c) c.ToArgb()), loChart.Series(0).Points.Select(Function(p) p.Color.ToArgb()))
            End Using
        End Using
    End Sub

End Class
