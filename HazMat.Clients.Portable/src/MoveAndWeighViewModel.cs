/*
 * Drives a screen that collects storage units one at a time, works out how much each unit's
 * recorded weight or volume should change, and then moves them all to one target zone. Each unit
 * is edited in the working oMoveAndWeigh object. Assigning unitObject clears the previous unit's
 * state, then looks up the unit type, tare, waste profile, units of measure and current quantity.
 * Every later change to weight, unit of measure or tare reruns calculateQtyToTransact.
 * addContainerToListOfContainers checks the working entry, appends it to list_oMoveAndWeigh and
 * starts a new one; moveAndWeighContainers then updates each listed unit, writes history,
 * overwrites weights and resets unit age. WasteProfiles, UOMs and UnitTypes must be filled before
 * a unit is set, because the unit lookups search those collections rather than the stores.
 */
using Plugin.Geolocator.Abstractions;
using HazMat.DataStore.Abstractions;
using HazMat.DataObjects;
using HazMat.Utils.Helpers;
using MvvmHelpers;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Net.Http;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using Xamarin.Forms;
using static HazMat.DataObjects.HelperObjects.Enums;
using HazMatDLL;

namespace HazMat.Clients.Portable
{
    /// <summary>
    /// Most bindable properties read and write straight through to oMoveAndWeigh rather than to
    /// fields of their own. Whenever that object is replaced, those properties report the new
    /// object's values.
    /// </summary>
    public class MoveAndWeighViewModel : ViewModelBase
    {
        /// <summary>
        /// Holds the entry being edited. Once it is added to list_oMoveAndWeigh, a fresh instance
        /// replaces it, so the list keeps the earlier instances.
        /// </summary>
        public MoveAndWeighObject oMoveAndWeigh;
        /// <summary>
        /// Passed as the refresh flag to the store lookups. Within this class it is only read,
        /// never assigned.
        /// </summary>
        bool forceRefresh;
        /// <summary>
        /// Result of the most recent conversion or check. ConvertUom also writes it whenever it
        /// calls the conversion library, so each caller reads it straight after its own call.
        /// </summary>
        cRetval cRV;

        HZP_Zone _targetZoneObject;
        /// <summary>
        /// Count of entries added so far. It is set after each successful
        /// addContainerToListOfContainers.
        /// </summary>
        int _NumberOfContainersSpecified;
        public ObservableRangeCollection<MoveAndWeighObject> list_oMoveAndWeigh { get; }
        public ObservableRangeCollection<HZP_Zone> Zones { get; } = new ObservableRangeCollection<HZP_Zone>();
        public ObservableRangeCollection<HZP_Waste_Master> WasteProfiles { get; } = new ObservableRangeCollection<HZP_Waste_Master>();
        public ObservableRangeCollection<HZT_UOM_Types> UOMs { get; } = new ObservableRangeCollection<HZT_UOM_Types>();
        public ObservableRangeCollection<HZP_Scales> Scales { get; } = new ObservableRangeCollection<HZP_Scales>();
        public ObservableRangeCollection<HZP_Storage_Unit_Types> UnitTypes { get; } = new ObservableRangeCollection<HZP_Storage_Unit_Types>();

        string msg = "";
        /// <summary>
        /// Keeps the last 15 characters of the device ID, or the whole ID when it is 15 characters
        /// or shorter. For a 20-character ID, Substring(5, 15) drops the first five characters. The
        /// result is used as the zone code that CreateZoneForDeviceIDIfNotExistsAndSetAsTargetZone
        /// looks up or creates.
        /// </summary>
        string deviceZoneID = Globals.DeviceID.Length <= 15 ? Globals.DeviceID : Globals.DeviceID.Substring(Globals.DeviceID.Length - 15, 15);

        HZP_XRef_Unit_Types_Weight _XRef_Unit_Types_Weight;
        HZP_Storage_Unit_Types _unitTypeObject;

        /// <summary>
        /// The tare that applies to the current unit, taken from the unit itself or else from its
        /// unit type. The unitObject setter fills it in, and calculateQtyToTransact subtracts it
        /// from the new weight.
        /// </summary>
        decimal? _tareWeightOfUnitOrUnitType;
        string _tareUOMOfUnitOrUnitType;

        bool _includeTareWeight;

        /// <summary>
        /// Failure flags set when a unit-of-measure conversion or the tare subtraction could not be
        /// done. addContainerToListOfContainers refuses the entry while a relevant flag is set.
        /// </summary>
        bool _cantConvertCurrentWeightVolume;
        bool _cantConvertScalesWeightVolume;
        bool _cantCalculateNewWeightVolumeLessTare;

        /// <summary>
        /// Messages paired with the flags above. They hold the text returned by the failed
        /// conversion so it can be shown to the user.
        /// </summary>
        string _text_CantConvertCurrentWeightVolume = "";
        string _text_CantConvertScalesWeightVolume = "";
        string _text_CantCalculateNewWeightVolumeLessTare = "";

        HZP_Scales _scalesObject;

        /// <summary>
        /// The unit's current quantity expressed in newUOMObject. It is filled by reference from
        /// ConvertUom, and the currentWeightVolume setter resets it to the unconverted value.
        /// </summary>
        decimal? _currentWeightVolumeInNewUOM;
        /// <summary>
        /// The new weight minus the converted tare. It is null whenever tare isn't being subtracted
        /// or the subtraction failed.
        /// </summary>
        decimal? _newWeightVolumeLessTare;

        /// <summary>
        /// oMoveAndWeigh has to exist before SetParams runs, because the parameter properties store
        /// their values on it.
        /// </summary>
        public MoveAndWeighViewModel(INavigation navigation, List<HZP_MobileMenusAppletDetails> appParams): base(navigation)
        {
            oMoveAndWeigh = new MoveAndWeighObject();
            list_oMoveAndWeigh = new ObservableRangeCollection<MoveAndWeighObject>();

            // Copies the applet parameters into the flags on the working entry.
            SetParams(appParams);
        }

        /// <summary>
        /// The call is async void, so callers can't await it, and Zones fills only when the store
        /// returns. Zones is reloaded only when it is empty or when reload is true.
        /// </summary>
        public async void PopulateZones(bool reload = false)
        {
            if (Zones.Count <= 0 || reload)
                Zones.ReplaceRange(await StoreManager.ZoneStore.GetItemsAsync(forceRefresh));
        }

        /// <summary>
        /// Loads the profiles once: a list that already has items is left as it is. The call is
        /// async void and can't be awaited.
        /// </summary>
        public async void PopulateWasteProfiles()
        {
            if (WasteProfiles.Count <= 0)
                WasteProfiles.ReplaceRange(await StoreManager.WasteMasterStore.GetItemsAsync(forceRefresh));
        }

        /// <summary>
        /// Loads the units of measure once, in the same way as the other Populate methods. Until
        /// this completes, UOM matching in the unitObject setter finds nothing.
        /// </summary>
        public async void PopulateUOMs()
        {
            if (UOMs.Count <= 0)
                UOMs.ReplaceRange(await StoreManager.UOMTypeStore.GetItemsAsync(forceRefresh));
        }

        /// <summary>
        /// Loads the scales once. It is skipped when Scales already has items.
        /// </summary>
        public async void PopulateScales()
        {
            if (Scales.Count <= 0)
                Scales.ReplaceRange(await StoreManager.ScaleStore.GetItemsAsync(forceRefresh));
        }

        /// <summary>
        /// Loads the unit types once. The unitObject setter matches HZ_UnitType against this list,
        /// so an empty list leaves unitTypeObject null.
        /// </summary>
        public async void PopulateUnitTypes()
        {
            if (UnitTypes.Count <= 0)
                UnitTypes.ReplaceRange(await StoreManager.StorageUnitTypeStore.GetItemsAsync(forceRefresh));
        }

        /// <summary>
        /// Recognises three parameter names after trimming; any other name is ignored. A value
        /// counts as true only when its trimmed text is exactly "YES", which is case-sensitive, so
        /// "Yes" gives false. If a name appears twice, the later entry wins.
        /// </summary>
        void SetParams(List<HZP_MobileMenusAppletDetails> appParams)
        {
            foreach (HZP_MobileMenusAppletDetails p in appParams)
            {
                switch (p.HZ_ParamName.Trim())
                {
                    case "AllowQueryScales":
                        allowQueryScales = p.HZ_ParamValue.Trim() == "YES" ? true : false;
                        break;
                    case "DeviceIsTargetZone":
                        deviceIsTargetZone = p.HZ_ParamValue.Trim() == "YES" ? true : false;
                        break;
                    case "DisplayIfDeviceIsTargetZone":
                        displayIfDeviceIsTargetZone = p.HZ_ParamValue.Trim() == "YES" ? true : false;
                        break;
                }
            }
        }

