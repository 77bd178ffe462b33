/*
 * Reads tracking-ID extension records from a table exposed by BaseStore, filtering by tracking ID,
 * serial number or type. Every method awaits InitializeStore before using Table, and only
 * GetItemsAsync calls PullLatestAsync first, when forceRefresh is true.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

using Xamarin.Forms;

using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using System.Linq.Expressions;

namespace HazMat.DataStore.Azure
{
    public class TrackingidExtensionStore : BaseStore<HZP_TrackingID_Extension>, ITrackingID_ExtensionStore
    {
        public override async Task<IEnumerable<HZP_TrackingID_Extension>> GetItemsAsync(bool forceRefresh = true)
        {
            await InitializeStore().ConfigureAwait(false);
            // With the default true, each call pulls before reading; pass false to read only what
            // Table already holds.
            if (forceRefresh)
            {
                await PullLatestAsync()
                    .ConfigureAwait(false);
            }

            return await Table.ToListAsync()
                .ConfigureAwait(false);

        }



        public async Task<IEnumerable<HZP_TrackingID_Extension>> GetTrackingID(string TrackingID)
        {
            try
            {
                await InitializeStore().ConfigureAwait(false);
                // Both sides are upper-cased and trimmed, so " ab12" matches "AB12"; any exception
                // yields null instead of an empty list.
                return await Table.Where(t => t.HZ_Trackingid.ToUpper().Trim() == TrackingID.ToUpper().Trim()).ToListAsync().ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                return null;
            }
        }


        public async Task<HZP_TrackingID_Extension> GetTrackingIDBySerial(string serial)
        {
            try
            {
                await InitializeStore().ConfigureAwait(false);
                var item = await Table.Where(t => t.HZ_SerialNo.ToUpper().Trim() == serial.ToUpper().Trim()).ToListAsync().ConfigureAwait(false);

                // No match gives null; with several matches the first in list order is returned.
                return item.FirstOrDefault();
            }
            catch (Exception ex)
            {
                throw ex;
            }

        }

        public async Task<IEnumerable<HZP_TrackingID_Extension>> GetItemsByType(string type)
        {
            await InitializeStore().ConfigureAwait(false);
            // Same case- and whitespace-insensitive match as the tracking ID lookup, but without a
            // catch, so exceptions reach the caller.
            var items = await Table.Where(t => t.HZ_Type.ToUpper().Trim() == type.ToUpper().Trim()).ToListAsync().ConfigureAwait(false);
            return items;
        }

        public override string identifier
        {
            get
            {
                return "TrackingID_Extension";
            }
        }
    }
}
