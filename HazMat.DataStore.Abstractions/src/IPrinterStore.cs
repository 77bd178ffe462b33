/*
 * Store of HZP_Printers rows, adding two list lookups: by zone, with both parameters optional, and
 * by site plus printer.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IPrinterStore : IBaseStore<HZP_Printers>
    {
        Task<IEnumerable<HZP_Printers>> GetItemsByZoneAsync(bool forceRefresh = true, string zone="");
        Task<IEnumerable<HZP_Printers>> GetPrinterBySiteAndPrinter(string Site, string Printer);
    }
}