        /// <summary>
        /// This flag and the two below are stored on the working oMoveAndWeigh, not in a field of
        /// this class.
        /// </summary>
        public bool deviceIsTargetZone
        {
            get { return oMoveAndWeigh.PARAM_DeviceIsTargetZone; }
            set { oMoveAndWeigh.PARAM_DeviceIsTargetZone = value; }
        }

        public bool displayIfDeviceIsTargetZone
        {
            // Reads true only when both the display flag and the device-is-target flag are set.
            // Setting it alone has no visible effect unless DeviceIsTargetZone is also on.
            get { return oMoveAndWeigh.PARAM_DisplayIfDeviceIsTargetZone && oMoveAndWeigh.PARAM_DeviceIsTargetZone; }
            set { oMoveAndWeigh.PARAM_DisplayIfDeviceIsTargetZone = value; }
        }

        public bool deviceIsNotTargetZone
        { get { return !oMoveAndWeigh.PARAM_DeviceIsTargetZone; } }

        public bool allowQueryScales
        {
            get { return oMoveAndWeigh.PARAM_AllowQueryScales; }
            set { oMoveAndWeigh.PARAM_AllowQueryScales = value; }
        }

        /// <summary>
        /// First tries to select an existing zone whose code equals deviceZoneID. If none exists,
        /// it makes sure a MOBILE zone type and a MOBILE department exist, inserts the device zone,
        /// reloads Zones and selects it. The method is async void, so callers can't await it or
        /// learn whether it succeeded.
        /// </summary>
        public async void CreateZoneForDeviceIDIfNotExistsAndSetAsTargetZone()
        {
            bool zoneFound = await setTargetZoneByString(deviceZoneID);

            if (!zoneFound)
            {
                /* DeviceID is the same as the standard HazMat device Zones */
                /* Create a zone with the device ID using standard zone settings */
                /* Check if the Zone Type MOBILE exists, if not, create it */

                if (await StoreManager.ZoneTypesStore.GetZoneTypeByName("MOBILE") == null)
                {
                    // This zone type is inserted only when a lookup by the name MOBILE returns
                    // null, so repeated runs don't insert it again.
                    HZP_Zone_Types oZoneType = new HZP_Zone_Types
                    {
                        HZ_ZoneType = "MOBILE",
                        HZ_Description = "Mobile Zone (Auto-Gen)",
                        HZ_ComplianceZone = "N",
                        HZ_WasherZone = "N",
                        HZ_IsDisposalZone_YN = "N",
                        HZ_DefaultDestroyUnit_YN = "N",
                        HZ_AccumulationZone_YN = "N"
                    };

                    await StoreManager.ZoneTypesStore.InsertAsync(oZoneType);
                }

                /* Check if the Department MOBILE exists, if not, create it */
                if (await StoreManager.DepartmentStore.GetDepartmentByName("MOBILE") == null)
                {
                    // The department takes the signed-in user's site, as the new zone below does.
                    HZP_Department oDepartment = new HZP_Department
                    {
                        HZ_Site = Globals.user.HZ_Site,
                        HZ_Dept = "MOBILE",
                        HZ_Description = "Mobile Dept. (Auto-Gen)",
                        HZ_RecoveryTarget = Convert.ToInt16(0)
                    };

                    await StoreManager.DepartmentStore.InsertAsync(oDepartment);
                }

                // The new zone takes deviceZoneID as its code and refers to the MOBILE type and
                // department, which were ensured above.
                HZP_Zone oZone = new HZP_Zone
                {
                    HZ_Site = Globals.user.HZ_Site,
                    HZ_Zone = deviceZoneID,
                    HZ_Description = "Mobile Zone (Auto-Gen)",
                    HZ_LocationReqd = "N",
                    HZ_Dept = "MOBILE",
                    HZ_HazOnly = "N",
                    HZ_NonHazOnly = "N",
                    HZ_DefaultDays = 60,
                    HZ_Active = "0",
                    HZ_ZoneType = "MOBILE",
                    HZ_MoveSignoffNeeded = "N",
                    HZ_DestroyUnit_YN = "N",
                    HZ_IsToBeInspected_YN = "N",
                    HZ_InspectionIsMandatory_YN = "N",
                    HZ_InspectUnitQty_YN = "N",
                    HZ_UnitQtyIsMandatory_YN = "N",
                    HZ_ExcludeFromInventory_YN = "N"
                };

                await StoreManager.ZoneStore.InsertAsync(oZone);

                // The zones are reloaded and awaited here so the next lookup sees the new zone.
                Zones.ReplaceRange(await StoreManager.ZoneStore.GetItemsAsync(forceRefresh));

                // The result of this second lookup is discarded. If the zone still can't be found,
                // targetZoneObject stays null, and moveAndWeighContainers later stops with the
                // Target_Zone_Required message.
                await setTargetZoneByString(deviceZoneID);
            }
        }

        /// <summary>
        /// Loads Zones from the store only when the list is empty, then matches codes without
        /// regard to case. The stored code is uppercased and trimmed, but the argument is only
        /// uppercased, so surrounding spaces in the argument prevent a match. The result is
        /// assigned even when it is null, which clears any earlier target, and the return value
        /// says whether a zone was found.
        /// </summary>
        public async Task<bool> setTargetZoneByString(string zone)
        {
            if (Zones.Count <= 0)
                Zones.ReplaceRange(await StoreManager.ZoneStore.GetItemsAsync(false));

            targetZoneObject = Zones.Where(z => z.HZ_Zone.ToUpper().Trim() == zone.ToUpper()).FirstOrDefault();

            if (targetZoneObject == null)
                return false;
            else
                return true;
        }

        /// <summary>
        /// A change notification is raised only when a different reference is assigned.
        /// </summary>
        public HZP_Zone targetZoneObject
        {
            get { return _targetZoneObject; }
            set
            {
                if (_targetZoneObject == value)
                    return;

                _targetZoneObject = value;
                OnPropertyChanged(nameof(targetZoneObject));
            }
        }

        /// <summary>
        /// Only text_Container_X_Of_Y is notified when the count changes.
        /// </summary>
        public int NumberOfContainersSpecified
        {
            get { return _NumberOfContainersSpecified; }
            set
            {
                if (_NumberOfContainersSpecified != value)
                {
                    _NumberOfContainersSpecified = value;
                    OnPropertyChanged("text_Container_X_Of_Y");
                }
            }
        }

        public string text_Container_X_Of_Y
        {
            get
            {
                msg = "({0}) Container(s) remaining on the Shipment";

                return string.Format(msg, "88");
            }
        }


        /// <summary>
        /// unitHasBeenSpecifiedAlready compares against this value on the listed entries.
        /// </summary>
        public string unitID
        {
            get { return oMoveAndWeigh.unitID; }
            set
            {
                if (oMoveAndWeigh.unitID == value)
                    return;

                oMoveAndWeigh.unitID = value;
                OnPropertyChanged(nameof(unitID));
            }
        }

        /// <summary>
        /// The getter is derived from unitObject, and the setter ignores the value it receives.
        /// Assigning anything to it only raises change notifications for it and the properties that
        /// depend on whether a unit is loaded.
        /// </summary>
        public bool unitObjectIsSet
        {
            get { return unitObject==null ? false : true; }
            set
            {
                OnPropertyChanged(nameof(unitObjectIsSet));
                OnPropertyChanged(nameof(UnitOrUnitTypeHasTareWeight));
                OnPropertyChanged(nameof(tareWeightText));

                OnPropertyChanged(nameof(scalesIsSelected));
                OnPropertyChanged(nameof(enable_TareWeightSwitch));
            }
        }

