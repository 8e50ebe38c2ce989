// Stand-in for the TCC file service (https://{organization}.myconnectedsite.com/tcc/), reached
// at {BaseUri}{organization}/tcc/. One organization, one user, one filespace ("Project Library")
// whose tree is the sample folder. login checks the user and password and hands out a session
// cookie; every other call needs that cookie, as the real service does.
using System;
using System.Collections.Concurrent;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;

namespace Norrilia.TestServers
{
    public sealed class TccServerStub : ServerStub
    {
        private const string FileSpaceTitle = "Project Library";
        private const string FileSpaceId = "fs-1";
        private const string Cookie = "tccsession";

        private readonly string _organization, _user, _password;
        private readonly ConcurrentDictionary<string, bool> _sessions = new ConcurrentDictionary<string, bool>();

        public TccServerStub(string folder, string organization, string user, string password) : base(folder)
        {
            _organization = organization;
            _user = user;
            _password = password;
        }

        /// <summary>Value for the client's base address format ({0} = organization).</summary>
        public string BaseUrlFormat => BaseUri + "{0}/tcc/";

        protected override void Handle(HttpListenerRequest request, HttpListenerResponse response)
        {
            var segments = request.Url.AbsolutePath.Trim('/').Split('/');
            if (segments.Length != 3 || segments[1] != "tcc" || !string.Equals(segments[0], _organization, StringComparison.OrdinalIgnoreCase))
            {
                Reply(response, 404, "text/plain", "Unknown organization");
                return;
            }
            var query = request.QueryString;
            string operation = segments[2];
            if (operation == "login")
            {
                if (query["username"] == _user && query["password"] == _password && string.Equals(query["orgname"], _organization, StringComparison.OrdinalIgnoreCase))
                {
                    var session = Guid.NewGuid().ToString("N");
                    _sessions[session] = true;
                    response.AppendCookie(new System.Net.Cookie(Cookie, session, "/"));
                    Json(response, new { success = true });
                }
                else
                {
                    Json(response, new { success = false, errorid = "INVALID_LOGIN", message = "Invalid username or password." });
                }
                return;
            }
            var cookie = request.Cookies[Cookie];
            if (cookie == null || !_sessions.ContainsKey(cookie.Value))
            {
                Json(response, new { success = false, reason = "Not logged in." });
                return;
            }
            if (operation == "logoff")
            {
                _sessions.TryRemove(cookie.Value, out _);
                Json(response, new { success = true });
                return;
            }
            if (operation == "GetFileSpaces")
            {
                Json(response, new { success = true, filespaces = new[] { new { title = FileSpaceTitle, shortname = "ProjectLibrary", fileSpaceId = FileSpaceId } } });
                return;
            }
            var path = query["path"];
            var local = LocalPath(path);
            if (query["filespaceid"] != FileSpaceId || local == null)
            {
                Json(response, new { success = false, reason = "Invalid filespace or path." });
                return;
            }
            switch (operation)
            {
                case "Dir":
                    if (!Directory.Exists(local))
                    {
                        Json(response, new { success = false, reason = "Path not found." });
                        return;
                    }
                    var entries = Directory.GetDirectories(local).OrderBy(d => d, StringComparer.Ordinal).Select(d => new { type = "folder", entryName = Path.GetFileName(d) })
                        .Concat(Directory.GetFiles(local).OrderBy(f => f, StringComparer.Ordinal).Select(f => new { type = "file", entryName = Path.GetFileName(f) }));
                    Json(response, new { success = true, entries = entries.ToArray() });
                    return;
                case "FastDir":
                    // One line per entry below the path: kind|name|owner|modified|size|full path.
                    var text = new StringBuilder();
                    if (Directory.Exists(local))
                    {
                        foreach (var file in Directory.GetFiles(local, "*", SearchOption.AllDirectories).OrderBy(f => f, StringComparer.Ordinal))
                        {
                            var info = new FileInfo(file);
                            var serverPath = "/" + file.Substring(Folder.Length).TrimStart(Path.DirectorySeparatorChar).Replace(Path.DirectorySeparatorChar, '/');
                            text.Append("file|").Append(info.Name).Append('|').Append(_user).Append('|')
                                .Append(info.LastWriteTime.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)).Append('|')
                                .Append(info.Length.ToString(CultureInfo.InvariantCulture)).Append('|').Append(serverPath).Append('\n');
                        }
                    }
                    Reply(response, 200, "text/plain", text.ToString());
                    return;
                case "files":
                    if (File.Exists(local)) Download(response, "application/octet-stream", File.ReadAllBytes(local));
                    else Json(response, new { success = false, reason = "File not found." }, 404);
                    return;
                default:
                    Json(response, new { success = false, reason = "Unknown request." }, 400);
                    return;
            }
        }
    }
}
