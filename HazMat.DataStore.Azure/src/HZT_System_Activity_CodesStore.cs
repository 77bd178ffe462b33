using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;
using HazMat.Utils.Helpers;

namespace HazMat.DataStore.Azure
{
    /// <summary>
    /// The codes of the activities that the system history records.
    /// </summary>
    public class HZT_System_Activity_CodesStore : BaseStore<HZT_System_Activity_Codes>, IHZT_System_Activity_CodesStore
    {
        public override string identifier => "HZT_System_Activity_Codes";
    }
}
