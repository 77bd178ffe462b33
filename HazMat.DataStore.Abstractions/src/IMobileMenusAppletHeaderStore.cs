/*
 * Store of HZP_MobileMenusAppletHeader rows, adding a list lookup by main menu. Here forceRefresh
 * must be given, unlike GetItemsAsync's default of true.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IMobileMenusAppletHeaderStore : IBaseStore<HZP_MobileMenusAppletHeader>
    {
        Task<IEnumerable<HZP_MobileMenusAppletHeader>> GetMobileMenusAppletHeaderByMainMenu(bool forceRefresh, string Menu);
    }
}
