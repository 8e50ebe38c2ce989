// Stand-in for Sitelink2 (https://sitelink.topcon.com/ for sign-in, https://api.sitelink.topcon.com/
// for the API), reached at {BaseUri}oauth/ and {BaseUri}. Sign-in: authorize (PKCE, S256) with a
// redirect carrying code and state, token for the code (the verifier is checked against the
// challenge) and for a refresh token, both with the client's Basic credentials. API (Bearer):
// sites (one per subfolder of the sample folder, one per page), TDS report jobs over the .tds
// files (also in the site's subfolders) whose write time lies in the job's range, the file key
// and the zip download (paths below the site folder kept).
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json.Linq;

namespace Norrilia.TestServers
{
    public sealed class Sitelink2ServerStub : ServerStub
    {
        private readonly string _clientId, _clientSecret, _timeZone;
        // code -> challenge|redirect, token -> "access"/"refresh", job id -> site|zip id, zip id -> site folder and files, key -> zip id
        private readonly ConcurrentDictionary<string, string> _codes = new ConcurrentDictionary<string, string>();
        private readonly ConcurrentDictionary<string, string> _tokens = new ConcurrentDictionary<string, string>();
        private readonly ConcurrentDictionary<string, string> _jobs = new ConcurrentDictionary<string, string>();
        private readonly ConcurrentDictionary<string, Tuple<string, string[]>> _zips = new ConcurrentDictionary<string, Tuple<string, string[]>>();
        private readonly ConcurrentDictionary<string, string> _keys = new ConcurrentDictionary<string, string>();

        public Sitelink2ServerStub(string folder, string clientId, string clientSecret, string timeZone = "UTC") : base(folder)
        {
            _clientId = clientId;
            _clientSecret = clientSecret;
            _timeZone = timeZone;
        }

        /// <summary>Values for the client's API and sign-in address settings.</summary>
        public string ApiUri => BaseUri.ToString();
        public string AuthUri => BaseUri + "oauth/";

        /// <summary>The refresh token a user kept from an earlier sign-in (a saved session).</summary>
        public string RefreshTokenOfEarlierSignIn()
        {
            var refresh = Guid.NewGuid().ToString("N");
            _tokens[refresh] = "refresh";
            return refresh;
        }

