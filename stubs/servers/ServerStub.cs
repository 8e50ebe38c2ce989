// Base of the local stand-ins for the outside download servers: an HttpListener on a free
// loopback port (chosen per start) that hands each request to the server class, plus the small
// helpers they share (replies, Basic credentials, paths inside the sample folder, zips).
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace Norrilia.TestServers
{
    public abstract class ServerStub : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();

        /// <summary>Root address, e.g. http://localhost:PORT/.</summary>
        public Uri BaseUri { get; }

        /// <summary>Folder holding the sample files this server answers from.</summary>
        public string Folder { get; }

        protected ServerStub(string folder)
        {
            Folder = Path.GetFullPath(folder);
            for (int attempt = 1; ; attempt++)
            {
                var probe = new TcpListener(IPAddress.Loopback, 0);
                probe.Start();
                int port = ((IPEndPoint)probe.LocalEndpoint).Port;
                probe.Stop();
                var prefix = "http://localhost:" + port + "/";
                try
                {
                    _listener.Prefixes.Add(prefix);
                    _listener.Start();
                    BaseUri = new Uri(prefix);
                    break;
                }
                catch (HttpListenerException) when (attempt < 5)
                {
                    // The port was taken in between: try another one.
                    _listener.Prefixes.Clear();
                }
            }
            Task.Run(Loop);
        }

        private async Task Loop()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try { context = await _listener.GetContextAsync().ConfigureAwait(false); }
                catch { return; }
                var _ = Task.Run(() => Serve(context));
            }
        }

        private void Serve(HttpListenerContext context)
        {
            try
            {
                Handle(context.Request, context.Response);
            }
            catch (Exception ex)
            {
                try { Reply(context.Response, 500, "text/plain", ex.Message); } catch { }
            }
            finally
            {
                try { context.Response.Close(); } catch { }
            }
        }

        /// <summary>Answers one request; the response is closed afterwards.</summary>
        protected abstract void Handle(HttpListenerRequest request, HttpListenerResponse response);

        protected static void Reply(HttpListenerResponse response, int status, string contentType, byte[] body, string reason = null)
        {
            response.StatusCode = status;
            if (reason != null) response.StatusDescription = reason;
            response.ContentType = contentType;
            response.ContentLength64 = body.Length;
            response.OutputStream.Write(body, 0, body.Length);
        }

        protected static void Reply(HttpListenerResponse response, int status, string contentType, string body, string reason = null)
        {
            Reply(response, status, contentType, Encoding.UTF8.GetBytes(body), reason);
        }

        /// <summary>When set, each download breaks off midway: the connection drops after half the file.</summary>
        public bool BreakDownloads { get; set; }

        /// <summary>Sends a file to download, or only its first half while BreakDownloads is set.</summary>
        protected void Download(HttpListenerResponse response, string contentType, byte[] body)
        {
            if (!BreakDownloads)
            {
                Reply(response, 200, contentType, body);
                return;
            }
            response.ContentType = contentType;
            response.ContentLength64 = body.Length;
            response.OutputStream.Write(body, 0, body.Length / 2);
            response.OutputStream.Flush();
            response.Abort();
        }

        protected static void Json(HttpListenerResponse response, object value, int status = 200)
        {
            Reply(response, status, "application/json", JsonConvert.SerializeObject(value));
        }

        protected static string ReadBody(HttpListenerRequest request)
        {
            using (var reader = new StreamReader(request.InputStream, Encoding.UTF8)) return reader.ReadToEnd();
        }

        /// <summary>User and password of an "Authorization: Basic" header, or null.</summary>
        protected static Tuple<string, string> BasicCredentials(HttpListenerRequest request)
        {
            var header = request.Headers["Authorization"];
            if (header == null || !header.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase)) return null;
            string pair;
            try { pair = Encoding.ASCII.GetString(Convert.FromBase64String(header.Substring(6).Trim())); }
            catch (FormatException) { return null; }
            int colon = pair.IndexOf(':');
            return colon < 0 ? null : Tuple.Create(pair.Substring(0, colon), pair.Substring(colon + 1));
        }

        /// <summary>Full path of a server path ("/a/b") inside Folder, or null when it points outside.</summary>
        protected string LocalPath(string serverPath)
        {
            var full = Path.GetFullPath(Path.Combine(Folder, (serverPath ?? "").TrimStart('/', '\\')));
            var root = Folder.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            return full == Folder || full.StartsWith(root, StringComparison.Ordinal) ? full : null;
        }

        /// <summary>
        /// A zip archive holding the given files under their own names, or, with a base folder,
        /// under their paths below it, each subfolder with an entry of its own.
        /// </summary>
        protected static byte[] Zip(IEnumerable<string> files, string baseFolder = null)
        {
            using (var memory = new MemoryStream())
            {
                using (var archive = new ZipArchive(memory, ZipArchiveMode.Create, true))
                {
                    var folders = new HashSet<string>();
                    foreach (var file in files)
                    {
                        var name = baseFolder == null ? Path.GetFileName(file) : file.Substring(baseFolder.Length).TrimStart(Path.DirectorySeparatorChar).Replace(Path.DirectorySeparatorChar, '/');
                        for (int slash = name.IndexOf('/'); slash >= 0; slash = name.IndexOf('/', slash + 1))
                        {
                            if (folders.Add(name.Substring(0, slash + 1))) archive.CreateEntry(name.Substring(0, slash + 1));
                        }
                        using (var entry = archive.CreateEntry(name).Open())
                        using (var source = File.OpenRead(file))
                            source.CopyTo(entry);
                    }
                }
                return memory.ToArray();
            }
        }

        public void Dispose()
        {
            try { _listener.Stop(); _listener.Close(); } catch { }
        }
    }
}
