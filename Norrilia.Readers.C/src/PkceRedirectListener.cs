/*
 * Waits on a local HttpListener for the browser redirect of a sign-in and returns the code query
 * value once a request carries the expected state. WaitForCode starts the listener on demand,
 * answers requests with any other state with a 404, replies to the matching request with a short
 * HTML page, and stops the listener before returning.
 */
using System;
using System.Net;
using System.Text;
using System.Threading.Tasks;

namespace Norrilia.Readers
{
    public class PkceRedirectListener : IDisposable
    {
        private HttpListener Listener { get; }
        private string Prefix { get; }

        public PkceRedirectListener(string prefix)
        {
            // HttpListener only accepts prefixes that end in a slash, so one is appended when it
            // is missing; for example, a prefix ending in /callback becomes /callback/.
            if (prefix.EndsWith("/", StringComparison.Ordinal))
            {
                Prefix = prefix;
            }
            else
            {
                Prefix = prefix + "/";
            }

            Listener = new HttpListener();
            Listener.Prefixes.Add(Prefix);
        }

        /// <summary>
        /// Exceptions from Stop are swallowed. WaitForCode takes no cancellation token, so stopping
        /// or disposing the listener from another thread is the way to end a pending wait.
        /// </summary>
        public void StopListening()
        {
            try
            {
                Listener?.Stop();
            }
            catch
            {

            }
        }

        public async Task<string> WaitForCode(string state)
        {
            if (Listener.IsListening is false)
            {
                Listener.Start();
            }

            string code;
            HttpListenerResponse response;

            while (true)
            {
                HttpListenerContext context = await Listener.GetContextAsync();

                HttpListenerRequest request = context.Request;
                response = context.Response;

                string testState = request.QueryString["state"];

                // Ordinal, case-sensitive match; stray requests such as a favicon fetch get a 404,
                // and the loop keeps waiting for the real redirect.
                if (string.Equals(state, testState, StringComparison.Ordinal) is false)
                {
                    // Keep looking for state
                    response.StatusCode = (int)HttpStatusCode.NotFound;
                    response.Close();
                    continue;
                }

                // Now check for the code
                code = request.QueryString["code"];
                break;
            }

            // Return some feedback
            byte[] buffer;
            const string responseFailed = "<HTML><BODY>Authorization failed.</BODY></HTML>";
            const string responseSuccess = "<HTML><BODY>Authorization to access data has been granted. You may now return to Norrilia.</BODY></HTML>";

            // A matching request with no code value still ends the wait; it shows the failure
            // page, and the method returns that null or empty value.
            if (string.IsNullOrEmpty(code))
            {
                buffer = Encoding.UTF8.GetBytes(responseFailed);
            }
            else
            {
                buffer = Encoding.UTF8.GetBytes(responseSuccess);
            }

            // With willBlock true, the body is sent synchronously before the response closes.
            response.Close(buffer, true);

            // Give the browser a chance to receive the response
            await Task.Delay(1000);

            Listener.Stop();

            return code;
        }

        #region IDisposable Support
        private bool disposedValue = false;

        /// <summary>
        /// The flag makes repeated Dispose calls close the listener only once.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    Listener?.Close();
                }

                disposedValue = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
