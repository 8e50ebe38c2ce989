Imports System.IO
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.Reports
Imports Xunit

Partial Public Class ReportJobTests

    ''' <summary>
    ''' The text export of a thermal profiler (thermal.log: six rows of three sensors reading 150,
    ''' 150.5 and 151 C) holds a temperature column with the readings.
    ''' </summary>
    <Fact>
    Public Sub ThermalExportHoldsTemperatures()
        Using loProject As Project = NewThermalProject()
            Dim loPaver = loProject.MachineProjects(eMachineCategory.Paver)
            Dim lsFile As String = Path.Combine(NewFolder(), "points.txt")
            Dim loView = loPaver.ObtainDataView(eCoverageType.Project, loProject.FilterLibrary.CreateCombinedGroup(loPaver, loProject.SelectedFilterGroup), False, True)
            Assert.True(TextGenerator.Create(loProject, loPaver, loView, lsFile))
            Dim lasLines As String() = File.ReadAllLines(lsFile)
            Dim liColumn As Integer = Array.FindIndex(lasLines(0).Split(ControlChars.Tab), Function(s) s.StartsWith(MachineProject.MeasurementToString(eDataSource.MatTemperature)))
            Assert.Equal({"150.00", "150.50", "151.00"}, lasLines.Skip(1).Take(3).Select(Function(l) l.Split(ControlChars.Tab)(liColumn)))
        End Using
    End Sub

End Class
