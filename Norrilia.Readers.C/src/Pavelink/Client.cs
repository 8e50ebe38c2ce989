/*
 * Owns one HttpClient built on the given HttpInterceptor, so every request sent through WebClient
 * passes through that handler. Disposing the Client disposes the HttpClient, which by HttpClient's
 * default also disposes the handler. Only the first Dispose call does this work.
 */
using System;
using System.Net.Http;

namespace Norrilia.Readers.Pavelink
{
    public class Client : IDisposable
    {
        public HttpClient WebClient { get; }

        public Client(HttpInterceptor interceptor)
        {
            WebClient = new HttpClient(interceptor);
        }

        #region IDisposable Support
        private bool disposedValue;

        /// <summary>
        /// disposedValue makes repeated calls harmless; the HttpClient is released only when
        /// disposing is true.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    if (WebClient != null)
                    {
                        WebClient.Dispose();
                    }
                }
                disposedValue = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion IDisposable Support
    }
}
