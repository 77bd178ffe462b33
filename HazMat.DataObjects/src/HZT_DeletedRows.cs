/*
 * Holds three strings, a row id, a table name and an action, with no logic.
 */
using HazMat.DataObjects;
using MvvmHelpers;
using Newtonsoft.Json;

namespace HazMat.DataObjects
{
	public class HZT_DeletedRows : BaseDataObject
	{
		public string HZ_DeletedID { get; set; }
		public string HZ_TableName { get; set; }
		public string HZ_DBAction { get; set; }
	}
}
