/*
 * Store contract for HZT_UN_Images rows. It adds a list lookup by image ID whose forceRefresh
 * defaults to false.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IUN_ImagesStore : IBaseStore<HZT_UN_Images>
    {
        Task<IEnumerable<HZT_UN_Images>> GetByImageID(string imageID, bool forceRefresh = false);
    }
}
