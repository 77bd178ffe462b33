/*
 * Holds one user row with login, location and device details, raw byte arrays for iv and HZ_Logo,
 * and a server UTC timestamp.
 */
using System;

namespace HazMat.DataObjects
{
	public class HZT_Users:BaseDataObject
	{
		public string HZ_User { get; set; }// varchar(10)

		public string HZ_Password { get; set; }// varchar(10)

		public string HZ_InstallationCode { get; set; }// varchar(20)

		public string HZ_SyncAddress { get; set; }// varchar(255)

		public string HZ_FullName { get; set; }// varchar(50)

		public string HZ_InitialMenu { get; set; }// varchar(20)

		public string HZ_Site { get; set; }// varchar(20)

		public string HZ_Zone { get; set; }// varchar(20)

		public byte[] iv { get; set; } // varbinary(max)

		public string HZ_DeviceID { get; set; }// varchar(255)

		public byte[] HZ_Logo { get; set; }// image

        /// <summary>
        /// Non-nullable, so an unset value reads as DateTime.MinValue rather than null.
        /// </summary>
        public DateTime ServerUTCDateTime { get; set; }

	
	}
}
