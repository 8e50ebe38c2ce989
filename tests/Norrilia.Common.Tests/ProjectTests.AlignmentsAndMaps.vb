Imports System.IO
Imports System.Threading
Imports LORDATIX.GeoFramework
Imports LORDATIX.Units
Imports Norrilia.Common
Imports Norrilia.Readers
Imports Xunit

''' <summary>Alignment import and map tiles on plain input.</summary>
Partial Public Class ProjectTests

  ''' <summary>
  ''' One alignment drawn as two geometry blocks, a line 100 m north then a line 100 m east, is
  ''' one alignment of two lines; the second line starts where it is drawn, at (500000, 5400100).
  ''' </summary>
  <Fact>
  Public Sub LandXmlAlignmentWithTwoGeometryBlocksIsOneAlignmentOfTwoLines()
    Dim sFile = Path.Combine(mTemp, "two-blocks.xml")
    File.WriteAllText(sFile,
      "<?xml version=""1.0""?><LandXML xmlns=""http://www.landxml.org/schema/LandXML-1.2""><Units><Metric linearUnit=""meter""/></Units><Alignments>" &
      "<Alignment name=""Main"" staStart=""0"" length=""200"">" &
      "<CoordGeom><Line><Start>5400000 500000</Start><End>5400100 500000</End></Line></CoordGeom>" &
      "<CoordGeom><Line><Start>5400100 500000</Start><End>5400100 500100</End></Line></CoordGeom>" &
      "</Alignment></Alignments></LandXML>")
    Using oManager As New FileSourceManagerAlignment({sFile})
      oManager.DetermineFileTypes()
      Dim oResult As New AlignmentImportResult
      DirectCast(oManager.CreateReader(0), AlignmentReaderBase).ImportData(oManager, 0, New AlignmentImportParameters With {.SpatialReference = KnownSpatialReferences.UTMZones.First(), .DistanceUnit = eUnit.Meter}, oResult, CancellationToken.None)
      Dim oAlignment = Assert.Single(oResult.Alignment.Alignments)
      Assert.Equal(2, oAlignment.GeometryCollection.Count)
      Dim oSecond = oAlignment.GeometryCollection.Values.Single(Function(l) l.Name.GetValue() = "Line 2")
      Assert.Equal({500000.0, 5400100.0}, {Math.Round(oSecond.ActualEastings.GetValue(0), 3), Math.Round(oSecond.ActualNorthings.GetValue(0), 3)})
    End Using
  End Sub

  ''' <summary>At zoom 0 the world is the one tile (0, 0), so the temperature map of grid.csv's roller holds that tile.</summary>
  <Fact>
  Public Sub MapAtZoomZeroHoldsTheWorldTile()
    Dim oProject = NewProjectWith("grid.csv")
    Dim oRoller = oProject.MachineProjects(eMachineCategory.Compactor)
    Dim oView = oRoller.ObtainDataView(eCoverageType.AllPasses)
    Dim oMap = oRoller.ObtainDataMap(oView, oRoller.DataLegends(eDataSource.SurfaceTemperature), 0)
    Assert.True(oMap.ContainsTile(ReaderUtils.CreateKey("0", "0")))
  End Sub

End Class
