/*
 * Store contract for HZP_UN_Hazard_Classes rows. It adds a list lookup by hazard class whose
 * forceRefresh defaults to false.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IUN_Hazard_ClassesStore : IBaseStore<HZP_UN_Hazard_Classes>
    {
        Task<IEnumerable<HZP_UN_Hazard_Classes>> GetByHazardClass(string hazardClass, bool forceRefresh = false);
    }
}
