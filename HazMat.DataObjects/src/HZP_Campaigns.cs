/*
 * Campaign record for an installation and site with a description, a password, the creator, a
 * creation date and a completion flag held as a string. The expiry date and the expiry time are
 * kept as two separate nullable values.
 */
using Newtonsoft.Json;
using System;

namespace HazMat.DataObjects
{
	public class HZP_Campaigns : BaseDataObject
	{
		public string HZ_InstallationCode { get; set; }
		public string HZ_Campaign { get; set; }
		public string HZ_Description { get; set; }
		public string HZ_Site { get; set; }
		public DateTime? HZ_DateExpires { get; set; }
		public DateTime? HZ_TimeExpires { get; set; }
		public string HZ_Password { get; set; }
		public string HZ_CreatedBy { get; set; }
		public DateTime? HZ_DateCreated { get; set; }
		public string HZ_Complete_YN { get; set; }

	}
}
