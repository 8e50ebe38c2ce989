Imports System.IO
Imports System.Threading
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.Reports
Imports Norrilia.WPFContent
Imports Xunit

''' <summary>A paver set up for analysis on its setup screen, and its PDF.</summary>
Partial Public Class ReportJobTests

    ''' <summary>
    ''' thermal.log (six rows of three sensors reading 150, 150.5 and 151 C) in a new project with one
    ''' operation filter. As ucAnalysisSetup does through AnalysisMachineSetupVM: sublots on, the
    ''' paver's one source (hidden there) already ticked, applied; the settings keep their measurements and are valid, the
    ''' analysis runs, and the PDF's sublot details give the sublot's temperature statistics.
    ''' </summary>
    <Fact>
    Public Sub PaverSetUpOnItsScreenReportsSublotDetails()
        Using loProject As Project = NewThermalProject()
            Dim loPaver = loProject.MachineProjects(eMachineCategory.Paver)

            Dim loSetup As New AnalysisMachineSetupVM(loPaver) With {.AllowSublots = True}
            Assert.Contains(loSetup.MeasurementList, Function(item) item.Value = eDataSource.PavementTemperature AndAlso item.Checked)
            Assert.True(Assert.Single(loSetup.DataSourceList).Checked)
            loSetup.UpdateModel()
            Assert.True(loPaver.AnalysisSettings.Measurements.Contains(eDataSource.PavementTemperature))
            Assert.True(loPaver.AnalysisSettings.IsValid.GetValue())
            Assert.Equal(eAnalysisStatus.Success, New ProjectAnalyzer().Analyze(loProject, CancellationToken.None).Status)

            Dim lsFolder As String = NewFolder()
            Dim loSettings = Settings(eReportType.PDF, loProject, eCoverageType.Project, eDataSource.PavementTemperature)
            loSettings.IncludeSublotDetails.SetValue(True)
            Using loGenerator As New PDFGenerator()
                Assert.True(loGenerator.Create(loProject, loPaver, lsFolder, loSettings))
            End Using
            Dim lsText As String = PdfText(Directory.GetFiles(lsFolder, "*.pdf").Single())
            Dim loSublot = loPaver.Analyses.Values.Single().Sublots.Values.Single().Analyses.Values.Single().Single()
            Assert.Contains(Norrilia.Languages.Strings.SublotDetailedResults & " ", lsText)
            Assert.Contains(" " & loSublot.Statistics.Mean.ToString() & " ", lsText.Substring(lsText.IndexOf(Norrilia.Languages.Strings.SublotDetailedResults)))
        End Using
    End Sub

End Class
