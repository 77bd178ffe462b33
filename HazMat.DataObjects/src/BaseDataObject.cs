/*
 * Gives each new data object an upper-case GUID string as its id, which is serialized to JSON as
 * "id". getValue returns an empty string unless a subclass overrides it.
 */
using System;
using Newtonsoft.Json;
using MvvmHelpers;

namespace HazMat.DataObjects
{
	public class BaseDataObject : ObservableObject, IBaseDataObject
	{
		public BaseDataObject()
		{
			id = System.Guid.NewGuid().ToString().ToUpper();
		}

		[JsonProperty(PropertyName = "id")]
		public string id { get; set; }

		public byte[] version { get; set; }

		public virtual string getValue()
		{
			return "";
		}


	}


}
