/*
 * Lists the tracks recorded between two instants and wraps the answer in a TrackListResult. It
 * follows the same pattern as the TDS list. The GET goes through the Client's shared HttpClient, a
 * success body is parsed as TrackModel items and any other body as a RequestErrorModel. The status
 * is mapped to a result code, and exceptions become Timeout, Canceled or Unknown. The result's
 * Tracks is never null.
 */
using System;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace Norrilia.Readers.Pavelink
{
    public class TrackListService
    {
        private readonly HttpClient _httpClient;

        public TrackListService(Client client)
        {
            _httpClient = client.WebClient;
        }

        public async Task<TrackListResult> GetList(DateTimeOffset startDate, DateTimeOffset stopDate, CancellationToken cancellationToken)
        {
            RequestErrorModel errors = null;
            Collection<TrackModel> tracks = null;
            TrackListResult result;
            TrackListResultCode resultCode;

            // Both bounds are converted to UTC, cut to whole seconds and marked with a literal Z;
            // for example, an instant at 08:30:15.9 +02:00 is sent as 06:30:15Z. The invariant
            // culture keeps the digits and ':' separators fixed whatever the machine's culture.
            var uri = $"thermalmappers/tracks?from={startDate.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)}Z&to={stopDate.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)}Z";

            using (var message = new HttpRequestMessage(HttpMethod.Get, uri))
            {
                try
                {
                    var response = await _httpClient.SendAsync(message, cancellationToken);
                    // The body is read before the status check because failures carry a
                    // RequestErrorModel.
                    var body = await response.Content.ReadAsStringAsync();

                    if (response.IsSuccessStatusCode)
                    {
                        tracks = JsonConvert.DeserializeObject<Collection<TrackModel>>(body);
                    }
                    else
                    {
                        errors = JsonConvert.DeserializeObject<RequestErrorModel>(body);
                    }

                    // A body that fails to parse throws before this line, so the result code is
                    // Unknown.
                    resultCode = HttpCodeToResultCode(response.StatusCode);
                }
                catch (HttpRequestException)
                {
                    // Connection and protocol failures of the send, including the handler's token
                    // requests, land here.
                    resultCode = TrackListResultCode.Timeout;
                }
                catch (TaskCanceledException)
                {
                    // Both the caller's token and HttpClient's own timeout raise this, so either
                    // is reported as Canceled.
                    resultCode = TrackListResultCode.Canceled;
                }
                catch (Exception)
                {
                    resultCode = TrackListResultCode.Unknown;
                }
            }

            if (errors == null)
            {
                // A "null" success body, a "null" failure body or an exception leaves tracks null;
                // an empty collection takes its place.
                result = tracks == null ? new TrackListResult(resultCode, new Collection<TrackModel>()) : new TrackListResult(resultCode, tracks);
            }
            else
            {
                result = new TrackListResult(resultCode, errors);
            }

            return result;
        }

        /// <summary>
        /// Only six statuses have codes of their own; any other, 503 for example, maps to Unknown.
        /// </summary>
        private static TrackListResultCode HttpCodeToResultCode(HttpStatusCode code)
        {
            TrackListResultCode resultCode;

            switch (code)
            {
                case HttpStatusCode.BadRequest:
                    resultCode = TrackListResultCode.BadRequest;
                    break;
                case HttpStatusCode.Forbidden:
                    resultCode = TrackListResultCode.Forbidden;
                    break;
                case HttpStatusCode.InternalServerError:
                    resultCode = TrackListResultCode.ServerError;
                    break;
                case HttpStatusCode.NotFound:
                    resultCode = TrackListResultCode.NotFound;
                    break;
                case HttpStatusCode.OK:
                    resultCode = TrackListResultCode.Ok;
                    break;
                case HttpStatusCode.Unauthorized:
                    resultCode = TrackListResultCode.Unauthorized;
                    break;
                default:
                    resultCode = TrackListResultCode.Unknown;
                    break;
            }

            return resultCode;
        }
    }
}
