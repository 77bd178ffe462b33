using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;

namespace HazMat.DataStore.Azure
{
    /// <summary>
    /// The types that group the system activity codes.
    /// </summary>
    public class HZT_System_Activity_TypesStore : BaseStore<HZT_System_Activity_Types>, IHZT_System_Activity_TypesStore
    {
        public override string identifier => "HZT_System_Activity_Types";
    }
}
