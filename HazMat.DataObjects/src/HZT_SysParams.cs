/*
 * Holds one set of installation-wide settings as a flat property bag derived from BaseDataObject,
 * with no logic of its own. Every rule about which values are valid therefore lives in the code
 * that fills and reads it. Nearly all non-string properties are nullable, so a setting that was
 * never stored reads as null rather than zero or a default date. Callers must check HasValue
 * before using Value.
 */
using System;

namespace HazMat.DataObjects
{
	public class HZT_SysParams :BaseDataObject
    {
		
        /// <summary>
        /// The key is a string, not a number, so lookups must match it as text.
        /// </summary>
        public string HZ_SysParamsKey { get; set; } 

        public string HZ_InstallationName { get; set; }

        public string HZ_InstallationPath { get; set; }

        /// <summary>
        /// Nullable, so an unset date reads as null rather than DateTime.MinValue.
        /// </summary>
        public DateTime? HZ_InstallationDate { get; set; }

        public string HZ_InstallationDataBaseRev { get; set; }

        /// <summary>
        /// A nullable float, so the timeout can hold fractions; read Value only after checking
        /// HasValue.
        /// </summary>
        public float? HZ_PanelTimeout { get; set; }

        public string HZ_AuditOutput { get; set; }

        public string HZ_TimeoutIdentityEntry { get; set; }

        public string HZ_TransidentityEntry { get; set; }

        public string HZ_DataIDType { get; set; }

        public string HZ_DefaultExternalFormat { get; set; }

        public string HZ_DefaultInternalFormat { get; set; }

        public string HZ_ProductPath { get; set; }

        public string HZ_ProductTableName { get; set; }

        public string HZ_ProductFieldName { get; set; }

        public string HZ_ProductFieldDesc { get; set; }

        public string HZ_ProductFieldUOM { get; set; }

        public string HZ_OrderPath { get; set; }

        public string HZ_OrderTableName { get; set; }

        public string HZ_OrderFieldNumber { get; set; }

        public string HZ_OrderFieldLot { get; set; }

        public string HZ_APITrackingID { get; set; }

        public string HZ_APIMoveCombine { get; set; }

        public string HZ_APIShip { get; set; }

        /// <summary>
        /// A nullable decimal, so comparing weights against it avoids binary floating-point
        /// rounding.
        /// </summary>
        public decimal? HZ_CombineWeightTolerance { get; set; }

        public string HZ_TFNTemplate { get; set; }

        public string HZ_DefaultNotifier { get; set; }

        /// <summary>
        /// Width and length are nullable shorts, so each must fit in -32768 to 32767 and reads null
        /// when unset.
        /// </summary>
        public short? HZ_LoadPlanWidth { get; set; }

        public short? HZ_LoadPlanLength { get; set; }

        public string HZ_ShippingTemplatePath { get; set; }

        public string HZ_ShippingDocumentPath { get; set; }

        /// <summary>
        /// A decimal percentage, so a value such as 12.5 is held exactly.
        /// </summary>
        public decimal? HZ_CostComparisonPercent { get; set; }

        public string HZ_CurrentCostingYear { get; set; }

        public string HZ_DefaultSite { get; set; }

        public string HZ_DefaultZone { get; set; }

        public string HZ_MetricTonnesUOM { get; set; }

        public string HZ_KgUOM { get; set; }

        public string HZ_PercentageUOM { get; set; }

        public string HZ_ReportingUOM { get; set; }

        public short? HZ_DefalutLicExpiryDays { get; set; }

        public decimal? HZ_SplitPercentIgnore { get; set; }

        public string HZ_ConMachineName { get; set; }

        public string HZ_ConDataBaseName { get; set; }

        public string HZ_ConAppendName { get; set; }

        public string HZ_eMail { get; set; }

        public string HZ_eMailSenderName { get; set; }

        public string HZ_eMailServerName { get; set; }

        public string HZ_eMailSenderUserid { get; set; }

        public string HZ_eMailSenderPwd { get; set; }

        public string HZ_DefaultLicDayCode { get; set; }

        public string HZ_DefaultLicQtyCode { get; set; }

        public decimal? HZ_DefaultLabSmallQty { get; set; }

        public string HZ_CountryCode { get; set; }

        /// <summary>
        /// These installation flags are strings, not bools, so callers test them by comparing text,
        /// and null is a possible third state.
        /// </summary>
        public string HZ_USInstallation { get; set; }

        public string HZ_UKInstallation { get; set; }

        public string HZ_IEInstallation { get; set; }

        public string HZ_HazOnlyOverride { get; set; }

        public string HZ_DefaultMenu { get; set; }

        public string HZ_BudgetLevel { get; set; }

        public short? HZ_DeviceMessageInterval { get; set; }

        public DateTime? HZ_YearStartDate { get; set; }

        public string HZ_DefaultAgeMethod { get; set; }

        public string HZ_PreWastePrefix { get; set; }

        public short? HZ_NoOfflineIDsToAllocate { get; set; }

        public string HZ_CommonDatabase { get; set; }

        public string HZ_InstallationDataBaseType { get; set; }

        public string HZ_ReportServer { get; set; }

        /// <summary>
        /// For the password settings, the length, day and history values are nullable shorts, while
        /// upper, lower and special are strings.
        /// </summary>
        public short? HZ_MinPwdlength { get; set; }

        public string HZ_PwdUpper { get; set; }

        public string HZ_PwdLower { get; set; }

        public string HZ_PwdSpecial { get; set; }

        public short? HZ_PwdDays { get; set; }

        public short? HZ_PwdHistory { get; set; }

        public string HZ_ModelInstallation { get; set; }
        /// <summary>
        /// Held as a string like the other flags, so null, empty and any text are all possible.
        /// </summary>
        public string HZ_ManuallyClassifyMixedWasteUnits_YN { get; set; }
	}
}