        protected override void Handle(HttpListenerRequest request, HttpListenerResponse response)
        {
            var path = request.Url.AbsolutePath;
            var query = request.QueryString;
            if (path == "/oauth/authorize")
            {
                // The user is taken as signed in at the site: the browser is sent back with a code.
                var redirect = query["redirect_uri"];
                if (query["client_id"] != _clientId || query["response_type"] != "code" || string.IsNullOrEmpty(redirect)
                    || !string.Equals(query["code_challenge_method"], "S256", StringComparison.OrdinalIgnoreCase) || string.IsNullOrEmpty(query["code_challenge"]))
                {
                    Reply(response, 400, "text/html", "<html><body>Invalid authorization request.</body></html>");
                    return;
                }
                var code = Guid.NewGuid().ToString("N");
                _codes[code] = query["code_challenge"];
                response.Redirect(redirect + (redirect.Contains("?") ? "&" : "?") + "code=" + code + "&state=" + Uri.EscapeDataString(query["state"] ?? ""));
                Reply(response, 302, "text/html", "");
                return;
            }
            if (path == "/oauth/token" && request.HttpMethod == "POST")
            {
                var client = BasicCredentials(request);
                if (client == null || client.Item1 != _clientId || client.Item2 != _clientSecret)
                    Json(response, new { error = "invalid_client" }, 401);
                else if (query["grant_type"] == "authorization_code" && _codes.TryRemove(query["code"] ?? "", out var challenge) && Challenge(query["code_verifier"]) == challenge)
                    Json(response, NewToken());
                else if (query["grant_type"] == "refresh_token" && _tokens.TryRemove(query["refresh_token"] ?? "", out var kind) && kind == "refresh")
                    Json(response, NewToken());
                else
                    Json(response, new { error = "invalid_grant" }, 400);
                return;
            }
            var authorization = request.Headers["Authorization"] ?? "";
            if (!authorization.StartsWith("Bearer ", StringComparison.Ordinal) || !_tokens.TryGetValue(authorization.Substring(7), out var tokenKind) || tokenKind != "access")
            {
                Json(response, new { message = "Unauthorized" }, 401);
                return;
            }
            var segments = path.Trim('/').Split('/').Select(Uri.UnescapeDataString).ToArray();
            var sites = Directory.GetDirectories(Folder).Select(Path.GetFileName).OrderBy(s => s, StringComparer.Ordinal).ToList();
            if (path == "/siteowner/v1/sites")
            {
                int index = Math.Max(0, sites.IndexOf(query["first_key"] ?? sites.FirstOrDefault()));
                var page = sites.Skip(index).Take(1).Select(s => new { identifier = s, name = s, rdm_timezone = _timeZone }).ToArray();
                Json(response, new { next_key = index + 1 < sites.Count ? sites[index + 1] : "", items = page });
            }
            else if (segments.Length == 4 && segments[0] == "reporting" && segments[3] == "longterms" && request.HttpMethod == "POST")
            {
                var site = segments[2];
                var job = JObject.Parse(ReadBody(request));
                if (!sites.Contains(site))
                {
                    Json(response, new { message = "Site not found." }, 404);
                    return;
                }
                if ((string)job["site_id"] != site || (string)job["job_type"] != "rpt::tds_report" || job["params"]?["from"] == null || job["params"]?["to"] == null)
                {
                    Json(response, new { message = "Invalid report job." }, 400);
                    return;
                }
                var from = DateTimeOffset.FromUnixTimeMilliseconds((long)job["params"]["from"]);
                var to = DateTimeOffset.FromUnixTimeMilliseconds((long)job["params"]["to"]);
                var zip = Guid.NewGuid().ToString("N");
                _zips[zip] = Tuple.Create(Path.Combine(Folder, site), Directory.GetFiles(Path.Combine(Folder, site), "*.tds", SearchOption.AllDirectories).Where(f => File.GetLastWriteTimeUtc(f) >= from.UtcDateTime && File.GetLastWriteTimeUtc(f) <= to.UtcDateTime).ToArray());
                var id = Guid.NewGuid().ToString("N");
                _jobs[id] = site + "|" + zip;
                Json(response, new { _id = id, status = "RUNNING" });
            }
            else if (segments.Length == 5 && segments[0] == "reporting" && segments[3] == "longterms" && _jobs.TryGetValue(segments[4], out var entry) && entry.StartsWith(segments[2] + "|", StringComparison.Ordinal))
            {
                Json(response, new { _id = segments[4], status = "COMPLETE", results = new { zip = entry.Substring(segments[2].Length + 1) } });
            }
            else if (segments.Length == 7 && segments[0] == "reporting" && segments[2] == "sites" && segments[6] == "requests" && _zips.ContainsKey(segments[5])
                && _jobs.Values.Contains(segments[3] + "|" + segments[5]))
            {
                var key = Guid.NewGuid().ToString("N");
                _keys[key] = segments[5];
                Json(response, new { message = key });
            }
            else if (segments.Length == 4 && segments[0] == "reporting" && segments[2] == "files" && _keys.TryGetValue(segments[3], out var zipId))
            {
                Reply(response, 200, "application/zip", Zip(_zips[zipId].Item2, _zips[zipId].Item1));
            }
            else
            {
                Json(response, new { message = "Not found." }, 404);
            }
        }

        /// <summary>S256 code challenge: Base64Url of the SHA-256 of the verifier.</summary>
        private static string Challenge(string verifier)
        {
            using (var sha = SHA256.Create())
                return Convert.ToBase64String(sha.ComputeHash(Encoding.ASCII.GetBytes(verifier ?? ""))).TrimEnd('=').Replace('+', '-').Replace('/', '_');
        }

        private object NewToken()
        {
            var access = Guid.NewGuid().ToString("N");
            var refresh = Guid.NewGuid().ToString("N");
            _tokens[access] = "access";
            _tokens[refresh] = "refresh";
            // As in the Pavelink stub, expires_in says 3600, but an access token here never
            // lapses, unlike OAuth 2.0, where expires_in is the token's lifetime in seconds; only
            // a refresh token is removed, and only when it is used.
            return new { access_token = access, expires_in = 3600, refresh_token = refresh, token_type = "Bearer" };
        }
    }
}
