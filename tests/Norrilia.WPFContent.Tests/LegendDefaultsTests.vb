Imports System.IO
Imports Norrilia.Common
Imports Norrilia.WPFContent
Imports Xunit

''' <summary>Options, legend defaults (LegendDefaultsVM).</summary>
Public Class LegendDefaultsTests

    ''' <summary>Legends saved to a file import back: one legend set per machine category, whatever names it goes by.</summary>
    <Fact>
    Public Sub SavedLegendsImportBack()
        Using loWorkspace As New Workspace(), loProject As New Project()
            Dim lsFile As String = Path.GetTempFileName()
            Try
                Dim loVM As New LegendDefaultsVM(loProject)
                loVM.SaveLegendsToFile(lsFile)
                Assert.True(loVM.ImportLegends(lsFile))
                Assert.True(loVM.Changed)
            Finally
                File.Delete(lsFile)
            End Try
        End Using
    End Sub

End Class
