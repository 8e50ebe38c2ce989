Imports System.Globalization
Imports System.IO
Imports LORDATIX.Units
Imports Norrilia.Readers
Imports Xunit

''' <summary>Bomag and PLN cases, run through the same helpers as the sample imports.</summary>
Partial Public Class ReaderImportTests

    ''' <summary>A gridded Bomag export covers the drum's width, as entered in the import settings (2 m).</summary>
    <Fact>
    Public Sub BomagGriddedFileTakesTheDrumWidthAsSampleWidth()
        AssertImported(Import(Copy("roller.csva", "roller.csva")), eMachineCategory.Compactor, eCoverageType.AllPasses, 2, eDataSource.BomagIcmv, eUnit.None, 70.0F,
                       Sub(f) Assert.Equal(2.0F, f.SampleWidth.GetValue(eUnit.Meter), 3))
    End Sub

    ''' <summary>A row with the standstill direction 0 keeps its place: the later rows keep their own directions.</summary>
    <Fact>
    Public Sub BomagStandstillRowKeepsTheDirectionsInLine()
        Dim sFile As String = Path.Combine(mTemp, "standstill.csvr")
        Dim asLines() As String = File.ReadAllLines(Sample("roller.csvr"), Text.Encoding.GetEncoding(1252))
        asLines(3) = asLines(3).Substring(0, asLines(3).Length - 1) & "0"
        asLines(5) = asLines(5).Substring(0, asLines(5).Length - 1) & "2"
        File.WriteAllLines(sFile, asLines, Text.Encoding.GetEncoding(1252))

        AssertImported(Import(sFile), eMachineCategory.Compactor, eCoverageType.RawData, 3, eDataSource.BomagIcmv, eUnit.None, 80.0F,
                       Sub(f)
                           Dim oDirections = DirectCast(f.DataSource(eDataSource.RollerDirection), RollerDirectionArray)
                           Assert.Equal(3, oDirections.Length)
                           Assert.Equal(eRollerDirection.Forward, oDirections.GetValue(1))
                           Assert.Equal(eRollerDirection.Reverse, oDirections.GetValue(2))
                       End Sub)
    End Sub

    ''' <summary>PLN timestamps are Gregorian whatever the user's calendar, e.g. the Thai Buddhist one.</summary>
    <Fact>
    Public Sub PlnTimesAreReadInTheGregorianCalendar()
        Dim oCulture As CultureInfo = CultureInfo.CurrentCulture
        CultureInfo.CurrentCulture = New CultureInfo("th-TH")
        Try
            AssertImported(Import(Copy("roller.pln", "roller.pln")), eMachineCategory.Compactor, eCoverageType.FinalCoverage, 3, eDataSource.CcvIcmv, eUnit.None, 35.0F,
                           Sub(f) Assert.Equal(New Date(2024, 5, 1, 12, 0, 0), f.Timestamp.GetValue(0)))
        Finally
            CultureInfo.CurrentCulture = oCulture
        End Try
    End Sub

End Class
