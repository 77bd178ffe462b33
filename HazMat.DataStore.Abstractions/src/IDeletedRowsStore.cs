/*
 * Store of HZT_DeletedRows rows, with only IBaseStore's inherited members.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HazMat.DataObjects;

namespace HazMat.DataStore.Abstractions
{
    public interface IDeletedRowsStore : IBaseStore<HZT_DeletedRows>
    {
    }
}
