Imports System.IO
Imports System.Linq
Imports System.Threading
Imports LORDATIX.GeoFramework
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.WPFContent
Imports Telerik.Windows.Controls.Map
Imports Xunit

''' <summary>
''' The map's alignment source, built as the map builds it for the alignment checked in its list.
''' </summary>
Public Class AlignmentMapTests

    ''' <summary>
    ''' A .pln file names no coordinate system; imported in Web Mercator, as New Alignments imports it,
    ''' its construction area is drawn with the file's points, unconverted.
    ''' </summary>
    <Fact>
    Public Sub PlnAlignmentInWebMercatorDrawsItsPoints()
        Using loWorkspace As New Workspace()
            Assert.Equal(OpenProjectResult.Success, loWorkspace.CreateProject())
            Dim loParameters As New AlignmentImportParameters With {.DistanceUnit = eUnit.Meter,
                .SpatialReference = New SpatialReferenceSystem(KnownSpatialReferences.WebMercator, eUnit.Meter)}
            Dim loResult As New AlignmentImportResult
            Using loManager As New FileSourceManagerAlignment({Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "road.pln")})
                CType(loManager.CreateReader(0), AlignmentReaderBase).ImportData(loManager, 0, loParameters, loResult, CancellationToken.None)
            End Using
            loWorkspace.Project.AlignmentFiles.Add(loResult.Alignment)

            Dim loSource As New AlignmentMapSource(loWorkspace.Project.AlignmentFiles.Single(), loWorkspace.Project.StationInterval)
            Dim loLine = Assert.IsType(Of PolylineData)(Assert.Single(loSource.Alignment))
            Assert.Equal({New Location(5400000, 500000), New Location(5400000, 500010), New Location(5400020, 500010)}, loLine.Points)
        End Using
    End Sub

End Class
