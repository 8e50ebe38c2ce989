/*
 * Talks to a remote service over one HttpClient and signs in with the OAuth authorization-code
 * flow and PKCE. GetSiteList runs EnsureAuthorized before each page. That opens the browser
 * sign-in when no token is held, and refreshes a token that has expired or has less than
 * AccessTokenRefreshThreshold seconds left. The report calls only send the Bearer header already
 * built, so they need a token from an earlier sign-in or from the constructor. Requests go through
 * SendRequest and DeserializeResponse, which turn failures into StatusMessage text and null or
 * default results rather than exceptions.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.IdentityModel.Tokens;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Norrilia.Readers.Sitelink2Api {
    public class Client : IDisposable {
        private bool disposedValue;
        private AccessToken _accessToken;

        /// <summary>
        /// Text of the last failure; SendRequest clears it before every request, and the poll loop
        /// also writes to it.
        /// </summary>
        public string StatusMessage { get; private set; }

        /// <summary>
        /// Relative request strings resolve against these: one like "token?..." is appended after
        /// the base's last slash, while one starting with "/" replaces the base's whole path.
        /// </summary>
        private Uri HostApi { get; }
        private Uri HostAuthorization { get; }
        private string AuthorizationRedirectUri { get; }
        private HttpClient WebClient { get; }

        private string ClientId { get; }
        private string ClientSecret { get; }

        private PkceRedirectListener RedirectListener { get; }

        public SiteSearchResult Sites { get; private set; }

        private AuthenticationHeaderValue AuthenticationHeaderValue { get; set; }
        /// <summary>
        /// Seconds of remaining token lifetime below which EnsureAuthorized refreshes early.
        /// </summary>
        private int AccessTokenRefreshThreshold { get; }

        /// <summary>
        /// Rebuilds the Bearer header on every assignment and clears it on null, so IsAuthorized
        /// and the header the API calls send always agree; a failed exchange or refresh assigns
        /// null here.
        /// </summary>
        private AccessToken AccessToken {
            get => _accessToken;
            set {
                _accessToken = value;
                if(value == null) {
                    AuthenticationHeaderValue = null;
                    return;
                }

                AuthenticationHeaderValue = new AuthenticationHeaderValue("Bearer", value.Token);
            }
        }

        public bool IsAuthorized => AccessToken != null;

        /// <summary>
        /// A null token is allowed, and the first GetSiteList then opens the browser sign-in. GZip
        /// decompression is turned on only where the handler supports it.
        /// </summary>
        public Client(ClientConfiguration config, AccessToken token, PkceRedirectListener listener) {
            AuthorizationRedirectUri = config.AuthorizationRedirectUri;
            HostApi = config.ApiUri;
            HostAuthorization = config.AuthorizationUri;

            ClientId = config.ClientId;
            ClientSecret = config.ClientSecret;

            RedirectListener = listener;
            AccessTokenRefreshThreshold = config.AccessTokenRefreshThreshold;
            var handler = new HttpClientHandler();
            if(handler.SupportsAutomaticDecompression) {
                handler.AutomaticDecompression = System.Net.DecompressionMethods.GZip;
            }

            WebClient = new HttpClient(handler);
            AccessToken = token;
        }

        /// <summary>
        /// Managed members are disposed only when called from Dispose(), and a second call does
        /// nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing) {
            if(!disposedValue) {
                if(disposing) {
                    RedirectListener?.Dispose();
                    WebClient?.Dispose();
                }
                disposedValue = true;
            }
        }

        public void Dispose() {
            // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
            Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Runs one interactive sign-in: it makes a random state value and a PKCE verifier and
        /// challenge, starts the authorization link with Process.Start, waits for the listener to
        /// hand back the code, then exchanges it. Any failure leaves code empty, so no exchange is
        /// tried; the result is true only when a token ended up stored.
        /// </summary>
        private async Task<bool> OpenAuthorizationSite(CancellationToken cancelToken) {
            //---Need to send GUID as nonce to prevent man in the middle attacks
            var stateGuid = Guid.NewGuid().ToString();

            //---NEEDED to avoid "man in the middle" attacks
            var codeVerifier = Pkce.GenerateCodeVerifier(96);
            // The verifier is Base64Url-encoded, and that encoded text is what goes into both the
            // challenge and the token exchange; 96 characters encode to 128, the most a verifier
            // may have.
            codeVerifier = Base64UrlEncoder.Encode(codeVerifier);
            // What is sent is the Base64Url form of Pkce.GenerateCodeChallenge's output for the
            // encoded verifier, matching the S256 method named in the link; the token exchange
            // later sends that same encoded verifier.
            var codeChallenge = Base64UrlEncoder.Encode(Pkce.GenerateCodeChallenge(codeVerifier));

            //--- Redirect the user to the authorization page
            var link = GenerateAuthorizationLink(codeChallenge, AuthorizationRedirectUri, stateGuid);
            var uri = new Uri(HostAuthorization, link);

            var code = "";
            try {
                Process.Start(uri.ToString());
                code = await RedirectListener.WaitForCode(stateGuid).ConfigureAwait(false);
            }
            catch(System.Net.HttpListenerException ex) when(ex.ErrorCode == 183) {
                // Only this listener error code gets a user-facing message; every other exception
                // is swallowed by the next catch and shows only as a false result.
                StatusMessage = "Authorization failed. Try closing all other apps.";
            }
            catch {
                // Ignore other errors.
            }

            if(!string.IsNullOrEmpty(code)) {
                await GetAccessToken(code, codeVerifier, cancelToken).ConfigureAwait(false);
            }

            return AccessToken != null;
        }

        /// <summary>
        /// The values go in without URL escaping; the state is a GUID string and the challenge is
        /// Base64Url text, and neither contains characters that need escaping.
        /// </summary>
        private string GenerateAuthorizationLink(string codeChallenge, string redirect, string state) {
            return $"authorize?client_id={ClientId}&redirect_uri={redirect}&response_type=code&state={state}&code_challenge={codeChallenge}&code_challenge_method=S256";
        }

        /// <summary>
        /// Swaps an authorization code for a token by POSTing the code and the PKCE verifier as
        /// query values with Basic client credentials. Whatever DeserializeResponse yields is
        /// stored, so a failed call sets AccessToken to null and clears the header.
        /// </summary>
        private async Task<bool> GetAccessToken(string code, string codeVerifier, CancellationToken cancelToken) {
            //       https://{domain}/oauth2/token?code={AUTHORIZATION_CODE}&grant_type=authorization_code&code_verifier={CODE_VERIFIER}
            var uri = $"token?code={code}&grant_type=authorization_code&code_verifier={codeVerifier}";

            using(var message = new HttpRequestMessage(HttpMethod.Post, new Uri(HostAuthorization, uri))) {
                message.Headers.Add("Authorization", GenerateAuthorizationHeaderValue());

                using(var response = await SendRequest(message, cancelToken)) {
                    AccessToken = await DeserializeResponse<AccessToken>(response);
                }
            }

            return AccessToken != null;
        }

        //https://auth0.com/docs/api/authentication#
        private string GenerateAuthorizationHeaderValue() {
            // Example: ClientId "abc" and secret "xyz" join to "abc:xyz", whose ASCII bytes encode
            // to "YWJjOnh5eg==", giving "Basic YWJjOnh5eg==".
            var pair = ClientId + ":" + ClientSecret;
            var encodedPair = Convert.ToBase64String(Encoding.ASCII.GetBytes(pair));
            var value = $"Basic {encodedPair}";
            return value;
        }

        /// <summary>
        /// Needs a held token, since it reads AccessToken.RefreshToken, and EnsureAuthorized calls
        /// it only then. The reply replaces the whole token, and a failure nulls it, so the next
        /// EnsureAuthorized falls back to the browser sign-in.
        /// </summary>
        private async Task<bool> RefreshToken(CancellationToken cancelToken) {
            //https://docs.sitelink.topcon.com/#platform-authentication.refresh-an-access-token
            var uri = $"token?refresh_token={AccessToken.RefreshToken}&grant_type=refresh_token";

            using(var message = new HttpRequestMessage(HttpMethod.Post, new Uri(HostAuthorization, uri))) {
                message.Headers.Add("Authorization", GenerateAuthorizationHeaderValue());

                using(var response = await SendRequest(message, cancelToken)) {
                    AccessToken = await DeserializeResponse<AccessToken>(response).ConfigureAwait(false);
                }
            }

            return AccessToken != null;
        }

        /// <summary>
        /// Collects every page by feeding each reply's NextKey back in until it is empty or null.
        /// If any page fails, the sites gathered so far are dropped and an empty list comes back,
        /// never a partial one: 3 sites with key "k1" followed by a failed second page yields 0.
        /// </summary>
        public async Task<List<Site>> GetSiteList(CancellationToken cancelToken) {
            var sites = new List<Site>();

            var first_key = "";
            do {
                var result = await GetSiteList(first_key, cancelToken).ConfigureAwait(false);
                if(result == null) {
                    sites.Clear();
                    break;
                }

                sites.AddRange(result.items);
                first_key = result.NextKey;
            } while(!string.IsNullOrEmpty(first_key));

            return sites;
        }

        /// <summary>
        /// Fetches one page and checks authorization first each time, so a token that nears expiry
        /// between pages gets refreshed; returns null when authorization or the request fails.
        /// </summary>
        private async Task<SiteSearchResult> GetSiteList(string firstKey, CancellationToken cancelToken) {
            if(!await EnsureAuthorized(cancelToken).ConfigureAwait(false)) {
                return null;
            }

            SiteSearchResult sites = null;
            //https://docs.sitelink.topcon.com/?shell#site-owner.list-all-sites
            var uri = $"/siteowner/v1/sites?archived=false";
            if(!string.IsNullOrEmpty(firstKey)) {
                uri += "&first_key=" + firstKey;
            }

            using(var message = new HttpRequestMessage(HttpMethod.Get, new Uri(HostApi, uri))) {
                message.Headers.Authorization = AuthenticationHeaderValue;

                using(var response = await SendRequest(message, cancelToken).ConfigureAwait(false)) {
                    sites = await DeserializeResponse<SiteSearchResult>(response);
                }
            }

            return sites;
        }

        /// <summary>
        /// Serializes the traits into the JSON body and POSTs it to the site's report path. Returns
        /// the created job, whose Id feeds WaitForReportJobToComplete, or null on failure.
        /// </summary>
        public async Task<ReportJob> SubmitReport(string siteId, string reportTerm, TdsReportTraits config, CancellationToken cancelToken) {
            //https://docs.sitelink.topcon.com/#reporting.submit-a-report-job
            var command = $"/reporting/v1/{siteId}/{reportTerm}";
            var uri = new Uri(HostApi, command);
            var body = JsonConvert.SerializeObject(config);
            using(var message = new HttpRequestMessage(HttpMethod.Post, uri)) {
                message.Headers.Authorization = AuthenticationHeaderValue;
                message.Content = new StringContent(body);

                using(var response = await SendRequest(message, cancelToken)) {
                    return await DeserializeResponse<ReportJob>(response);
                }
            }
        }

        /// <summary>
        /// Reads one job's current state; it returns null on any failure, and that null ends the
        /// poll loop.
        /// </summary>
        private async Task<ReportJob> GetReportJobDetails(string siteId, string reportTerm, string reportId, CancellationToken cancelToken) {
            var command = $"/reporting/v1/{siteId}/{reportTerm}/{reportId}";
            var uri = new Uri(HostApi, command);

            ReportJob details = null;
            //https://docs.sitelink.topcon.com/#reporting.get-job-details
            using(var message = new HttpRequestMessage(HttpMethod.Get, uri)) {
                message.Headers.Authorization = AuthenticationHeaderValue;
                using(var response = await SendRequest(message, cancelToken)) {
                    details = await DeserializeResponse<ReportJob>(response);
                }
            }

            return details;
        }

        /// <summary>
        /// Waits ten seconds before every query, the first one included, and stops when a reply is
        /// null or IsFinished; a job that reads COMPLETE on the third query returns after about 30
        /// seconds. On cancellation the delay's exception is caught, but the next request sees the
        /// same token, SendRequest returns null, and the loop ends with null.
        /// </summary>
        public async Task<ReportJob> WaitForReportJobToComplete(string siteId, string reportTerm, string reportId, CancellationToken cancelToken) {
            ReportJob details;
            do {
                try {
                    await Task.Delay(10_000, cancelToken);
                }
                catch(TaskCanceledException) {
                    StatusMessage = "Canceled.";
                    // Ignore
                }
                catch(Exception) {
                    StatusMessage = "Unknown error.";
                    // Ignore
                }

                details = await GetReportJobDetails(siteId, reportTerm, reportId, cancelToken);
            } while(details != null && !details.IsFinished);

            return details;
        }
        /// <summary>
        /// Asks for a download key for one file and returns the "message" field of the JSON reply.
        /// A failed request or an unparsable body gives the empty string; a reply without that
        /// field gives null, since casting a missing JToken to string yields null.
        /// </summary>
        public async Task<string> GetFileKey(string siteId, string fileId, CancellationToken cancelToken) {
            string fileKey = "";

            //https://docs.sitelink.topcon.com/?shell#reporting.get-a-file-download-key
            var command = $"/reporting/v1/sites/{siteId}/files/{fileId}/requests";
            var uri = new Uri(HostApi, command);
            using(var message = new HttpRequestMessage(HttpMethod.Post, uri)) {
                message.Headers.Authorization = AuthenticationHeaderValue;

                using(var response = await SendRequest(message, cancelToken)) {
                    if(response != null && response.IsSuccessStatusCode) {
                        var jsonString = await response.Content.ReadAsStringAsync();
                        try {
                            var json = JObject.Parse(jsonString);
                            fileKey = (string)json["message"];
                        }
                        catch {
                            // Ignore.
                        }
                    }
                }
            }

            return fileKey;
        }

        /// <summary>
        /// Returns the reply body for the given key as a stream, or Stream.Null when the request
        /// fails, never null; the caller reads and disposes it.
        /// </summary>
        public async Task<Stream> DownloadReportFile(string fileKey, CancellationToken cancelToken) {
            Stream result = Stream.Null;

            var command = $"/reporting/v1/files/{fileKey}";
            var uri = new Uri(HostApi, command);
            using(var message = new HttpRequestMessage(HttpMethod.Get, uri)) {
                message.Headers.Authorization = AuthenticationHeaderValue;
                var response = await SendRequest(message, cancelToken);
                if(response != null && response.IsSuccessStatusCode) {
                    result = await response.Content.ReadAsStreamAsync();
                }
            }

            return result;
        }

        /// <summary>
        /// Takes one of three paths: no token opens the browser sign-in, and a token that has
        /// expired or has less than AccessTokenRefreshThreshold seconds left is refreshed. With a
        /// threshold of 600, a token with 300 seconds left is refreshed and one with 900 left is
        /// used as it is.
        /// </summary>
        private async Task<bool> EnsureAuthorized(CancellationToken cancelToken) {
            var authorized = true;
            if(AccessToken == null) {
                authorized = await OpenAuthorizationSite(cancelToken);
            }
            else if(AccessToken.IsExpired) {
                authorized = await RefreshToken(cancelToken).ConfigureAwait(false);
            }
            else if((AccessToken.ExpiresAt - DateTime.Now).TotalSeconds < AccessTokenRefreshThreshold) {
                authorized = await RefreshToken(cancelToken).ConfigureAwait(false);
            }

            return authorized;
        }

        /// <summary>
        /// Stops the listener that OpenAuthorizationSite waits on.
        /// </summary>
        public void CancelAuthorization() {
            RedirectListener.StopListening();
        }

        /// <summary>
        /// Needs a held token. Setting ExpiresIn through its setter stamps the copy's ExpiresAt as
        /// now plus the original's full lifetime, not the original's ExpiresAt.
        /// </summary>
        public AccessToken CopyAccessToken() {
            return new AccessToken { ExpiresIn = AccessToken.ExpiresIn, RefreshToken = AccessToken.RefreshToken, Token = AccessToken.Token, TokenType = AccessToken.TokenType };
        }

        /// <summary>
        /// Returns null when sending throws, with StatusMessage naming cancellation, disposal, a
        /// connection error or an unknown error. A completed request is returned even when it
        /// failed, and StatusMessage then holds its reason phrase, or the connection message for
        /// 502 Bad Gateway.
        /// </summary>
        private async Task<HttpResponseMessage> SendRequest(HttpRequestMessage aMessage, CancellationToken aCancelToken) {
            HttpResponseMessage response = null;
            try {
                StatusMessage = "";
                response = await WebClient.SendAsync(aMessage, aCancelToken);
            }
            catch(TaskCanceledException) {
                StatusMessage = "Canceled.";
                // Ignore
            }
            catch(ObjectDisposedException) {
                StatusMessage = "Canceled by software.";
            }
            catch(HttpRequestException) {
                StatusMessage = "Error contacting server.";
                // Ignore
            }
            catch(Exception) {
                StatusMessage = "Unknown error.";
                // Ignore
            }
            finally {
                if(response != null && !response.IsSuccessStatusCode) {
                    if(response.StatusCode == System.Net.HttpStatusCode.BadGateway) {
                        StatusMessage = "Error contacting server.";
                    }
                    else {
                        StatusMessage = response.ReasonPhrase;
                    }
                }
            }

            return response;
        }

        /// <summary>
        /// Reads the body as text and deserializes it; gives default(T) for a null or failed
        /// response and for any read or JSON error.
        /// </summary>
        private static async Task<T> DeserializeResponse<T>(HttpResponseMessage response) {
            T result = default(T);
            if(response != null && response.IsSuccessStatusCode) {
                try {
                    result = JsonConvert.DeserializeObject<T>(await response.Content.ReadAsStringAsync());
                }
                catch { }
            }

            return result;
        }
    }
}
