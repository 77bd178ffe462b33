// Stand-in for the Azure Mobile Apps client's offline sync context (not served by any registry),
// written for this project. It owns the local store, sends the queued changes to the back end
// and fetches the back end's tables, all through the client's HTTP handler chain:
//   GET tables/{Table}          200 with a JSON array of every row
//   POST tables/{Table}         201, insert (or replace when the id exists)
//   PATCH tables/{Table}/{id}   200, 404 when the id is unknown
//   DELETE tables/{Table}/{id}  204, 404 when the id is unknown (taken as done)
// Every request carries the header ZUMO-API-VERSION: 2.0.0.
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.WindowsAzure.MobileServices.SQLiteStore;
using Newtonsoft.Json;

namespace Microsoft.WindowsAzure.MobileServices.Sync
{
    public class MobileServiceSyncContext
    {
        internal static readonly JsonSerializerSettings Json = new JsonSerializerSettings { DateTimeZoneHandling = DateTimeZoneHandling.Utc };

        readonly MobileServiceClient client;
        readonly SemaphoreSlim pushing = new SemaphoreSlim(1, 1);

        internal MobileServiceSyncContext(MobileServiceClient client)
        {
            this.client = client;
        }

        internal MobileServiceSQLiteStore Store { get; private set; }

        /// <summary>
        /// Opens the store's file and creates its tables. Call it once, after every DefineTable.
        /// </summary>
        public Task InitializeAsync(MobileServiceSQLiteStore store)
        {
            return Task.Run(() =>
            {
                store.Initialize();
                Store = store;
            });
        }

        /// <summary>
        /// How many changes are waiting to be sent to the back end.
        /// </summary>
        public long PendingOperations
        {
            get { return Store == null ? 0 : Store.CountOperations(); }
        }

        /// <summary>
        /// Sends the queued changes of every table, oldest first. Each one leaves the queue when
        /// the back end accepts it; the first failure stops the push with an exception and leaves
        /// that change and the later ones queued.
        /// </summary>
        public async Task PushAsync()
        {
            MobileServiceSQLiteStore store = Opened();
            await pushing.WaitAsync().ConfigureAwait(false);
            try
            {
                PendingOperation operation;
                while ((operation = store.NextOperation()) != null)
                {
                    await SendAsync(operation).ConfigureAwait(false);
                    store.RemoveOperation(operation);
                }
            }
            finally
            {
                pushing.Release();
            }
        }

        /// <summary>
        /// Every row of the back end's table.
        /// </summary>
        internal async Task<List<T>> GetTableAsync<T>(string table)
        {
            using (HttpRequestMessage request = Request(HttpMethod.Get, table, null, null))
            using (HttpResponseMessage response = await client.Http.SendAsync(request).ConfigureAwait(false))
            {
                string text = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                if (!response.IsSuccessStatusCode)
                {
                    throw Failure(request, response, text);
                }
                return JsonConvert.DeserializeObject<List<T>>(text, Json) ?? new List<T>();
            }
        }

        internal MobileServiceSQLiteStore Opened()
        {
            if (Store == null)
            {
                throw new InvalidOperationException("The sync context has not been initialized.");
            }
            return Store;
        }

        async Task SendAsync(PendingOperation operation)
        {
            HttpMethod method = operation.Kind == PendingOperation.Insert ? HttpMethod.Post
                : operation.Kind == PendingOperation.Update ? HttpMethod.Patch
                : HttpMethod.Delete;
            string id = method == HttpMethod.Post ? null : operation.ItemId;
            string body = method == HttpMethod.Delete ? null : operation.Item;

            using (HttpRequestMessage request = Request(method, operation.TableName, id, body))
            using (HttpResponseMessage response = await client.Http.SendAsync(request).ConfigureAwait(false))
            {
                if (response.IsSuccessStatusCode || (method == HttpMethod.Delete && response.StatusCode == HttpStatusCode.NotFound))
                {
                    return;
                }
                string text = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                throw Failure(request, response, text);
            }
        }

        HttpRequestMessage Request(HttpMethod method, string table, string id, string body)
        {
            string address = (client.Url ?? "").TrimEnd('/') + "/tables/" + Uri.EscapeDataString(table);
            if (id != null)
            {
                address += "/" + Uri.EscapeDataString(id);
            }

            HttpRequestMessage request = new HttpRequestMessage(method, new Uri(address));
            request.Headers.Add("ZUMO-API-VERSION", "2.0.0");
            if (body != null)
            {
                request.Content = new StringContent(body, Encoding.UTF8, "application/json");
            }
            return request;
        }

        static HttpRequestException Failure(HttpRequestMessage request, HttpResponseMessage response, string text)
        {
            return new HttpRequestException(
                string.Format("{0} {1} failed: {2} {3} {4}", request.Method, request.RequestUri, (int)response.StatusCode, response.ReasonPhrase, text),
                null, response.StatusCode);
        }
    }
}
