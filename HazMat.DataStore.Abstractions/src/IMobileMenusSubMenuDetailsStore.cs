/*
 * Store of HZP_MobileMenusSubMenuDetails rows, adding a list lookup by main menu, with
 * forceRefresh required as the first argument.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IMobileMenusSubMenuDetailsStore : IBaseStore<HZP_MobileMenusSubMenuDetails>
    {
        Task<IEnumerable<HZP_MobileMenusSubMenuDetails>> GetMobileMenusSubMenuDetailsByMainMenu(bool forceRefresh, string menu);
    }
}
