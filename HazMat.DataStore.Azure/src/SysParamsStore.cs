/*
 * Exposes the HZT_SysParams records through the inherited BaseStore operations, adding only its
 * identifier value.
 */
using System.Linq.Expressions;
using Microsoft.WindowsAzure.MobileServices;
using HazMat.DataObjects;
using HazMat.DataStore.Abstractions;

namespace HazMat.DataStore.Azure
{
	public class SysParamsStore : BaseStore<HZT_SysParams>, ISysParamsStore
	{
		public override string identifier { get => "HZT_SysParams"; }
	}
}
