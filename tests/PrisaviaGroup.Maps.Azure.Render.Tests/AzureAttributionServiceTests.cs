using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using PrisaviaGroup.Maps.Azure.Render;
using Xunit;

public class AzureAttributionServiceTests
{
    /// <summary>Answers every request with the copyright lines of its tileset, and records the requests.</summary>
    private sealed class Answers : HttpMessageHandler
    {
        /// <summary>
        /// Requests are appended in send order, so index 0 is the first tileset asked for.
        /// </summary>
        public List<Uri> Requests { get; } = new List<Uri>();

        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken token)
        {
            Requests.Add(request.RequestUri);
            // The imagery tileset gets its own line plus the shared one, and any other tileset
            // gets the shared line plus the roads line.
            var json = request.RequestUri.Query.Contains("tilesetId=microsoft.imagery")
                ? "{\"copyrights\":[\"© Imagery\",\"© Shared\"]}" : "{\"copyrights\":[\"© Shared\",\"© Roads\"]}";
            return Task.FromResult(new HttpResponseMessage(HttpStatusCode.OK) { Content = new StringContent(json) });
        }
    }

    [Fact]
    public void AttributionOfTheShownTilesetsInTheViewedBox()
    {
        var answers = new Answers();
        var service = new AzureAttributionService(new HttpClient(answers)) { Key = "k" };
        var lines = service.GetAttributionAsync(new[] { "microsoft.imagery", "microsoft.base.labels.road" }, 12, -93.5, 44.5, -93, 45).Result;

        // "© Shared" arrives in both answers but appears once, at the place it was first seen.
        Assert.Equal(new[] { "© Imagery", "© Shared", "© Roads" }, lines);
        Assert.Equal(2, answers.Requests.Count);
        // The bounds appear in the order the four numbers were passed.
        Assert.Contains("zoom=12&bounds=-93.5,44.5,-93,45&subscription-key=k", answers.Requests[0].Query);
        Assert.StartsWith(AzureAttributionService.DefaultAddress + "map/attribution", answers.Requests[0].AbsoluteUri);

        service.Key = null;
        Assert.Empty(service.GetAttributionAsync(new[] { "microsoft.imagery" }, 12, 0, 0, 1, 1).Result);
        // The count is still 2, so the keyless call sent nothing.
        Assert.Equal(2, answers.Requests.Count);
    }
}
