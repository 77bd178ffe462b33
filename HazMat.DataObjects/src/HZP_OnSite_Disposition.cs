/*
 * One on-site disposition record for an installation. It tracks four stages (created, printed,
 * disposed and costed), each with a timestamp, a user ID and a full user name, plus an optional
 * allocated cost, document and classification flags held as strings, a sequence number and a
 * disposal site and zone.
 */
using System;

namespace HazMat.DataObjects
{
    public class HZP_OnSite_Disposition : BaseDataObject
    {
        public string HZ_InstallationCode { get; set; }
        public string HZ_DispositionID { get; set; }
        public string HZ_DispositionDescription { get; set; }
        /// <summary>
        /// Not nullable, unlike the other stage timestamps, so it reads as DateTime.MinValue until
        /// it is assigned.
        /// </summary>
        public DateTime HZ_DateTimeCreated { get; set; }
        public DateTime? HZ_DateTimePrinted { get; set; }
        public DateTime? HZ_DateTimeDisposed { get; set; }
        public DateTime? HZ_DateTimeCosted { get; set; }
        public string HZ_UserCreated { get; set; }
        public string HZ_UserPrinted { get; set; }
        public string HZ_UserDisposed { get; set; }
        public string HZ_UserCosted { get; set; }
        public string HZ_FullUserCreated { get; set; }
        public string HZ_FullUserPrinted { get; set; }
        public string HZ_FullUserDisposed { get; set; }
        public string HZ_FullUserCosted { get; set; }
        /// <summary>
        /// Nullable, so a disposition that has not been costed yet can be told apart from one
        /// costed at zero.
        /// </summary>
        public decimal? HZ_AllocatedCost { get; set; }
        public string HZ_DocumentationInvalid { get; set; }
        public string HZ_Annex { get; set; }
        public string HZ_Technology { get; set; }
        public string HZ_DocList { get; set; }
        public string HZ_Hazardous { get; set; }
        public int? HZ_Seq { get; set; }
        public string HZ_ForceDRCode { get; set; }
        public string HZ_DisposalSite { get; set; }
        public string HZ_DisposalZone { get; set; }
        public string HZ_Comment { get; set; }
    }
}
