/*
 * Store of HZP_MobileMenusAppletDetails rows, adding a list lookup by menu item and app, with
 * forceRefresh required as the first argument.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IMobileMenusAppletDetailsStore : IBaseStore<HZP_MobileMenusAppletDetails>
    {
        Task<IEnumerable<HZP_MobileMenusAppletDetails>> GetMobileMenusAppletDetailsByApp(bool forceRefresh, string menuItem, string app);
    }
}
