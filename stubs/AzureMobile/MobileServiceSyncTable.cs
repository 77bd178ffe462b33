// Stand-in for the Azure Mobile Apps client's offline sync table (not served by any registry),
// written for this project. Changes go to the local table at once and are queued for the back
// end; reads and queries see only the local table; a pull brings the back end's rows in.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using System.Threading.Tasks;
using Microsoft.WindowsAzure.MobileServices.SQLiteStore;
using Newtonsoft.Json;

namespace Microsoft.WindowsAzure.MobileServices.Sync
{
    /// <summary>
    /// A table is also a query over all of its local rows.
    /// </summary>
    public interface IMobileServiceSyncTable<T> : IMobileServiceTableQuery<T>
    {
        /// <summary>Writes the row and queues an insert. An item without an id gets a new one.</summary>
        Task InsertAsync(T instance);

        /// <summary>Writes the row and queues an update.</summary>
        Task UpdateAsync(T instance);

        /// <summary>Removes the row and queues a delete.</summary>
        Task DeleteAsync(T instance);

        /// <summary>The local row with this id, or null.</summary>
        Task<T> LookupAsync(string id);

        /// <summary>
        /// Pushes the queued changes, then fetches the back end's table and stores the rows that
        /// pass the query's Where filters, inserting or replacing them by id. The query id and
        /// the options are not used: the back end always sends the whole table.
        /// </summary>
        Task PullAsync(string queryId, IMobileServiceTableQuery<T> query, PullOptions pullOptions = null);

        /// <summary>
        /// Removes the local rows that pass the query's Where filters (all rows when there is no
        /// query), and their queued changes, without telling the back end.
        /// </summary>
        Task PurgeAsync(IMobileServiceTableQuery<T> query = null);

        IMobileServiceTableQuery<T> CreateQuery();
    }

    internal class MobileServiceSyncTable<T> : IMobileServiceSyncTable<T>
    {
        static readonly PropertyInfo Id = typeof(T).GetProperty("id");

        readonly MobileServiceSyncContext context;

        internal MobileServiceSyncTable(MobileServiceSyncContext context)
        {
            this.context = context;
        }

        public Task InsertAsync(T instance)
        {
            return Task.Run(() =>
            {
                if (string.IsNullOrEmpty((string)Id.GetValue(instance)))
                {
                    Id.SetValue(instance, Guid.NewGuid().ToString());
                }
                Change(instance, PendingOperation.Insert);
            });
        }

        public Task UpdateAsync(T instance)
        {
            return Task.Run(() => Change(instance, PendingOperation.Update));
        }

        public Task DeleteAsync(T instance)
        {
            return Task.Run(() => Change(instance, PendingOperation.Delete));
        }

        public Task<T> LookupAsync(string id)
        {
            return Task.Run(() => context.Opened().Lookup<T>(id));
        }

        public async Task PullAsync(string queryId, IMobileServiceTableQuery<T> query, PullOptions pullOptions = null)
        {
            await context.PushAsync().ConfigureAwait(false);
            List<T> rows = await context.GetTableAsync<T>(typeof(T).Name).ConfigureAwait(false);
            await Task.Run(() => context.Opened().Merge(Filter(query, rows).ToList())).ConfigureAwait(false);
        }

        public Task PurgeAsync(IMobileServiceTableQuery<T> query = null)
        {
            return Task.Run(() =>
            {
                MobileServiceSQLiteStore store = context.Opened();
                store.Purge<T>(query == null ? null : Filter(query, store.ReadAll<T>()).Select(r => (string)Id.GetValue(r)).ToList());
            });
        }

        public IMobileServiceTableQuery<T> CreateQuery()
        {
            return new MobileServiceTableQuery<T>(() => context.Opened().ReadAll<T>());
        }

        public IMobileServiceTableQuery<T> Where(Expression<Func<T, bool>> predicate)
        {
            return CreateQuery().Where(predicate);
        }

        public IMobileServiceTableQuery<T> OrderBy<TKey>(Expression<Func<T, TKey>> keySelector)
        {
            return CreateQuery().OrderBy(keySelector);
        }

        public IMobileServiceTableQuery<T> OrderByDescending<TKey>(Expression<Func<T, TKey>> keySelector)
        {
            return CreateQuery().OrderByDescending(keySelector);
        }

        public IMobileServiceTableQuery<T> ThenBy<TKey>(Expression<Func<T, TKey>> keySelector)
        {
            return CreateQuery().ThenBy(keySelector);
        }

        public IMobileServiceTableQuery<T> ThenByDescending<TKey>(Expression<Func<T, TKey>> keySelector)
        {
            return CreateQuery().ThenByDescending(keySelector);
        }

        public IMobileServiceTableQuery<TResult> Select<TResult>(Expression<Func<T, TResult>> selector)
        {
            return CreateQuery().Select(selector);
        }

        public IMobileServiceTableQuery<T> Skip(int count)
        {
            return CreateQuery().Skip(count);
        }

        public IMobileServiceTableQuery<T> Take(int count)
        {
            return CreateQuery().Take(count);
        }

        public Task<List<T>> ToListAsync()
        {
            return CreateQuery().ToListAsync();
        }

        public Task<IEnumerable<T>> ToEnumerableAsync()
        {
            return CreateQuery().ToEnumerableAsync();
        }

        void Change(T instance, string kind)
        {
            context.Opened().Change(instance, kind, JsonConvert.SerializeObject(instance, MobileServiceSyncContext.Json));
        }

        static IEnumerable<T> Filter(IMobileServiceTableQuery<T> query, IEnumerable<T> rows)
        {
            MobileServiceTableQuery<T> local = query as MobileServiceTableQuery<T>;
            return local == null ? rows : local.Filter(rows);
        }
    }
}
