Imports System.IO
Imports System.Linq
Imports Norrilia.Common
Imports Norrilia.WPFContent
Imports Xunit

''' <summary>
''' The plain logic of the WPF content's view-models (no WPF type is touched, so it runs under Mono).
''' </summary>
Public Class ViewModelTests

    ''' <summary>The filter group manager's "(None)" page: a named group reaches the project library on commit, once.</summary>
    <Fact>
    Public Sub NamedFilterGroupIsAddedToTheProjectLibraryOnce()
        Using loWorkspace As New Workspace(), loProject As New Project()
            Dim loPage As New FilterNameTemplateNoneVM(loProject) With {.GroupName = "Lift 1"}
            Assert.True(loPage.AddFilter_CanExecute())
            loPage.AddFilter_Execute()
            Assert.DoesNotContain(loProject.FilterLibrary.Groups, Function(item) item.Name = "Lift 1")
            loPage.CommitChanges()
            Assert.Single(loProject.FilterLibrary.Groups, Function(item) item.Name = "Lift 1")

            Dim loAgain As New FilterNameTemplateNoneVM(loProject) With {.GroupName = "Lift 1"}
            Assert.False(loAgain.AddFilter_CanExecute())
        End Using
    End Sub

    ''' <summary>Options, filter naming templates: the exported templates import again as templates of the same names.</summary>
    <Fact>
    Public Sub FilterNamingTemplatesExportAndImportBack()
        Using New Workspace()
            Dim lsFile As String = Path.GetTempFileName()
            Try
                Dim loVM As New FilterNamingTemplatesVM()
                Dim loNames As List(Of String) = loVM.TemplateListRO.Select(Function(item) item.Name).ToList()
                Assert.NotEmpty(loNames)
                loVM.Export_Execute(lsFile)
                loVM.TemplateList(0).Name = "Renamed"
                loVM.Import_Execute(lsFile)
                Assert.Equal(loNames, loVM.TemplateListRO.Skip(loNames.Count).Select(Function(item) item.Name))
                Assert.Equal("Renamed", loVM.TemplateListRO(0).Name)
            Finally
                File.Delete(lsFile)
            End Try
        End Using
    End Sub

End Class
