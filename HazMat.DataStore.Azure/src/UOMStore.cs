using Microsoft.WindowsAzure.MobileServices;
using HazMat.DataStore.Abstractions;
using HazMat.DataObjects;

namespace HazMat.DataStore.Azure
{
    /// <summary>
    /// Has no overrides, so listing and pulling work as BaseStore defines them.
    /// </summary>
    public class UOMStore : BaseStore<HZT_UOM>, IUOMStore
    {
        //Nothing defined here because we want to use BaseStore's definition of GetItemsAsync
        public override string identifier { get { return "HZT_UOM"; } }
    }
}
