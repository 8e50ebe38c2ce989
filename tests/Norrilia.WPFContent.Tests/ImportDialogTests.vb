Imports System.IO
Imports System.Linq
Imports Norrilia.Common
Imports Norrilia.WPFContent
Imports Xunit

''' <summary>
''' The import steps of the option dialogs (plain logic, no WPF type).
''' </summary>
Public Class ImportDialogTests

    ''' <summary>
    ''' Options, spot test types: a file written as Export writes it is read as Import reads it, with
    ''' every set and its types (the view-model itself holds WPF types, so its file steps are called).
    ''' </summary>
    <Fact>
    Public Sub SpotTestTypesExportAndImportBack()
        Dim lsFile As String = Path.GetTempFileName()
        Try
            Dim loModel As New SpotTestTypeManager()
            loModel.CreateDefaults()
            SpotTestTypesVM.Write(loModel, lsFile)

            Dim loImported As SpotTestTypeManager = SpotTestTypesVM.Read(lsFile)
            Assert.Equal(loModel.DefaultKey, loImported.DefaultKey)
            Assert.Equal(loModel.Select(Function(item) item.Key), loImported.Select(Function(item) item.Key))
            Assert.Equal(loModel.Select(Function(item) item.Name), loImported.Select(Function(item) item.Name))
            Assert.Equal(loModel.Select(Function(item) item.Items.Count), loImported.Select(Function(item) item.Items.Count))
        Finally
            File.Delete(lsFile)
        End Try
    End Sub

End Class
