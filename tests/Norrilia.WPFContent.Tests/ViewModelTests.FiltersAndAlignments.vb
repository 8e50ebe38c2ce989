Imports System.IO
Imports System.Linq
Imports System.Threading
Imports LORDATIX.GeoFramework
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Norrilia.WPFContent
Imports Xunit

''' <summary>
''' View-model steps of the filter, naming-template and alignment screens, as the user takes them.
''' </summary>
Partial Public Class ViewModelTests

    ''' <summary>
    ''' A LandXML road 10 km north with a station equation at 1000 m: the stationing there jumps to
    ''' 50000 and decreases. The labels of that region lie along the road after it starts, beyond
    ''' every label of the first region.
    ''' </summary>
    <Fact>
    Public Sub DecreasingRegionLabelsFollowTheRegionStart()
        Dim lsFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")
        File.WriteAllText(lsFile,
            "<LandXML xmlns=""http://www.landxml.org/schema/LandXML-1.2""><Units><Metric linearUnit=""meter""/></Units><Alignments>" &
            "<Alignment name=""Main"" staStart=""0"" length=""10000"">" &
            "<StaEquation staBack=""1000"" staAhead=""50000"" staInternal=""1000"" staIncrement=""decreasing""/>" &
            "<CoordGeom><Line><Start>5400000 500000</Start><End>5410000 500000</End></Line></CoordGeom>" &
            "</Alignment></Alignments></LandXML>")
        Try
            Using loWorkspace As New Workspace()
                Assert.Equal(OpenProjectResult.Success, loWorkspace.CreateProject())
                Dim loParameters As New AlignmentImportParameters With {.DistanceUnit = eUnit.Meter,
                    .SpatialReference = New SpatialReferenceSystem(KnownSpatialReferences.WebMercator, eUnit.Meter)}
                Dim loResult As New AlignmentImportResult
                Using loManager As New FileSourceManagerAlignment({lsFile})
                    loManager.DetermineFileTypes()
                    CType(loManager.CreateReader(0), AlignmentReaderBase).ImportData(loManager, 0, loParameters, loResult, CancellationToken.None)
                End Using
                loWorkspace.Project.AlignmentFiles.Add(loResult.Alignment)

                Dim loSource As New AlignmentMapSource(loWorkspace.Project.AlignmentFiles.Single(), loWorkspace.Project.StationInterval)
                Dim loFirst = loSource.Stations.Where(Function(item) item.Station < 10000).ToList()
                Dim loSecond = loSource.Stations.Where(Function(item) item.Station >= 10000).ToList()
                Assert.NotEmpty(loFirst)
                Assert.NotEmpty(loSecond)
                Assert.True(loSecond.Min(Function(item) item.Location.Latitude) >= loFirst.Max(Function(item) item.Location.Latitude))
            End Using
        Finally
            File.Delete(lsFile)
        End Try
    End Sub

    ''' <summary>
    ''' Filter review of a machine whose review names the second filter defaults set: opening the
    ''' screen shows that set, and the stored choice stays.
    ''' </summary>
    <Fact>
    Public Sub FilterReviewKeepsTheStoredFilterDefaults()
        Using loWorkspace As New Workspace()
            Dim loSecond As FilterDefaults = ProjectFactory.CreateFilterDefaults(Workspace.Options.CurrentUnits)
            Workspace.Options.FilterDefaults.Add(loSecond.Key, loSecond)
            Try
                Assert.Equal(OpenProjectResult.Success, loWorkspace.CreateProject())
                Using loManager As New FileSourceManagerDataFile({Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "roller.csvr")}, Workspace.TempPath, loWorkspace.Project.Servers)
                    Assert.Equal(eFileImportResult.Success, loWorkspace.Project.AddFiles(loManager, Nothing, CancellationToken.None).Single().Result)
                End Using
                Dim loMachine As MachineProject = loWorkspace.Project.MachineProjects.Single()
                loMachine.FilterReview.FilterDefaultsKey.SetValue(loSecond.Key)

                Dim loVM As New FilterReviewVM(loWorkspace.Project, loMachine)
                loVM.UpdateData()
                Assert.Equal(loSecond.Key, loVM.SelectedFilterDefaults.Value)
                Assert.Equal(loSecond.Key, loMachine.FilterReview.FilterDefaultsKey.GetValue())
            Finally
                Workspace.Options.FilterDefaults.Remove(loSecond.Key)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Options, filter naming templates: a new template becomes the selected one, so Delete removes
    ''' it and not the template selected before.
    ''' </summary>
    <Fact>
    Public Sub NewTemplateIsTheOneDeleted()
        Using New Workspace()
            Dim loVM As New FilterNamingTemplatesVM()
            Dim loOld As TemplateVM = loVM.SelectedTemplate
            Assert.NotNull(loOld)
            loVM.NewTemplate.Execute(Nothing)
            Dim loNew As TemplateVM = loVM.TemplateListRO.Last()
            Assert.Same(loNew, loVM.SelectedTemplate)
            loVM.Delete.Execute(Nothing)
            Assert.DoesNotContain(loNew, loVM.TemplateListRO)
            Assert.Contains(loOld, loVM.TemplateListRO)
        End Using
    End Sub

End Class
