/*
 * Adds bearer authentication to every request sent through its HttpClient. On the first send it
 * posts the client id and secret as a client-credentials form to the token endpoint and caches the
 * parsed AccessToken. Later sends reuse that token. A 401 answer triggers one refresh-token
 * exchange and one resend with the new token. The cached token is instance state shared by every
 * request on this handler.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Security;
using System.Threading.Tasks;
using Newtonsoft.Json;
using LORDATIX;

namespace Norrilia.Readers.Pavelink
{
    public class HttpInterceptor : HttpClientHandler
    {
        private readonly Uri _authorizationUri;

        private readonly string _clientId;

        private readonly SecureString _clientSecret;

        private AccessToken _token;

        public HttpInterceptor(Uri baseUri, string clientId, SecureString clientSecret)
        {
            // baseUri ends with a slash, so "token" becomes a last segment after the environment,
            // e.g. ".../production/" gives ".../production/token".
            _authorizationUri = new Uri(baseUri, "token");
            _clientId = clientId;
            _clientSecret = clientSecret;

            // Gzip and deflate responses are decompressed only where the handler supports it.
            if (SupportsAutomaticDecompression)
            {
                AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate;
            }
        }

        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);

            // The caller's SecureString is disposed with the handler, so it can't be passed to
            // another client afterwards.
            _clientSecret?.Dispose();
        }

        protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, System.Threading.CancellationToken cancellationToken)
        {
            HttpResponseMessage response = null;

            // The token is fetched lazily. If that request fails, _token stays null and the
            // original request is never sent. The caller then receives the token endpoint's
            // failure response.
            if (_token == null)
            {
                var authorizationMessage = CreateAuthorizationMessage();
                response = await base.SendAsync(authorizationMessage, cancellationToken);

                if (response.IsSuccessStatusCode)
                {
                    _token = JsonConvert.DeserializeObject<AccessToken>(await response.Content.ReadAsStringAsync());
                }
            }

            if (_token != null)
            {
                request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", _token.Token);
                response = await base.SendAsync(request, cancellationToken);

                // Only one refresh is tried per send. If it fails, the refresh response, not the
                // 401, is returned and the old token is kept.
                if (response.StatusCode == HttpStatusCode.Unauthorized)
                {
                    var refreshMessage = CreateRefreshMessage(_token.RefreshToken);
                    response = await base.SendAsync(refreshMessage, cancellationToken);

                    if (response.IsSuccessStatusCode)
                    {
                        var body = await response.Content.ReadAsStringAsync();
                        _token = JsonConvert.DeserializeObject<AccessToken>(body);

                        request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", _token.Token);
                        // The answer to the retried request is returned as is, even if it is
                        // another 401.
                        response = await base.SendAsync(request, cancellationToken);
                    }
                }
            }

            return response;
        }

        private HttpRequestMessage CreateAuthorizationMessage()
        {
            // The secret is turned into a plain string each time a token request is built.
            var message = new HttpRequestMessage(HttpMethod.Post, _authorizationUri);

            var body = new Dictionary<string, string>
            {
                { "grant_type", "client_credentials" },
                { "client_id", _clientId },
                { "client_secret", Utility.SecureStringToString(_clientSecret) }
            };

            message.Content = new FormUrlEncodedContent(body);

            return message;
        }

        private HttpRequestMessage CreateRefreshMessage(string refreshToken)
        {
            var message = new HttpRequestMessage(HttpMethod.Post, _authorizationUri);

            var body = new Dictionary<string, string>
            {
                { "grant_type", "refresh_token" },
                { "client_id", _clientId },
                { "client_secret", Utility.SecureStringToString(_clientSecret) },
                { "refresh_token", refreshToken }
            };

            message.Content = new FormUrlEncodedContent(body);

            return message;
        }
    }
}
