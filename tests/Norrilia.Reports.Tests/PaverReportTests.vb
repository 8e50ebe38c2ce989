Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.Reports
Imports Norrilia.WPFContent
Imports Xunit

''' <summary>A paver set up for analysis on its setup screen, its PDF, and its thermal profile.</summary>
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

    ''' <summary>
    ''' The Thermal Profile page's band for analysed thermal.log (scanners stored as 0, 1 and 2, reading
    ''' 150 to 151 C over 0-5.6 m), built as DrawThermalProfile builds it over 0-6 m in three columns,
    ''' with the legend the page asks for: each scanner's three columns take the 150 C level's colour,
    ''' the two spare columns stay black. DrawThermalProfile takes the WPF chart, whose type does not
    ''' load under Mono, so the band is built by the function it calls.
    ''' </summary>
    <Fact>
    Public Sub ThermalProfileColoursEveryScanner()
        Using loProject As Project = NewThermalProject()
            Dim loPaver = loProject.MachineProjects(eMachineCategory.Paver)
            Assert.Equal(eAnalysisStatus.Success, New ProjectAnalyzer().Analyze(loProject, CancellationToken.None).Status)
            Dim loView = loPaver.ObtainDataView(eCoverageType.Standard, loPaver.Analyses.Values.Single().ModifiedFilterGroup, False, True)
            Dim loLegend = loPaver.DataLegends.ItemByType(eDataSource.ThermalProfileIndex)
            Dim loProfile = GetType(ThermalProfileReports).GetMethod("CreateProfile", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {0.0F, 6.0F, 3, loView, loLegend})
            Dim loLevel As Color = loLegend.Levels.Cast(Of DataLegendLevel)().First(Function(l) l.LowerBound.GetValue(eUnit.Celsius) <= 150.0F).Color.GetValue()
            For liSensor = 0 To 2
                Assert.Equal({loLevel, loLevel, loLevel, Color.Black, Color.Black},
                             Enumerable.Range(0, loProfile.Length).Where(Function(i) loProfile.SensorIndex(i) = liSensor).Select(Function(i) CType(loProfile.Color2(i), Color)))
            Next
        End Using
    End Sub

End Class
