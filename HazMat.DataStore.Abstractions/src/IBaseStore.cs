using System.Collections.Generic;
using System.Threading.Tasks;

namespace HazMat.DataStore.Abstractions
{
    /// <summary>
    /// What every table store offers: its rows, the changes it queues for the back end, its sync
    /// and the drop of its local table.
    /// </summary>
    public interface IBaseStore<T>
    {
        Task<IEnumerable<T>> GetItemsAsync(bool forceRefresh = true);
        Task<bool> InsertAsync(T item);
        Task<bool> UpdateAsync(T item);
        Task<bool> RemoveAsync(T item);
        Task<bool> SyncAsync();
        void DropTable();
    }
}
