/*
 * Store of HZT_System_Activity_Codes rows, with only the members inherited from IBaseStore.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZT_System_Activity_CodesStore : IBaseStore<HZT_System_Activity_Codes>
    {
    }
}
