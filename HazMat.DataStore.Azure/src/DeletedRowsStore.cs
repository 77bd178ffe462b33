using System;
using System.Threading.Tasks;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using Microsoft.WindowsAzure.MobileServices;
using Microsoft.WindowsAzure.MobileServices.Sync;
using Plugin.Connectivity;
using SQLite;
using Xamarin.Forms;

using HazMatDLL;

namespace HazMat.DataStore.Azure
{
    /// <summary>
    /// This class synchronizes with Azure.
    /// After each sync, it goes through each record in the
    /// HZT_DeletedRows entity and deletes each specified record 
    /// in the table specified in HZT_DeletedRows.  
    /// </summary>
    public class DeletedRowsStore :BaseStore<HZT_DeletedRows>, IDeletedRowsStore
    {
        public override async Task<bool> InsertAsync(HZT_DeletedRows item)
        {
            await InitializeStore().ConfigureAwait(false);
            await Table.InsertAsync(item).ConfigureAwait(false);

            return true;
        }

        public override async Task<bool> SyncAsync()
        {
            if (!CrossConnectivity.Current.IsConnected) { return false; }
            try
            {
                await InitializeStore().ConfigureAwait(false);
                // Deletions are applied only after a successful pull, so the list being processed
                // is the latest one from the server.
                if (!(await PullLatestAsync().ConfigureAwait(false))) { return false; }
                await ProcessDeletedRows().ConfigureAwait(false);
            }   
            catch (Exception)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Iterates through the HZT_DeletedRows table and  
        /// deletes each specified record in the table specified
        /// in HZT_DeletedRows.  
        /// </summary>
        private async Task ProcessDeletedRows()
        {
            var listRecs = await Table.ToListAsync().ConfigureAwait(false);

            try
            {
                SQLiteConnection conn = DependencyService.Get<ISQLite>().GetConnection(false);

                foreach (HZT_DeletedRows hzt in listRecs)
                {
                    // Each delete is caught on its own, so one bad table name or id does not stop
                    // the remaining deletions.
                    try
                    {
                        // Table names cannot be bound as parameters, so the name is quoted as an
                        // identifier with embedded quotes doubled to keep it inside the quotes.
                        // The id is bound as a parameter.
                        conn.Execute(string.Format("DELETE FROM \"{0}\" WHERE id = ?", hzt.HZ_TableName.Replace("\"", "\"\"")), hzt.HZ_DeletedID);
                    }
                    catch (Exception) 
                    {                        
                    }
                }

                conn.Close();
                conn.Dispose();
                
                // Clears the local deletion list once every entry has been attempted, so the same
                // entries are not processed again.
                await Table.PurgeAsync();
            }
            catch (Exception)
            {
            }
        }

        public override string identifier
        {
            get { return "DeletedRowsStore"; }
        }
    }
}
