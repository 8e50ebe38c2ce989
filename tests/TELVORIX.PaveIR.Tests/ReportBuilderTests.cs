/*
 * Checks three report-building pieces: splitting a chart's series at a distance boundary, station
 * numbering from builder settings, and image scaling when PageRenderer draws into a PDF page.
 */
using System;
using System.Drawing;
using System.IO;
using PdfSharp.Drawing;
using PdfSharp.Pdf;
using TELVORIX.PaveIR.PPM.SDK.Data;
using TELVORIX.PaveIR.PPM.SDK.Report;
using TELVORIX.PaveIR.PPM.SDK.ReportCreation;
using Xunit;

public class ReportBuilderTests
{
    [Fact]
    public void SplitChartKeepsEachSegmentsPoints()
    {
        var chart = new ChartElement();
        ReportBuilder.addSeriesToChart(chart, new[] { 0.0, 2.0, 5.0, 7.0, 10.0 }, new[] { 140.0, 141.0, 142.0, 143.0, 144.0 }, "T", "red");

        // With a 5.0 boundary, x values below 5 stay in the first segment and 5.0 opens the
        // second.
        var segments = ReportBuilder.splitChartInSegments(chart, 5.0);

        Assert.Equal(2, segments.Count);
        Assert.Equal(new[] { 0.0, 2.0 }, segments[0].series[0].point.ConvertAll(p => p.x));
        Assert.Equal(new[] { 5.0, 7.0, 10.0 }, segments[1].series[0].point.ConvertAll(p => p.x));
    }

    [Fact]
    public void BuiltMetaInformationHasItsStations()
    {
        // The result is four stations, 0 to 300 in steps of 100, numbered up from 10.
        var meta = new ProjectMetaInformationBuilder(Guid.NewGuid(), "p.paveproj")
            .SetProjectStartRange(0, 300).SetStationData(10, 0, 100, true).Create();

        Assert.Equal(new[] { 10, 11, 12, 13 }, Array.ConvertAll(meta.Stations, s => s.Number));
        Assert.Equal(new[] { 0.0, 100.0, 200.0, 300.0 }, Array.ConvertAll(meta.Stations, s => s.Distance));
    }

    [Fact]
    public void AddImageEmbedsTheResizedImage()
    {
        using (var document = new PdfDocument())
        using (var image = new Bitmap(40, 20))
        using (var pdf = new MemoryStream())
        {
            PdfPage page = document.AddPage();
            using (XGraphics graphics = XGraphics.FromPdfPage(page))
                new PageRenderer(page, graphics).AddImage(image, new RectangleF(0, 0, 0.5f, 0.5f), 0.5f);
            // Passing false leaves the memory stream open, so it can be read afterwards.
            document.Save(pdf, false);

            // The image dictionary is plain ASCII in the PDF, so its /Width and /Height entries
            // show the pixel size embedded: 20 × 10.
            string text = System.Text.Encoding.ASCII.GetString(pdf.ToArray());
            Assert.Contains("/Width 20", text);
            Assert.Contains("/Height 10", text);
        }
    }
}