        /// <summary>
        /// True only for the Quantified and UnQuantified statuses; null and every other status give
        /// false.
        /// </summary>
        public bool unitContainsWasteAndIsQuantifiedOrUnquantified
        {
            get
            {
                if (oMoveAndWeigh.QuantifiedStatusOfWasteInUnit==null)
                    return false;

                if (oMoveAndWeigh.QuantifiedStatusOfWasteInUnit == eUnitWasteQuantifiedStatus.Quantified | oMoveAndWeigh.QuantifiedStatusOfWasteInUnit == eUnitWasteQuantifiedStatus.UnQuantified)
                    return true;
                else
                    return false;
            }
            // Like unitObjectIsSet, the setter ignores its value and serves only to notify the
            // bindings that depend on the waste status.
            set
            {
                OnPropertyChanged(nameof(unitContainsWasteAndIsQuantifiedOrUnquantified));
                OnPropertyChanged(nameof(inverse_unitContainsWasteAndIsQuantifiedOrUnquantified));

                OnPropertyChanged(nameof(enable_WeightVolume));
                OnPropertyChanged(nameof(TareWeightIsToBeIncluded));
            }
        }

        /// <summary>
        /// Returns false when no unit is loaded, so the "no waste" state is reported only for an
        /// actual unit.
        /// </summary>
        public bool inverse_unitContainsWasteAndIsQuantifiedOrUnquantified
        {
            get { return unitObject == null ? false : !unitContainsWasteAndIsQuantifiedOrUnquantified; }
        }

        /// <summary>
        /// Setting a unit first clears everything derived from the previous one, then stores the
        /// new unit. If it is not null, the setter derives unit type, tare, waste profile, units of
        /// measure, current quantity, default weight and hazard image from it. The lookups search
        /// UnitTypes, WasteProfiles and UOMs, so those lists must already be loaded.
        /// </summary>
        public HZP_Storage_Units unitObject
        {
            get { return oMoveAndWeigh.unitObject; }

            set
            {
                // The reset runs before the new unit is stored. A lookup that finds nothing
                // therefore leaves null instead of the previous unit's value.
                unitTypeObject = null;

                tareWeightOfUnitOrUnitType = null;
                tareUOMOfUnitOrUnitType = "";

                currentWasteProfileObject = null;
                oMoveAndWeigh.QuantifiedStatusOfWasteInUnit = null;
                currentUOMObject = null;

                currentWeightVolume = null;
                // This triggers calculateQtyToTransact. Because the status was cleared just above,
                // it takes the no-waste branch and leaves qtyToTransact null.
                newWeightVolume = 0;
                qtyToTransact = null;

                // These two assignments serve only to raise change notifications.
                unitObjectIsSet = false;
                unitContainsWasteAndIsQuantifiedOrUnquantified = false;
                cantConvertCurrentWeightVolume = false;
                cantConvertScalesWeightVolume = false;

                XRef_Unit_Types_Weight = null;

                oMoveAndWeigh.unitObject = value;

                // A null unit stops here, with all derived state already cleared.
                if (value == null)
                {
                    unitObjectIsSet = false;
                    return;
                }

                // Matches the unit's type code without regard to case. The result is null when
                // UnitTypes is empty or has no match.
                unitTypeObject = UnitTypes.Where(u => u.HZ_UnitType.ToUpper().Trim() == unitObject.HZ_UnitType.ToUpper()).FirstOrDefault();

                // Tare precedence: the unit's own tare is used when it has both a weight and a
                // non-blank UOM. Otherwise the unit type's tare is used when its UOM is non-blank,
                // even if its weight is null. If neither applies, there is no tare. For example, a
                // unit with no tare whose type has 2.5 KG takes 2.5 and KG from the type.
                if (unitObject.HZ_Tare != null && unitObject.HZ_TareUOM != null && !string.IsNullOrWhiteSpace(unitObject.HZ_TareUOM))
                {
                    tareWeightOfUnitOrUnitType = unitObject.HZ_Tare;
                    tareUOMOfUnitOrUnitType = unitObject.HZ_TareUOM;
                }
                else if (unitTypeObject != null && unitTypeObject.HZ_TareUOM != null && !string.IsNullOrWhiteSpace(unitTypeObject.HZ_TareUOM))
                {
                    tareWeightOfUnitOrUnitType = unitTypeObject.HZ_Tare;
                    tareUOMOfUnitOrUnitType = unitTypeObject.HZ_TareUOM;
                }
                else
                {
                    tareWeightOfUnitOrUnitType = null;
                    tareUOMOfUnitOrUnitType = "";
                }

                // The waste profile comes from the unit's last recorded waste. newUOMObject is not
                // cleared in the reset above, so when HZ_LastWaste is blank it keeps its earlier
                // value.
                if (!string.IsNullOrWhiteSpace(oMoveAndWeigh.unitObject.HZ_LastWaste))
                {
                    currentWasteProfileObject = WasteProfiles.Where(w => w.HZ_Waste.ToUpper().Trim() == unitObject.HZ_LastWaste.ToUpper().Trim()).FirstOrDefault();

                    if (currentWasteProfileObject == null)
                        currentUOMObject = null;
                    else
                        currentUOMObject = UOMs.Where(u => u.HZ_UOM.ToUpper().Trim() == currentWasteProfileObject.HZ_UOM.ToUpper().Trim()).FirstOrDefault();

                    // The new UOM starts equal to the current one. The status is still null at
                    // this point, so the newUOMObject setter does no conversion here.
                    newUOMObject = currentUOMObject;
                }

                // This call is async void and is not awaited. Its synchronous part stores the
                // quantified status before its first await, so the check below already sees the
                // status. The summed quantity may arrive later.
                calculateCurrentWeightVolumeInContainer();

                // Default weights are looked up only for units that hold quantified or
                // unquantified waste.
                if (unitContainsWasteAndIsQuantifiedOrUnquantified == true)
                { RetrieveAndSet_DefaultWeightAndUOM_For_UnitType_WasteProfile(forceRefresh); }

                RetrieveAndSet_PrimaryHazardImage_ForWasteProfile();

                // Raised last, so bindings refresh after the derived values have been set.
                unitObjectIsSet = true;
            }
        }

        /// <summary>
        /// The setter uses the bool property only to raise its notifications. Elsewhere in the
        /// class the status is written directly to oMoveAndWeigh, which bypasses these
        /// notifications.
        /// </summary>
        public eUnitWasteQuantifiedStatus? QuantifiedStatusOfWasteInUnit
        {
            get
            {
                return oMoveAndWeigh.QuantifiedStatusOfWasteInUnit;
            }
            set
            {
                oMoveAndWeigh.QuantifiedStatusOfWasteInUnit = value;

                if (value == null)
                    unitContainsWasteAndIsQuantifiedOrUnquantified = false;

                else
                    unitContainsWasteAndIsQuantifiedOrUnquantified = value == eUnitWasteQuantifiedStatus.Quantified | value == eUnitWasteQuantifiedStatus.UnQuantified;

            }
        }

        /// <summary>
        /// A default counts only when a cross-reference row exists with a UOM and a weight above
        /// zero.
        /// </summary>
        public bool hasDefaultWeight_For_UnitType_WasteProfile
        {
            get
            {
                return (XRef_Unit_Types_Weight != null && XRef_Unit_Types_Weight.HZ_UOM != null && XRef_Unit_Types_Weight.HZ_Weight > 0) ? true : false;
            }
        }

