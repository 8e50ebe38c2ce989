using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Configuration;
using System.Globalization;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

namespace PrisaviaGroup.Maps.Azure.Render
{
    /// <summary>
    /// Asks the Azure Maps render service for the copyright (attribution) lines of the shown tilesets
    /// in a zoom level and bounding box.
    /// </summary>
    public class AzureAttributionService
    {
        private const string csDefaultAddress = "https://atlas.microsoft.com/";

        /// <summary>
        /// Service address: app setting "AzureMaps:Address", else the Azure Maps address. Settable by a run or a test.
        /// </summary>
        public static string DefaultAddress { get; set; } = ConfigurationManager.AppSettings["AzureMaps:Address"] ?? csDefaultAddress;

        private readonly HttpClient _client;

        /// <summary>The Azure Maps subscription key sent with each request.</summary>
        public string Key { get; set; }

        public AzureAttributionService(HttpClient client)
        {
            _client = client ?? throw new ArgumentNullException(nameof(client));
        }

        /// <summary>
        /// The distinct attribution lines of all tilesets, in the order the service gives them.
        /// Without a key, or when a request fails, that tileset adds nothing.
        /// </summary>
        public async Task<ReadOnlyCollection<string>> GetAttributionAsync(IEnumerable<string> tilesetIds, int zoom, double west, double south, double east, double north)
        {
            var result = new List<string>();
            if (string.IsNullOrEmpty(Key) || tilesetIds == null)
                return result.AsReadOnly();

            var bounds = string.Join(",", new[] { west, south, east, north }.Select(v => v.ToString("R", CultureInfo.InvariantCulture)));
            foreach (var tileset in tilesetIds.Distinct())
            {
                var uri = new Uri(new Uri(DefaultAddress), $"map/attribution?api-version=2024-04-01&tilesetId={Uri.EscapeDataString(tileset)}&zoom={zoom}&bounds={bounds}&subscription-key={Uri.EscapeDataString(Key)}");
                try
                {
                    using (var response = await _client.GetAsync(uri).ConfigureAwait(false))
                    {
                        if (!response.IsSuccessStatusCode)
                            continue;
                        var json = JObject.Parse(await response.Content.ReadAsStringAsync().ConfigureAwait(false));
                        if (json["copyrights"] is JArray lines)
                            foreach (var line in lines.Select(t => (string)t))
                                if (!string.IsNullOrEmpty(line) && !result.Contains(line))
                                    result.Add(line);
                    }
                }
                catch (HttpRequestException) { }
                catch (TaskCanceledException) { }
                catch (Newtonsoft.Json.JsonException) { }
            }
            return result.AsReadOnly();
        }
    }
}
