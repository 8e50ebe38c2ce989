Imports System.Threading
Imports LORDATIX.UI.Win
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.Reports
Imports Xunit

''' <summary>Sublot charts of thermal.log's paver.</summary>
Partial Public Class ReportJobTests

    ''' <summary>
    ''' The differentials chart of sublot results whose first result (thermal.log's sublot analysed
    ''' without differential alerts) has no differentials and whose second (the sublot of
    ''' ExcelDrsTsiOfEmptyGroup) has: the Y axis takes the second one's differential unit.
    ''' </summary>
    <Fact>
    Public Sub DifferentialsChartTakesItsUnitFromAResultWithDifferentials()
        Using loPlain As Project = NewThermalProject(), loProject = AnalyseEmptyGroup("thermal.log", eMachineCategory.Paver, AddressOf SetUpDrsTsi)
            loPlain.MachineProjects(eMachineCategory.Paver).AnalysisSettings.IncludeSublots.SetValue(True)
            Assert.Equal(eAnalysisStatus.Success, New ProjectAnalyzer().Analyze(loPlain, CancellationToken.None).Status)
            Dim loPaver = loProject.MachineProjects(eMachineCategory.Paver)
            Dim loWith = loPaver.Analyses.Values.Single().Sublots.Values.Single().Analyses.Values.Single().Single()
            Dim loResults As New AnalysisResultsCollection From {loPlain.MachineProjects(eMachineCategory.Paver).Analyses.Values.Single().Sublots.Values.Single().Analyses.Values.Single().Single(), loWith}
            Assert.Null(loResults(0).Differentials)
            Dim loSpec As DataSpecTemperature = Nothing
            Assert.True(loPaver.AnalysisSettings.Specification.TryGetValue(Of DataSpecTemperature)(eDataSource.Temperature, loSpec))
            Using loChart As New ChartEx()
                DifferentialReports.DrawDifferentials(loChart, loResults, loPaver.AnalysisSettings.SublotLength, loSpec.DifferentialThresholds)
                Assert.Equal(Norrilia.Languages.Strings.Differential & loWith.Differentials.DifferentialValue.NumericInfo.Unit.ToString(LORDATIX.Units.UnitFormat.SymbolInParentheses), loChart.ChartArea.AxisY.Text)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The sublot of ExcelDrsTsiOfEmptyGroup, its differential category then removed from the enabled
    ''' acceptance thresholds: its lot table and its all-sublots DRS row are built with a blank category.
    ''' </summary>
    <Fact>
    Public Sub LotTableLeavesACategoryNotInTheAcceptanceBlank()
        Using loProject = AnalyseEmptyGroup("thermal.log", eMachineCategory.Paver, AddressOf SetUpDrsTsi)
            Dim loPaver = loProject.MachineProjects(eMachineCategory.Paver)
            Dim loLot = loPaver.Analyses.Values.Single().Sublots.Values.Single().Analyses.Values.Single().Single().Differentials
            Dim loSpec As DataSpecTemperature = Nothing
            Assert.True(loPaver.AnalysisSettings.Specification.TryGetValue(Of DataSpecTemperature)(eDataSource.Temperature, loSpec))
            Assert.True(loSpec.DifferentialThresholds.Remove(loSpec.DifferentialThresholds.ItemByKey(loLot.CategoryKey.GetValue)))
            Using loTable = DifferentialReports.LotToTable(loLot, loSpec.DifferentialThresholds, loSpec.DifferentialPricing)
                Assert.Equal(Norrilia.Languages.Strings.Category, loTable.Rows(3)(0))
                Assert.True(loTable.Rows(3).IsNull(1))
            End Using
            Assert.True(String.IsNullOrEmpty(New SublotDrs("", "", loLot, loSpec.DifferentialThresholds).DrsCategory))
        End Using
    End Sub

End Class
