/*
 * Store of HZP_Business_Cards rows, with only the members inherited from IBaseStore.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IHZP_Business_CardsStore : IBaseStore<HZP_Business_Cards>
    {
    }
}
