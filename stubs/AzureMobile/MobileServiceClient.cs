// Stand-in for the Azure Mobile Apps client (not served by any registry), written for this
// project: the client keeps the back end's address and the HTTP handler chain that the sync
// context sends every request through.
using System;
using System.Net.Http;
using System.Threading.Tasks;
using Microsoft.WindowsAzure.MobileServices.Sync;

namespace Microsoft.WindowsAzure.MobileServices
{
    public class MobileServiceClient
    {
        /// <summary>
        /// The handlers are chained in the order given: each DelegatingHandler passes on to the
        /// next one, and the last one does the transport. With no handler, or a DelegatingHandler
        /// last, a plain HttpClientHandler does the transport.
        /// </summary>
        public MobileServiceClient(string url, params HttpMessageHandler[] handlers)
        {
            Url = url;
            Http = new HttpClient(Chain(handlers));
            SyncContext = new MobileServiceSyncContext(this);
        }

        public MobileServiceSyncContext SyncContext { get; private set; }

        internal string Url { get; private set; }

        internal HttpClient Http { get; private set; }

        /// <summary>
        /// The local table of T, named after the type. T must have been defined in the store.
        /// </summary>
        public IMobileServiceSyncTable<T> GetSyncTable<T>()
        {
            return new MobileServiceSyncTable<T>(SyncContext);
        }

        /// <summary>
        /// Nobody signs in to the back end on this machine, so there is no user to sign out.
        /// </summary>
        public Task LogoutAsync()
        {
            return Task.CompletedTask;
        }

        static HttpMessageHandler Chain(HttpMessageHandler[] handlers)
        {
            if (handlers == null || handlers.Length == 0)
            {
                return new HttpClientHandler();
            }

            for (int i = 0; i < handlers.Length; i++)
            {
                DelegatingHandler delegating = handlers[i] as DelegatingHandler;
                bool last = i == handlers.Length - 1;
                if (delegating == null)
                {
                    if (!last)
                    {
                        throw new ArgumentException("Only the last handler may be one that is not a DelegatingHandler.", nameof(handlers));
                    }
                }
                else if (!last)
                {
                    delegating.InnerHandler = handlers[i + 1];
                }
                else if (delegating.InnerHandler == null)
                {
                    delegating.InnerHandler = new HttpClientHandler();
                }
            }

            return handlers[0];
        }
    }
}
