// Stand-in for the Telvorix MCA web service (REST, HTTP Basic on every call), reached at
// {BaseUri}REST/. Sample folder layout: <project>/<machine>/<sessionId>.tds; a session's dates
// are its file's write time and the session file is sent zipped, as the service does.
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;

namespace Norrilia.TestServers
{
    public sealed class McaServerStub : ServerStub
    {
        private readonly string _user, _password;

        public McaServerStub(string folder, string user, string password) : base(folder)
        {
            _user = user;
            _password = password;
        }

        /// <summary>Value for the client's server setting.</summary>
        public string ServerUrl => BaseUri + "REST/";

        protected override void Handle(HttpListenerRequest request, HttpListenerResponse response)
        {
            var credentials = BasicCredentials(request);
            if (credentials == null || credentials.Item1 != _user || credentials.Item2 != _password)
            {
                response.AddHeader("WWW-Authenticate", "Basic realm=\"MCA\"");
                Reply(response, 401, "text/plain", "", "Unauthorized");
                return;
            }
            var path = request.Url.AbsolutePath;
            if (!path.StartsWith("/REST/", StringComparison.Ordinal))
            {
                Reply(response, 404, "text/plain", "");
                return;
            }
            var query = request.QueryString;
            switch (path.Substring(6))
            {
                case "Ping":
                    Json(response, true);
                    return;
                case "GetProjectInfos":
                    Json(response, Directory.GetDirectories(Folder).OrderBy(d => d, StringComparer.Ordinal).Select(d => new { Project = Path.GetFileName(d) }).ToArray());
                    return;
                case "GetSessionInfosByProject":
                    var project = LocalPath(query["project"]);
                    var sessions = project == null || !Directory.Exists(project) ? new string[0]
                        : Directory.GetFiles(project, "*.tds", SearchOption.AllDirectories).OrderBy(f => f, StringComparer.Ordinal).ToArray();
                    Json(response, sessions.Select(f => new
                    {
                        Id = Path.GetFileNameWithoutExtension(f),
                        CreationDate = File.GetLastWriteTime(f).ToString("s", CultureInfo.InvariantCulture),
                        LastUpdated = File.GetLastWriteTime(f).ToString("s", CultureInfo.InvariantCulture),
                        SensorDataEventCount = new FileInfo(f).Length,
                        Machine = Path.GetFileName(Path.GetDirectoryName(f)),
                        ProjectId = query["project"]
                    }).ToArray());
                    return;
                case "GetSessionDataFileByMachine":
                    if (query["fileFormat"] != "2")
                    {
                        Reply(response, 400, "text/plain", "Unsupported file format.");
                        return;
                    }
                    var session = Directory.GetDirectories(Folder).Select(p => Path.Combine(p, query["machine"] ?? "", query["sessionId"] + ".tds"))
                        .FirstOrDefault(f => LocalPath(f.Substring(Folder.Length)) != null && File.Exists(f));
                    if (session == null) Reply(response, 404, "text/plain", "Session not found.");
                    else Download(response, "application/zip", Zip(new[] { session }));
                    return;
                default:
                    Reply(response, 404, "text/plain", "");
                    return;
            }
        }
    }
}
