Imports System.IO
Imports LORDATIX.Units
Imports Norrilia.Readers
Imports Xunit

''' <summary>Dynapac files without compaction meter data.</summary>
Partial Public Class ReaderImportTests

    ''' <summary>Writes a copy of a sample whose lines aoChange edits.</summary>
    Private Function Changed(asName As String, aoChange As Action(Of List(Of String))) As String
        Dim oLines As New List(Of String)(File.ReadAllLines(Sample(asName)))
        aoChange(oLines)
        Dim sFile As String = Path.Combine(mTemp, asName)
        File.WriteAllLines(sFile, oLines)
        Return sFile
    End Function

    ''' <summary>A roller without compaction meter: no "Compaction Meter data:" header, or no column of that name.</summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub DynapacFileWithoutCompactionMeterColumnImports(abNoHeader As Boolean)
        Dim sFile As String = Changed("passes.txt",
            Sub(l)
                If abNoHeader Then
                    l.RemoveRange(l.IndexOf("Compaction Meter data:"), 2)
                Else
                    l(l.IndexOf("Begin of data") - 1) = l(l.IndexOf("Begin of data") - 1).Replace(",CMV", ",Other")
                End If
            End Sub)
        AssertImported(Import(sFile), eMachineCategory.Compactor, eCoverageType.AllPasses, 2, eDataSource.IcmvSpeed, eUnit.KilometerPerHour, 3.5F)
    End Sub

End Class