        public string text_UseDefaultWeightVolume
        {
            get
            {
                if (hasDefaultWeight_For_UnitType_WasteProfile)
                {
                    // Rounds the weight to two places, with halves away from zero, then formats it
                    // with the current culture's separators. For example, 12.345 with UOM KG reads
                    // "Use Default Weight/Volume (12.35 kg)".
                    return "Use Default Weight/Volume (" + Math.Round(XRef_Unit_Types_Weight.HZ_Weight, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + XRef_Unit_Types_Weight.HZ_UOM.ToLower() + ")";
                }
                return "No Default Weight/Volume";
            }
        }

        /// <summary>
        /// Assigning a row refreshes both default-weight bindings.
        /// </summary>
        public HZP_XRef_Unit_Types_Weight XRef_Unit_Types_Weight 
        {
            get { return _XRef_Unit_Types_Weight; }
            set
            {
                _XRef_Unit_Types_Weight = value;
                OnPropertyChanged(nameof(hasDefaultWeight_For_UnitType_WasteProfile));
                OnPropertyChanged(nameof(text_UseDefaultWeightVolume));
            }
        }

        /// <summary>
        /// Without a unit type it clears the default and stops. Otherwise it asks the store for
        /// rows that match the unit type together with the current waste code, or the unit type
        /// with no waste, and keeps the first row returned. The default is copied into the new
        /// weight only when the current weight is null or not positive. The forceRefresh parameter
        /// hides the field of the same name.
        /// </summary>
        private async void RetrieveAndSet_DefaultWeightAndUOM_For_UnitType_WasteProfile(bool forceRefresh)
        {
            if (unitTypeObject == null)
            {
                XRef_Unit_Types_Weight = null;
                return;
            }

            string wasteProfile = null;

            if (currentWasteProfileObject != null)
            { wasteProfile = currentWasteProfileObject.HZ_Waste; }

            var all = await StoreManager.XRef_Unit_Types_WeightStore.GetBy_UnitTypeAndWaste_OrUnitTypeAndNullWaste(forceRefresh, unitTypeObject.HZ_UnitType, wasteProfile);

            XRef_Unit_Types_Weight = all.ToList().FirstOrDefault();

            if (XRef_Unit_Types_Weight == null)
            {
                return;
            }

            else if (currentWeightVolume == null || currentWeightVolume <= 0)
            {
                /* Useful IF the Unit contains no waste - we'll use the defaults which is a better experience than showing 0*/
                Set_NewWeightAndUOM_ToDefault_For_UnitType_WasteProfile();
            }
        }

        /// <summary>
        /// Precondition: XRef_Unit_Types_Weight must not be null, because both steps read it. The
        /// UOM is replaced only when a matching entry is loaded in UOMs, but the weight is always
        /// set. A default weight can therefore end up paired with the UOM already selected. Each
        /// assignment reruns calculateQtyToTransact.
        /// </summary>
        public void Set_NewWeightAndUOM_ToDefault_For_UnitType_WasteProfile()
        {
            if (XRef_Unit_Types_Weight.HZ_UOM != null)
            {
                var uom = UOMs.Where(u => u.HZ_UOM.ToUpper().Trim() == XRef_Unit_Types_Weight.HZ_UOM.ToUpper().Trim()).FirstOrDefault();

                if (uom != null)
                { newUOMObject = uom; }
            }

            newWeightVolume = XRef_Unit_Types_Weight.HZ_Weight;
        }

        /// <summary>
        /// The image is cleared first, so a unit without a hazard class doesn't show the previous
        /// unit's image. The image comes from the first hazard-class row and then the first image
        /// row; the lookup stops when either is missing.
        /// </summary>
        private async void RetrieveAndSet_PrimaryHazardImage_ForWasteProfile()
        {
            oMoveAndWeigh.primaryHazardImage = null;

            if (currentWasteProfileObject == null || currentWasteProfileObject.HZ_HazardClass == null)
                return;

            HZP_UN_Hazard_Classes unHazardClassObject = (await StoreManager.UN_Hazard_ClassesStore.GetByHazardClass(currentWasteProfileObject.HZ_HazardClass, forceRefresh)).ToList().FirstOrDefault();

            if (unHazardClassObject != null)
            {
               HZT_UN_Images unImageObject = (await StoreManager.UN_ImagesStore.GetByImageID(unHazardClassObject.HZ_Imageid, forceRefresh)).ToList().FirstOrDefault();

               if (unImageObject != null)
               { oMoveAndWeigh.primaryHazardImage = unImageObject.HZ_UNImage; }
            }
        }

        /// <summary>
        /// A plain property that raises no change notification. The unitObject setter assigns it.
        /// </summary>
        public HZP_Storage_Unit_Types unitTypeObject
        {
            get { return _unitTypeObject; }
            set
            { _unitTypeObject = value; }
        }

        decimal? tareWeightOfUnitOrUnitType
        {
            get { return _tareWeightOfUnitOrUnitType; }
            set { _tareWeightOfUnitOrUnitType = value; }
        }

        string tareUOMOfUnitOrUnitType
        {
            get { return _tareUOMOfUnitOrUnitType; }
            set { _tareUOMOfUnitOrUnitType = value; }
        }

        /// <summary>
        /// Tare is subtracted only when the switch is on, a tare exists, and the unit holds
        /// quantified or unquantified waste.
        /// </summary>
        public bool TareWeightIsToBeIncluded
        {
            get { return includeTareWeight == true && UnitOrUnitTypeHasTareWeight == true && unitContainsWasteAndIsQuantifiedOrUnquantified == true; }
        }

        /// <summary>
        /// A tare exists when its weight is non-null and its UOM is non-blank. A tare of 0 still
        /// counts.
        /// </summary>
        public bool UnitOrUnitTypeHasTareWeight
        {
            get { return tareWeightOfUnitOrUnitType != null && !string.IsNullOrWhiteSpace(tareUOMOfUnitOrUnitType) ? true : false; }
        }

        /// <summary>
        /// Recalculates the quantity before notifying, so bindings read the updated qtyToTransact.
        /// </summary>
        public bool includeTareWeight
        {
            get { return _includeTareWeight; }
            set
            {
                _includeTareWeight = value;
                calculateQtyToTransact();

                OnPropertyChanged(nameof(TareWeightIsToBeIncluded));
            }
        }

        /// <summary>
        /// The stored profile is replaced only when the new value is null, nothing is stored yet,
        /// or the waste codes differ ignoring case and surrounding spaces. Assigning another
        /// instance with the same code keeps the existing instance. The description is then copied
        /// from whichever profile is kept, and currentWasteProfileText is notified.
        /// </summary>
        public HZP_Waste_Master currentWasteProfileObject
        {
            get { return oMoveAndWeigh.currentWasteProfileObject; }
            set
            {
                oMoveAndWeigh.lastWasteDescriptionValue = null;

                if (value == null || oMoveAndWeigh.currentWasteProfileObject == null)
                {
                    oMoveAndWeigh.currentWasteProfileObject = value;
                }
                else if (oMoveAndWeigh.currentWasteProfileObject.HZ_Waste.ToUpper().Trim() != value.HZ_Waste.ToUpper().Trim())
                {
                    oMoveAndWeigh.currentWasteProfileObject = value;
                }

                if (oMoveAndWeigh.currentWasteProfileObject != null)
                {
                    oMoveAndWeigh.lastWasteDescriptionValue = oMoveAndWeigh.currentWasteProfileObject.DescriptionValue;
                }

                OnPropertyChanged("currentWasteProfileText");
            }
        }

        /// <summary>
        /// Stores the unit of measure the current quantity is recorded in. It raises no change
        /// notification.
        /// </summary>
        public HZT_UOM_Types currentUOMObject
        {
            get { return oMoveAndWeigh.currentUOMObject; }
            set
            {
                if (oMoveAndWeigh.currentUOMObject == value)
                    return;

                else
                {
                    oMoveAndWeigh.currentUOMObject = value;
                }
            }
        }

        public bool cantConvertCurrentWeightVolume
        {
            get { return _cantConvertCurrentWeightVolume; }
            set
            {
                // Set on every assignment and notified even when the value doesn't change.
                _cantConvertCurrentWeightVolume = value;
                OnPropertyChanged(nameof(cantConvertCurrentWeightVolume));
            }
        }

        public string text_CantConvertCurrentWeightVolume
        {
            get { return _text_CantConvertCurrentWeightVolume; }
            set
            {
                _text_CantConvertCurrentWeightVolume = value;
                OnPropertyChanged(nameof(text_CantConvertCurrentWeightVolume));
            }
        }

        public bool cantConvertScalesWeightVolume
        {
            get { return _cantConvertScalesWeightVolume; }
            set
            {
                _cantConvertScalesWeightVolume = value;
                OnPropertyChanged(nameof(cantConvertScalesWeightVolume));
            }
        }

        public string text_CantConvertScalesWeightVolume
        {
            get { return _text_CantConvertScalesWeightVolume; }
            set
            {
                _text_CantConvertScalesWeightVolume = value;
                OnPropertyChanged(nameof(text_CantConvertScalesWeightVolume));
            }
        }

        public bool cantCalculateNewWeightVolumeLessTare
        {
            get { return _cantCalculateNewWeightVolumeLessTare; }
            set
            {
                _cantCalculateNewWeightVolumeLessTare = value;
                OnPropertyChanged(nameof(cantCalculateNewWeightVolumeLessTare));
            }
        }

        public string text_CantCalculateNewWeightVolumeLessTare
        {
            get { return _text_CantCalculateNewWeightVolumeLessTare; }
            set
            {
                _text_CantCalculateNewWeightVolumeLessTare = value;
                OnPropertyChanged(nameof(text_CantCalculateNewWeightVolumeLessTare));
            }
        }

        /// <summary>
        /// When the UOM changes on a Quantified unit that has a current quantity and a current UOM,
        /// the current quantity is converted into the new UOM for display. The entered
        /// newWeightVolume is not converted: its number stays the same and only its unit label
        /// changes. The quantity to transact is then recalculated.
        /// </summary>
        public HZT_UOM_Types newUOMObject
        {
            get { return oMoveAndWeigh.newUOMObject; }
            set 
            {
                if (oMoveAndWeigh.newUOMObject == value)
                    return;


                oMoveAndWeigh.newUOMObject = value;

                OnPropertyChanged(nameof(newUOMObject));

                if (oMoveAndWeigh.QuantifiedStatusOfWasteInUnit == eUnitWasteQuantifiedStatus.Quantified && newUOMObject != null && currentUOMObject != null)
                {
                    if (currentWeightVolume.HasValue)
                    {
                        // ConvertUom clears _currentWeightVolumeInNewUOM before converting. A
                        // failed conversion therefore makes the current quantity display as "0"
                        // followed by the new UOM, while the failure flag and message are set.
                        cRV = ConvertUom((decimal)currentWeightVolume, currentUOMObject.HZ_UOM, newUOMObject.HZ_UOM, ref _currentWeightVolumeInNewUOM);

                        if (cRV.IsValid())
                        {
                            cantConvertCurrentWeightVolume = false;
                            text_CantConvertCurrentWeightVolume = "";
                        }
                        else
                        {
                            cantConvertCurrentWeightVolume = true;
                            text_CantConvertCurrentWeightVolume = cRV.Message;
                        }

                        OnPropertyChanged(nameof(currentWeightVolumeFormatted));
                    }
                }

                // Changing the UOM affects both the same-UOM check and the tare conversion, so the
                // quantity is recomputed.
                calculateQtyToTransact();
                OnPropertyChanged(nameof(newWeightVolumeFormatted));
            }
        }

        /// <summary>
        /// Clearing the scales also clears the scales conversion failure flag. Selecting scales
        /// leaves the flag as it is.
        /// </summary>
        public HZP_Scales scalesObject
        {
            get { return _scalesObject;  }
            set
            {
                _scalesObject = value;

                if (value == null)
                {cantConvertScalesWeightVolume = false;}

                OnPropertyChanged(nameof(scalesIsSelected));
            }
        }

        /// <summary>
        /// True only when a scales is chosen for a unit with quantified or unquantified waste. The
        /// setter ignores its value and only notifies enable_WeightVolume.
        /// </summary>
        public bool scalesIsSelected
        {
            get { return unitContainsWasteAndIsQuantifiedOrUnquantified && scalesObject!=null;}
            set {  OnPropertyChanged(nameof(enable_WeightVolume));}
        }
        
        /// <summary>
        /// Manual entry is allowed only for a unit with quantified or unquantified waste and only
        /// while no scales is selected.
        /// </summary>
        public bool enable_WeightVolume
        {
            get 
            {
                if (!unitContainsWasteAndIsQuantifiedOrUnquantified)
                {return false;}

                return scalesIsSelected==true ? false : true;
            }
        }

        /// <summary>
        /// The tare switch is enabled only when there is waste to weigh and a tare to subtract.
        /// </summary>
        public bool enable_TareWeightSwitch
        {
            get 
            {
                return unitContainsWasteAndIsQuantifiedOrUnquantified && UnitOrUnitTypeHasTareWeight;
            }
        }

        /// <summary>
        /// A negative stored quantity reads as 0, and null stays null. The setter also resets the
        /// converted copy to the unconverted value, which discards any earlier conversion until
        /// newUOMObject changes again.
        /// </summary>
        public decimal? currentWeightVolume
        {
            get 
            {
                if (oMoveAndWeigh.currentWeightVolume < 0)
                { return 0;}

                else
                { return oMoveAndWeigh.currentWeightVolume; }
            }

            set 
            {
                oMoveAndWeigh.currentWeightVolume = value;

                _currentWeightVolumeInNewUOM = value;
                OnPropertyChanged(nameof(currentWeightVolumeFormatted));
            }
        }

        /// <summary>
        /// Builds the text from the quantified status. Quantified units show the rounded converted
        /// quantity, labelled with the new UOM or else the current UOM. UnQuantified units show a
        /// percentage. Other statuses show a fixed message, and a null status shows nothing. Each
        /// read also stores the text on oMoveAndWeigh, so the stored copy is only as fresh as the
        /// last read. For example, 1234.5 with new UOM KG gives "1,234.50 kg" in an English
        /// culture.
        /// </summary>
        public string currentWeightVolumeFormatted
        {
            get
            {
                string txt = "";

                switch (oMoveAndWeigh.QuantifiedStatusOfWasteInUnit)
                {
                    case eUnitWasteQuantifiedStatus.ContainsBothQuantifiedAndUnquantified:
                        txt = "Container contains both Quantified & Unquantified";
                        break;
                    case eUnitWasteQuantifiedStatus.ContainsNoTrackedItem:
                        txt = "No Waste Item in Container";
                        break;
                    case eUnitWasteQuantifiedStatus.Error:
                        txt = "Error determining the quantified status of the Container";
                        break;
                    case eUnitWasteQuantifiedStatus.Quantified:
                        if (_currentWeightVolumeInNewUOM.HasValue)
                        {
                            if (newUOMObject==null && currentUOMObject==null)
                            {
                                // No UOM is known on either side, so the number is shown with no
                                // label.
                                txt = Math.Round((decimal)_currentWeightVolumeInNewUOM, 2, MidpointRounding.AwayFromZero).ToString("N").Trim();
                            }
                            else if (newUOMObject == null)
                            {
                                txt = Math.Round((decimal)_currentWeightVolumeInNewUOM, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + currentUOMObject.HZ_UOM.ToLower();
                            }
                            else 
                            {
                                txt = Math.Round((decimal)_currentWeightVolumeInNewUOM, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + newUOMObject.HZ_UOM.ToLower();
                            }


                        }
                        else
                        {
                            if (newUOMObject == null && currentUOMObject == null)
                            {
                                txt = "0";
                            }
                            else if (newUOMObject == null)
                            {
                                txt = "0 " + currentUOMObject.HZ_UOM.ToLower();
                            }
                            else 
                            {
                                txt = "0 " + newUOMObject.HZ_UOM.ToLower();
                            }
                        }
                        break;
                    case eUnitWasteQuantifiedStatus.UnQuantified:
                        if (_currentWeightVolumeInNewUOM.HasValue)
                        {
                            // Unquantified contents are expressed as a percentage, so no UOM label
                            // is used. For example, 37.5 shows as "37.50 %".
                            txt = Math.Round((decimal)_currentWeightVolumeInNewUOM, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " %";
                        }
                        else
                        {
                            txt = "0 %";
                        }
                        break;
                    default:
                        txt = "";
                        break;
                }

                oMoveAndWeigh.currentWeightVolumeFormatted = txt;

                return txt;
            }
        }

        /// <summary>
        /// A negative entry reads as 0 everywhere, including in calculateQtyToTransact, although
        /// the negative value is what gets stored. The setter recalculates the quantity before
        /// notifying.
        /// </summary>
        public decimal newWeightVolume
        {
            get 
            {
                if (oMoveAndWeigh.newWeightVolume < 0)
                {return 0;}

                else
                {return oMoveAndWeigh.newWeightVolume;}
            }

            set 
            {
                oMoveAndWeigh.newWeightVolume = value;

                calculateQtyToTransact();

                OnPropertyChanged(nameof(newWeightVolume));
                OnPropertyChanged(nameof(newWeightVolumeFormatted));
            }
        }

        /// <summary>
        /// Uses the same labelling order as the other formatted values: the new UOM, then the
        /// current UOM, then no label.
        /// </summary>
        public string newWeightVolumeFormatted
        {
            get
            {
                if (newUOMObject==null && currentUOMObject==null)
                {
                    return Math.Round(newWeightVolume, 2, MidpointRounding.AwayFromZero).ToString("N").Trim();
                }
                else if (newUOMObject == null)
                {
                    return Math.Round(newWeightVolume, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + currentUOMObject.HZ_UOM.ToLower();
                }
                else 
                {
                    return Math.Round(newWeightVolume, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + newUOMObject.HZ_UOM.ToLower();
                }
            }
        }

        /// <summary>
        /// The setter notifies only the formatted text, not this property itself.
        /// </summary>
        public decimal? newWeightVolumeLessTare
        {
            get
            { return _newWeightVolumeLessTare; }
            set
            {
                _newWeightVolumeLessTare = value;
                OnPropertyChanged(nameof(newWeightVolumeLessTareFormatted));
            }
        }

        /// <summary>
        /// Shows empty text when tare isn't being subtracted or the subtraction failed.
        /// </summary>
        public string newWeightVolumeLessTareFormatted
        {
            get
            {
                if (newWeightVolumeLessTare.HasValue)
                {
                    if (newUOMObject == null && currentUOMObject == null)
                    {
                        return Math.Round(Convert.ToDecimal(newWeightVolumeLessTare), 2, MidpointRounding.AwayFromZero).ToString("N").Trim();
                    }
                    else if (newUOMObject == null)
                    {
                        return Math.Round(Convert.ToDecimal(newWeightVolumeLessTare), 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + currentUOMObject.HZ_UOM.ToLower();
                    }
                    else 
                    {
                        return Math.Round(Convert.ToDecimal(newWeightVolumeLessTare), 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + newUOMObject.HZ_UOM.ToLower();
                    }
                }
                return "";
            }
        }

        /// <summary>
        /// The setter refreshes qtyToTransactFormatted on the working entry but raises no change
        /// notification.
        /// </summary>
        public decimal? qtyToTransact
        {
            get { return oMoveAndWeigh.qtyToTransact; }

            set
            {
                oMoveAndWeigh.qtyToTransact = value;

                formatTheQtyToTransact();
            }
        }

        /// <summary>
        /// Writes the rounded quantity and UOM label into the working entry. A null quantity gives
        /// empty text.
        /// </summary>
        public void formatTheQtyToTransact()
        {
            if (qtyToTransact.HasValue)
            {
                if (newUOMObject == null && currentUOMObject == null)
                {
                    oMoveAndWeigh.qtyToTransactFormatted = Math.Round((decimal)qtyToTransact, 2, MidpointRounding.AwayFromZero).ToString("N").Trim();
                }
                else if (newUOMObject == null)
                {
                    oMoveAndWeigh.qtyToTransactFormatted = Math.Round((decimal)qtyToTransact, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + currentUOMObject.HZ_UOM.ToLower();
                }
                else 
                {
                    oMoveAndWeigh.qtyToTransactFormatted = Math.Round((decimal)qtyToTransact, 2, MidpointRounding.AwayFromZero).ToString("N").Trim() + " " + newUOMObject.HZ_UOM.ToLower();
                }
            }
            else
            {
                oMoveAndWeigh.qtyToTransactFormatted = "";
            }
        }

        /// <summary>
        /// The output is set to null first, so it stays null on failure. When the codes match,
        /// ignoring case and surrounding spaces, the value is returned unchanged without calling
        /// the library; for example, "kg" to "KG " returns the same number. Otherwise
        /// HazMatDLL.cUOM.Convert is used, and its result is copied out only when the returned
        /// cRetval is valid.
        /// </summary>
        public cRetval ConvertUom(decimal valuetoConvert, string FromUom, string ToUom, ref decimal? convertedQty)
        {
             convertedQty = null;

            if (FromUom.ToUpper().Trim() == ToUom.ToUpper().Trim())
            {
                convertedQty = valuetoConvert;
                return new cRetval(eRetval.Valid);
            }

            decimal result = 0;

            cRV = HazMatDLL.cUOM.Convert(valuetoConvert, FromUom, ToUom, ref result);

            if (cRV.IsValid())
            { convertedQty = result; }

            return cRV;
        }

        /// <summary>
        /// The tare is inserted using the default decimal formatting and the stored UOM text, not
        /// rounded or lowercased. For example, 2.5 and KG give "2.5 KG" inside the localized
        /// template.
        /// </summary>
        public string tareWeightText
        {
            get
            {
                if (tareWeightOfUnitOrUnitType == null)
                { return Localize.GetString("No_Tare_Defined"); }
                else
                { return string.Format(Localize.GetString("Weight_Includes_Tare_of_X"), tareWeightOfUnitOrUnitType + " " + tareUOMOfUnitOrUnitType); }
            }
        }

        /// <summary>
        /// Decides how much to write back to the unit. Null means no adjustment. There are four
        /// cases: no quantified or unquantified waste gives null; an unchanged quantity in the same
        /// UOM with no effective tare gives null; tare included gives the new weight minus the tare
        /// converted into the working UOM; otherwise the new weight is used as it is. For example,
        /// 50 KG with a 4 KG tare gives 46.
        /// </summary>
        private void calculateQtyToTransact()
        {
            // Clears any earlier tare failure, so only the current calculation can set it.
            cantCalculateNewWeightVolumeLessTare = false;
            text_CantCalculateNewWeightVolumeLessTare = "";

            if (unitContainsWasteAndIsQuantifiedOrUnquantified == false)
            {
                newWeightVolumeLessTare = null;
                qtyToTransact = null;
            }

            else if ((TareWeightIsToBeIncluded == false || (TareWeightIsToBeIncluded == true && tareWeightOfUnitOrUnitType == 0)) && currentUOMObject != null && newUOMObject != null && currentUOMObject.HZ_UOM.ToUpper().Trim() == newUOMObject.HZ_UOM.ToUpper().Trim() && currentWeightVolume.HasValue && currentWeightVolume.Value == newWeightVolume)
            {
                // With a zero tare included, the net equals the gross, so it is shown but nothing
                // is transacted.
                if (TareWeightIsToBeIncluded)
                {
                    newWeightVolumeLessTare = newWeightVolume;
                }
                else
                {
                    newWeightVolumeLessTare = null;
                }

                qtyToTransact = null;
            }
            else if (TareWeightIsToBeIncluded == true)
            {
                // With no UOM on either side, the tare can't be converted, so the net and the
                // quantity are both left null.
                if (newUOMObject == null && currentUOMObject == null)
                {
                    newWeightVolumeLessTare = null;
                }
                else if (newUOMObject != null)
                {
                    decimal? temp = null;
                    // The tare is converted into the UOM being entered. If the codes already
                    // match, ConvertUom skips the library.
                    cRV = ConvertUom((decimal)tareWeightOfUnitOrUnitType, tareUOMOfUnitOrUnitType, newUOMObject.HZ_UOM, ref temp);

                    if (cRV.IsValid())
                    {
                        // A tare larger than the entered weight makes the net negative, for
                        // example 3 - 5 = -2. addContainerToListOfContainers later rejects that
                        // value.
                        newWeightVolumeLessTare = newWeightVolume - Convert.ToDecimal(temp);
                    }
                    else
                    {
                        newWeightVolumeLessTare = null;
                        cantCalculateNewWeightVolumeLessTare = true;
                        text_CantCalculateNewWeightVolumeLessTare = cRV.Message;
                    }
                }
                else 
                {
                    decimal? temp = null;
                    // With no new UOM chosen, the tare is converted into the unit's current UOM
                    // instead.
                    cRV = ConvertUom((decimal)tareWeightOfUnitOrUnitType, tareUOMOfUnitOrUnitType, currentUOMObject.HZ_UOM, ref temp);

                    if (cRV.IsValid())
                    {
                        newWeightVolumeLessTare = newWeightVolume - Convert.ToDecimal(temp);
                    }
                    else
                    {
                        newWeightVolumeLessTare = null;
                        cantCalculateNewWeightVolumeLessTare = true;
                        text_CantCalculateNewWeightVolumeLessTare = cRV.Message;
                    }
                }

                // The transacted quantity is the net, which is null whenever the tare subtraction
                // failed or couldn't be attempted.
                qtyToTransact = newWeightVolumeLessTare;
            }
            else
            {
                newWeightVolumeLessTare = null;
                // Without tare, the entered weight is transacted directly, and it reads as 0 if a
                // negative value was entered.
                qtyToTransact = newWeightVolume;
            }
        }

        public string currentWasteProfileText
        {
            get
            {
                if (currentWasteProfileObject != null)
                { return currentWasteProfileObject.DescriptionValue; }
                else
                { return ""; }
            }
        }

        /// <summary>
        /// Checks are made in order: scales conversion failure, tare failure, negative quantity,
        /// missing UOM, percentage on a quantified unit, load limits, and convertibility of all
        /// waste into the new UOM. Each failure shows an alert that is not awaited and returns
        /// false. When qtyToTransact is null, the quantity checks are skipped and the unit is added
        /// for a move only. On success, the entry is appended and a fresh working entry begins.
        /// </summary>
        public bool addContainerToListOfContainers()
        {
            if (scalesIsSelected && cantConvertScalesWeightVolume)
            {
                Globals.App.MainPage.DisplayAlert("", text_CantConvertScalesWeightVolume, Localize.GetString("Ok"));

                return false;
            }
            else if (TareWeightIsToBeIncluded && cantCalculateNewWeightVolumeLessTare)
            {
                Globals.App.MainPage.DisplayAlert("", text_CantCalculateNewWeightVolumeLessTare, Localize.GetString("Ok"));
           
                return false;
            }
            else if (oMoveAndWeigh.qtyToTransact.HasValue)
            {
                if (oMoveAndWeigh.qtyToTransact < 0)
                {
                    // The rejected value is shown rounded to two places; for example, a net of -2
                    // is shown as "-2.00".
                    msg = string.Format(Localize.GetString("Weight_Volume_To_Apply_Cant_Be_Negative_Value_Is_X"), Math.Round((decimal)oMoveAndWeigh.qtyToTransact, 2, MidpointRounding.AwayFromZero).ToString("N").Trim());
                    Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));

                    
                    return false;
                }
                else  if (newUOMObject == null)
                {
                    Globals.App.MainPage.DisplayAlert("", Localize.GetString("Please_select_the_Unit_Of_Measure"), Localize.GetString("Ok"));
                    return false;
                }
                else  if (oMoveAndWeigh.QuantifiedStatusOfWasteInUnit==eUnitWasteQuantifiedStatus.Quantified && newUOMObject.HZ_UOM.ToUpper().Trim()==Globals.PercentageUom )
                {
                    // A unit recorded as Quantified can't be given a percentage, which is the
                    // unquantified form. Globals.PercentageUom is compared against the UOM code
                    // after uppercasing and trimming.
                    msg = string.Format(Localize.GetString("Unit_X_Is_Quantified_Cannot_Set_Unquantified"), unitObject.HZ_Unit);
                    Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));

                    
                    return false;
                }
                else
                {
                    // A percentage goes through the unquantified load-limit check; any other UOM
                    // goes through the quantified check. The remaining weight and volume it
                    // returns by reference are not used.
                    if (newUOMObject.HZ_UOM.ToUpper().Trim() == Globals.PercentageUom)
                    { cRV = modCommonFuncs.CheckLoadLimit_Unquantified((decimal)oMoveAndWeigh.qtyToTransact, oMoveAndWeigh.unitObject.HZ_Unit); }
                    else
                    {
                        decimal remain_Weight = 0;
                        decimal remain_Volume = 0;
                        cRV = modCommonFuncs.CheckLoadLimit_Quantified((decimal)oMoveAndWeigh.qtyToTransact, oMoveAndWeigh.newUOMObject.HZ_UOM, oMoveAndWeigh.unitObject.HZ_Unit, "", false, false, false, ref remain_Weight, ref remain_Volume);
                    }

                    if (!cRV.IsValid())
                    {
                        Globals.App.MainPage.DisplayAlert("", cRV.Message, Localize.GetString("Ok"));
                        return false;
                    }
                    else
                    {
                        if (oMoveAndWeigh.QuantifiedStatusOfWasteInUnit==eUnitWasteQuantifiedStatus.Quantified)
                        {
                            // For quantified contents, every waste line in the unit must be
                            // convertible into the chosen UOM before the entry is accepted.
                            cRV = cUnit.AllWasteInUnitCanBeConvertedIntoSpecifiedUOM(unitObject.HZ_Unit, newUOMObject.HZ_UOM);
                            
                            if (!cRV.IsValid())
                            {
                                Globals.App.MainPage.DisplayAlert("", cRV.Message, Localize.GetString("Ok"));
                                return false;
                            }
                        }
                    }
                }
            }

            // Duplicates are not rejected here. unitHasBeenSpecifiedAlready is the check for a
            // unit that was already added.
            list_oMoveAndWeigh.Add(oMoveAndWeigh);

            // Assigning the count notifies text_Container_X_Of_Y.
            NumberOfContainersSpecified = list_oMoveAndWeigh.Count();

            // Bound properties that read through oMoveAndWeigh now return the new object's values.
            // This line raises no change notifications itself.
            oMoveAndWeigh = new MoveAndWeighObject();

            return true;
        }

        public bool unitHasBeenSpecifiedAlready(string unitID)
        {
            // The match is exact and case-sensitive against each entry's unitID.
            var unitExists = list_oMoveAndWeigh!=null && list_oMoveAndWeigh.Any(u => u.unitID == unitID);
            
            return unitExists;
        }

        public void removeContainerFromListOfContainers(string unitID)
        {
            // First throws when no entry has this unitID, so the unit must already be in the list.
            // The container count is not updated here.
            var unitToRemove = list_oMoveAndWeigh.First(u => u.unitID == unitID);
           
            list_oMoveAndWeigh.Remove(unitToRemove);
        }

        public async Task<bool> setUnitByUnitID(string unitID)
        {
            // Assigning the first result, or null, runs the full unitObject setter. Some of that
            // setter's async work may still be running when this method returns.
            var all = await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(false, unitID, false);

            unitObject = all.ToList().FirstOrDefault();

            if (unitObject == null)
                return false;
            else
                return true;
        }

        /// <summary>
        /// The quantified status is read synchronously and stored directly, bypassing the property
        /// notifications. An invalid result leaves the current quantity null. Otherwise the HZ_Qty
        /// values of the unit's tracking IDs are summed, and an empty set sums to 0. The sum is
        /// also copied into newWeightVolume. With matching UOMs this hits the unchanged case in
        /// calculateQtyToTransact, so 40 current and 40 new gives no quantity until the user enters
        /// something else.
        /// </summary>
        private async void calculateCurrentWeightVolumeInContainer()
        {
            eUnitWasteQuantifiedStatus quantifiedStatus = eUnitWasteQuantifiedStatus.ContainsNoTrackedItem;
            cRV = cUnit.Unit_WhatIsQuantifiedStatusOfWasteInUnit(oMoveAndWeigh.unitObject.HZ_Unit, ref quantifiedStatus);
            oMoveAndWeigh.QuantifiedStatusOfWasteInUnit = quantifiedStatus;

            if (!cRV.IsValid())
            {
                // Container has no waste so no need display a message

                currentWeightVolume = null;
            }
            else
            {
                var all = await StoreManager.TrackingidStore.GetTrackingidsForStorageUnit(unitObject.HZ_Unit, forceRefresh);
                
                currentWeightVolume = all.ToList().Sum(t => t.HZ_Qty);

                if (currentWeightVolume.HasValue)
                {
                    // Starting the entry equal to the current quantity means that, by default,
                    // nothing is transacted for this unit.
                    this.newWeightVolume = (decimal)currentWeightVolume;
                }
                else
                {
                    currentWeightVolume = (decimal) 0;
                }
            }
        }

        public void resetValuesForNextContainer()
        {
        }

        /// <summary>
        /// Syncs only when auto-sync after a transaction is "Y". The connection condition reduces
        /// to syncing on any non-cellular connection, and on cellular only when cellular sync is
        /// allowed. Storage units, tracking IDs and history are synced in that order, and the
        /// method is async void.
        /// </summary>
        public async void SyncUpdates()
        {
            IConnection conn = DependencyService.Get<IConnection>();

            if (Globals.AutoSyncAfterTrans_YN == "Y")
            {
                if ((Globals.AllowSyncOnCellular_YN == "Y" && conn.ActiveConnectionType() == ConnectionTypes.Cellular) || conn.ActiveConnectionType() != ConnectionTypes.Cellular)
                {
                    await StoreManager.StorageUnitStore.SyncAsync();
                    await StoreManager.TrackingidStore.SyncAsync();
                    await StoreManager.SystemHistoryStore.SyncAsync();
                }
            }
        }

        /// <summary>
        /// The IsBusy guard stops a second run from starting while one is in progress. The method
        /// requires at least one listed unit and a target zone, then asks for confirmation. Each
        /// unit is moved, logged, adjusted if it has a quantity, and re-aged. Failed updates,
        /// history writes and age updates only warn and continue. A failed weight adjustment stops
        /// the whole run with the list left uncleared, including units already moved. The finally
        /// block clears IsBusy on every exit.
        /// </summary>
        public async void moveAndWeighContainers()
        {
            if (IsBusy) return;

            try
            {
                IsBusy = true;

                if (list_oMoveAndWeigh.Count <= 0)
                {
                    await Globals.App.MainPage.DisplayAlert("", Localize.GetString("At_Least_One_Storage_Unit_is_Required"), Localize.GetString("Ok"));
                    return;
                }

                if (targetZoneObject == null)
                {
                    await Globals.App.MainPage.DisplayAlert("", Localize.GetString("Target_Zone_Required"), Localize.GetString("Ok"));
                    return;
                }

                if (deviceIsTargetZone)
                    msg = string.Format(Localize.GetString("Move_X_Units_To_This_Device"), list_oMoveAndWeigh.Count);
                else
                    msg = string.Format(Localize.GetString("Move_X_Unit_to_Zone_Y"), list_oMoveAndWeigh.Count, targetZoneObject.HZ_Description);
                
                if (!await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Yes"), Localize.GetString("No")))
                { return; }

                // The position is best effort, with a one-second timeout, and any exception is
                // swallowed. When it fails, GPS stays empty and each unit keeps its existing
                // HZ_GPS.
                string GPS = "";
                try
                {
                    var position = await Globals.location.GetPositionAsync(TimeSpan.FromMilliseconds(1000));
                    GPS = position.Latitude.ToString() + "," + position.Longitude.ToString();
                }
                catch (Exception)
                {
                }

                // One UTC timestamp is shared by every unit moved in this run.
                var transactionDate = DateTime.UtcNow;

                foreach (MoveAndWeighObject oMNW in list_oMoveAndWeigh)
                {
                    #region Update Container
                    // The old zone is captured before it is overwritten, because the history
                    // record names both zones.
                    var currentZone = oMNW.unitObject.HZ_Zone;

                    oMNW.unitObject.HZ_Site = targetZoneObject.HZ_Site;
                    oMNW.unitObject.HZ_Zone = targetZoneObject.HZ_Zone;
                    // Any location inside the old zone is cleared on the move.
                    oMNW.unitObject.HZ_Location = null;
                    oMNW.unitObject.HZ_DateTimeLastSeen = transactionDate;
                    if (!String.IsNullOrWhiteSpace(GPS))
                        oMNW.unitObject.HZ_GPS = GPS;

                    // A failed update shows a message, but the loop still goes on to this unit's
                    // history, weight and age steps.
                    if (!await StoreManager.StorageUnitStore.UpdateAsync(oMNW.unitObject))
                    {
                        msg = string.Format("There was an error updating the Container details to move the Container ({0}) to Zone ({1}).", oMNW.unitObject.HZ_Unit, targetZoneObject.HZ_Zone);
                        await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
                    }
                    #endregion Update Container

                    msg = string.Format("(Mobile App) Container ({0}) moved from Zone ({1}) to Zone ({2}).", oMNW.unitObject.HZ_Unit, currentZone, targetZoneObject.HZ_Zone);

                    HZP_System_History HistoryEvent = new HZP_System_History
                    {
                        HZ_InstallationCode = Globals.user.HZ_InstallationCode,
                        HZ_ActivityCode = ((int)cEnums.eActivityCode.Storage_Unit_Moved_Between_Zones).ToString(),
                        HZ_SourceObject = currentZone,
                        HZ_TargetObject = targetZoneObject.HZ_Zone,
                        HZ_Comment = msg,
                        HZ_InUnit = oMNW.unitObject.HZ_Unit,
                        HZ_Site = targetZoneObject.HZ_Site
                    };

                    if (!await StoreManager.SystemHistoryStore.InsertAsync(HistoryEvent))
                    {
                        msg = string.Format("WARNING - There was an error logging the [Container Moved] event to the transaction history for the Container ({0}).", oMNW.unitObject.HZ_Unit);
                        await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
                    }

                    /* Set Weight and Volumes of Unit Lines */
                    if (oMNW.qtyToTransact.HasValue)
                    {
                        // A percentage UOM overwrites unquantified contents proportionally; any
                        // other UOM overwrites quantified contents in that UOM.
                        if (oMNW.newUOMObject.HZ_UOM.ToUpper().Trim() == Globals.PercentageUom)
                        {
                            cRV = await cUnit.AdjustUnitsWeightVolume_Unquantified_Overwrite_Proportionally(oMNW.unitObject.HZ_Unit, (decimal)oMNW.qtyToTransact);
                        }
                        else
                        {
                            cRV = await cUnit.AdjustUnitsWeightVolume_Quantified_Overwrite_Proportionally(oMNW.unitObject.HZ_Unit, (decimal)oMNW.qtyToTransact, oMNW.newUOMObject.HZ_UOM, false);
                        }

                        // The return inside try still runs the finally block. Entries processed so
                        // far stay in the list because the clear below is skipped.
                        if (!cRV.IsValid())
                        {
                            await Globals.App.MainPage.DisplayAlert("", cRV.Message, Localize.GetString("Ok"));
                            return;
                        }
                        else
                        {
                            // The comment records the entered gross weight, newWeightVolume. The
                            // history row's HZ_TargetQty records qtyToTransact, which is the net
                            // when tare was subtracted. The previous UOM may be null, which the ?.
                            // operator handles.
                            msg = string.Format("(Mobile App) Weight/Volume of Container ({0}) adjusted as part of (Move & Weigh). New Weight/Volume = ({1} {2}), Previous Weight/Volume = ({3} {4}).", oMNW.unitObject.HZ_Unit, oMNW.newWeightVolume.ToString(), oMNW.newUOMObject.HZ_UOM, oMNW.currentWeightVolume.ToString(), oMNW.currentUOMObject?.HZ_UOM);

                            HZP_System_History HistoryEvent2 = new HZP_System_History
                            {
                                HZ_InstallationCode = Globals.user.HZ_InstallationCode,
                                HZ_ActivityCode = ((int)cEnums.eActivityCode.Storage_Unit_Quantified).ToString(),
                                HZ_TargetObject = oMNW.newUOMObject.HZ_UOM,
                                HZ_TargetQty = (decimal)oMNW.qtyToTransact,
                                HZ_Comment = msg,
                                HZ_InUnit = oMNW.unitObject.HZ_Unit,
                                HZ_Site = targetZoneObject.HZ_Site
                            };

                            if (!await StoreManager.SystemHistoryStore.InsertAsync(HistoryEvent2))
                            {
                                msg = string.Format("WARNING - There was an error logging the [Container Weight/Volume Adjusted] event to the transaction history for the Container ({0}).", oMNW.unitObject.HZ_Unit);
                                await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
                            }
                        }
                    }

                    /* Recalculate Unit Age */
                    cRV = await HazMatDLL.SubRoutines.HZ5024.SetAgeForUnit(oMNW.unitObject.HZ_Unit, targetZoneObject.HZ_Site, targetZoneObject.HZ_Zone, null, null, true, null);

                    // An age failure is only reported, and the loop carries on with the next unit.
                    if (!cRV.IsValid())
                    {
                        // Format slot {0} is a line break used twice, {1} is the unit and {2} is
                        // the returned message.
                        msg = string.Format("WARNING - There was an error setting the age for the Container ({1}). The error was:{0}{0}{2}", Environment.NewLine, oMNW.unitObject.HZ_Unit, cRV.Message);
                        await Globals.App.MainPage.DisplayAlert("", msg, Localize.GetString("Ok"));
                    }

                }

                // The list is cleared only after every entry was processed without an early
                // return.
                list_oMoveAndWeigh.Clear();

                await Globals.App.MainPage.DisplayAlert("", Localize.GetString("Operation_completed"), Localize.GetString("Ok"));

                // SyncUpdates is async void, so this call returns before syncing finishes, and its
                // failures are not caught here.
                SyncUpdates();

                return;
            }
            catch (Exception ex)
            {
                // Any exception thrown in the run is shown to the user instead of being
                // propagated.
                await Globals.App.MainPage.DisplayAlert("", ex.Message, Localize.GetString("Ok"));
                return;
            }
            finally
            {
                IsBusy = false;
            }

        }
    }
}
