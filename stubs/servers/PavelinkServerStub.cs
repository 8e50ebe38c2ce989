// Stand-in for the Pavelink service, https://pavelink.topcon.io/v1/{environment}/: the
// client-credentials token (with refresh), the thermal-mapper track list, the TDS file list and
// the plain downloads it points to. Each <trackUUID>.tds of the sample folder is one track,
// starting and ending at the file's write time; the TDS file list links every track asked for.
using System;
using System.Collections.Concurrent;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Web;

namespace Norrilia.TestServers
{
    public sealed class PavelinkServerStub : ServerStub
    {
        private readonly string _environment, _clientId, _clientSecret;
        private readonly ConcurrentDictionary<string, string> _tokens = new ConcurrentDictionary<string, string>();

        public PavelinkServerStub(string folder, string environment, string clientId, string clientSecret) : base(folder)
        {
            _environment = environment;
            _clientId = clientId;
            _clientSecret = clientSecret;
        }

        /// <summary>Value for the client's base address setting (before the environment).</summary>
        public string BaseUrl => BaseUri + "v1/";

        protected override void Handle(HttpListenerRequest request, HttpListenerResponse response)
        {
            var path = request.Url.AbsolutePath;
            if (path.StartsWith("/files/", StringComparison.Ordinal))
            {
                // Download links carry no authorization.
                var file = LocalPath(Uri.UnescapeDataString(path.Substring(7)));
                if (file != null && File.Exists(file)) Reply(response, 200, "application/octet-stream", File.ReadAllBytes(file));
                else Json(response, new { error = "not_found", error_description = "File not found." }, 404);
                return;
            }
            var prefix = "/v1/" + _environment + "/";
            if (!path.StartsWith(prefix, StringComparison.Ordinal))
            {
                Json(response, new { error = "not_found", error_description = "Unknown environment." }, 404);
                return;
            }
            var operation = path.Substring(prefix.Length);
            if (operation == "token" && request.HttpMethod == "POST")
            {
                var form = HttpUtility.ParseQueryString(ReadBody(request));
                var grant = form["grant_type"];
                if (form["client_id"] != _clientId || form["client_secret"] != _clientSecret)
                    Json(response, new { error = "invalid_client", error_description = "Client authentication failed." }, 401);
                else if (grant == "client_credentials" || (grant == "refresh_token" && _tokens.TryRemove(form["refresh_token"] ?? "", out var kind) && kind == "refresh"))
                    Json(response, NewToken());
                else
                    Json(response, new { error = "invalid_grant", error_description = "Invalid grant." }, 400);
                return;
            }
            var authorization = request.Headers["Authorization"] ?? "";
            if (!authorization.StartsWith("Bearer ", StringComparison.Ordinal) || !_tokens.TryGetValue(authorization.Substring(7), out var tokenKind) || tokenKind != "access")
            {
                Json(response, new { error = "invalid_token", error_description = "The access token is missing or expired." }, 401);
                return;
            }
            var query = request.QueryString;
            var tracks = Directory.GetFiles(Folder, "*.tds").OrderBy(f => f, StringComparer.Ordinal).ToArray();
            if (operation == "thermalmappers/tracks")
            {
                if (!DateTimeOffset.TryParse(query["from"], CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, out var from)
                    || !DateTimeOffset.TryParse(query["to"], CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, out var to))
                {
                    Json(response, new { error = "invalid_request", error_description = "from and to are required." }, 400);
                    return;
                }
                Json(response, tracks.Select(f => new { file = f, time = new DateTimeOffset(File.GetLastWriteTimeUtc(f), TimeSpan.Zero) })
                    .Where(t => t.time >= from && t.time <= to)
                    .Select(t => new { trackUUID = Path.GetFileNameWithoutExtension(t.file), start = t.time, stop = t.time, reference = "Reference " + Path.GetFileNameWithoutExtension(t.file) }).ToArray());
            }
            else if (operation == "thermalmappers/tdsfiles")
            {
                var wanted = query.GetValues("trackUUID") ?? new string[0];
                // Every track asked for gets its link; the link of one without a file answers 404.
                Json(response, wanted.Select(t => new { trackUUID = t, trackName = t, url = BaseUri + "files/" + Uri.EscapeDataString(t + ".tds") }).ToArray());
            }
            else
            {
                Json(response, new { error = "not_found", error_description = "Unknown request." }, 404);
            }
        }

        private object NewToken()
        {
            var access = Guid.NewGuid().ToString("N");
            var refresh = Guid.NewGuid().ToString("N");
            _tokens[access] = "access";
            _tokens[refresh] = "refresh";
            // The reply says expires_in 3600, but this stub never lets an access token lapse: it
            // stays valid until the server is disposed, whereas under OAuth 2.0 expires_in gives
            // the token's lifetime in seconds.
            return new { access_token = access, expires_in = 3600, refresh_token = refresh, token_type = "Bearer" };
        }
    }
}
