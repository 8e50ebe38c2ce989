/*
 * Asks the service for the download entries of one or more tracks and wraps the answer in a
 * TdsListResult. The request is a GET on a relative path, resolved against the base address and
 * authenticated by the handler of the HttpClient taken from the Client. A success body is parsed
 * as a list of TdsDownloadModel and any other body as a RequestErrorModel. The HTTP status is then
 * mapped to a TdsListResultCode. Exceptions inside the send become Timeout, Canceled or Unknown
 * instead of propagating.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace Norrilia.Readers.Pavelink
{
    public class TdsListService
    {
        private readonly HttpClient _httpClient;

        /// <summary>
        /// The HttpClient is shared and not disposed here, so the Client must stay undisposed while
        /// this service is used.
        /// </summary>
        public TdsListService(Client client)
        {
            _httpClient = client.WebClient;
        }

        public async Task<TdsListResult> GetList(string trackUuid, CancellationToken cancellationToken)
        {
            // A one-element array takes the single-id form of the query.
            return await GetList(new[] { trackUuid }, cancellationToken);
        }

        public async Task<TdsListResult> GetList(IReadOnlyList<string> trackUuids, CancellationToken cancellationToken)
        {
            Collection<TdsDownloadModel> tdsDownloads = null;
            RequestErrorModel errors = null;
            TdsListResult result;
            TdsListResultCode resultCode;

            var uri = new StringBuilder();
            uri.Append("thermalmappers/tdsfiles?");

            // single item does not get prefix
            if (trackUuids.Count == 1)
            {
                uri.Append("trackUUID=").Append(trackUuids[0]);
            }
            else
            {
                // Every id is prefixed with "&trackUUID=", so ids a and b give
                // "tdsfiles?&trackUUID=a&trackUUID=b". An empty list leaves just "tdsfiles?".
                foreach (var uuid in trackUuids)
                {
                    uri.Append("&trackUUID=").Append(uuid);
                }
            }

            // The message is disposed when the block ends, whether the send returned or threw.
            using (var message = new HttpRequestMessage(HttpMethod.Get, uri.ToString()))
            {
                try
                {
                    var response = await _httpClient.SendAsync(message, cancellationToken);
                    // The body is read for every status, since failure answers carry the error
                    // model.
                    var body = await response.Content.ReadAsStringAsync();

                    if (response.IsSuccessStatusCode)
                    {
                        tdsDownloads = JsonConvert.DeserializeObject<Collection<TdsDownloadModel>>(body);
                    }
                    else
                    {
                        errors = JsonConvert.DeserializeObject<RequestErrorModel>(body);
                    }

                    // This mapping comes after parsing, so a body that fails to parse skips it and
                    // ends as Unknown through the last catch.
                    resultCode = HttpCodeToResultCode(response.StatusCode);
                }
                catch (HttpRequestException)
                {
                    resultCode = TdsListResultCode.Timeout;
                }
                catch (TaskCanceledException)
                {
                    // HttpClient's own timeout also throws TaskCanceledException, so a timed-out
                    // request is reported as Canceled, not Timeout.
                    resultCode = TdsListResultCode.Canceled;
                }
                catch (Exception)
                {
                    resultCode = TdsListResultCode.Unknown;
                }
            }

            // Errors stays null on success and after exceptions, so those both take the file-list
            // constructor. The list is null after an exception or a "null" body; callers always
            // get a collection.
            if (errors == null)
            {
                result = new TdsListResult(resultCode, tdsDownloads ?? new Collection<TdsDownloadModel>());
            }
            else
            {
                // Reached only when a failure body parsed to an object; a failure body of "null"
                // leaves errors null and takes the branch above with an empty list.
                result = new TdsListResult(resultCode, errors);
            }

            return result;
        }

        /// <summary>
        /// Six statuses have codes of their own and any other becomes Unknown. For example, 401
        /// (seen only after the handler's refresh failed) gives Unauthorized, while 503 gives
        /// Unknown.
        /// </summary>
        private static TdsListResultCode HttpCodeToResultCode(HttpStatusCode code)
        {
            TdsListResultCode resultCode;

            switch (code)
            {
                case HttpStatusCode.BadRequest:
                    resultCode = TdsListResultCode.BadRequest;
                    break;
                case HttpStatusCode.Forbidden:
                    resultCode = TdsListResultCode.Forbidden;
                    break;
                case HttpStatusCode.InternalServerError:
                    resultCode = TdsListResultCode.ServerError;
                    break;
                case HttpStatusCode.NotFound:
                    resultCode = TdsListResultCode.NotFound;
                    break;
                case HttpStatusCode.OK:
                    resultCode = TdsListResultCode.Ok;
                    break;
                case HttpStatusCode.Unauthorized:
                    resultCode = TdsListResultCode.Unauthorized;
                    break;
                default:
                    resultCode = TdsListResultCode.Unknown;
                    break;
            }

            return resultCode;
        }
    }
}
