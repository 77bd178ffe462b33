/*
 * Two async searches take the text in TargetFilter and load what it names into the shared
 * view-model state: TrackedObjects, StorageUnitHistory, UOM, TotalQty and the NoSourceFound flag
 * with its message. One reads the text as a storage unit ID and works out the unit's total through
 * HazMatDLL.cUnit calls chosen by how the unit's waste is quantified. The other reads it as a
 * tracking ID and takes the unit and quantity straight from StorageUnitObject. Both run in the
 * same order: set IsBusy, reset the totals, resolve the target, load items and history, call
 * SortSourceUnits, decide the not-found message, raise change notifications for the detail fields,
 * then clear IsBusy.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading.Tasks;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.DataStore.Azure;
using MvvmHelpers;
using Plugin.DeviceInfo;
using Xamarin.Forms;

namespace HazMat.Clients.Portable
{
    public partial class IdentifyWasteViewModel : ViewModelBase
    {
        /// <summary>
        /// Resolves TargetFilter as a storage unit. It returns true on every path that completes,
        /// so callers learn of failure only through NoSourceFound, _ErrorMsgTotalQtyInUnit and an
        /// emptied TrackedObjects.
        /// </summary>
        private async Task<bool> SearchTabSourcesExecuteAsync(bool force = false)
        {
            // The unit and total build up in these locals and reach UOM and TotalQty only if
            // Result is valid at the end, so a half-finished calculation is never shown.
            string iUOM = "";
            decimal iTotalQty = 0;

            // Result is assigned only inside the found-unit branch, and it is read only there.
            HazMatDLL.cRetval Result = null;
            IsBusy = true;
            NoSourceFound = false;
            UOM = "";                       // instantly resetting eliminates the possibility that previously entered data is displayed with a "new" badge
            TotalQty = 0;
            // Cleared with the totals so an error from an earlier unit does not stay on screen for
            // this one.
            _ErrorMsgTotalQtyInUnit = "";

            if (!string.IsNullOrEmpty(TargetFilter))
            {
                // From here on the code reads StorageUnitObject, including its HZ_Unit, so a true
                // result is expected to leave it set to the resolved unit.
                if (await setStorageUnitByString(TargetFilter))
                {
                    List<System_History_Records> HistoryItems = null;

                    var trackeditems = TrackedObjects;
                    var collection = await getTrackingidsByStorageUnit(false, StorageUnitObject);
                    trackeditems.ReplaceRange(collection);
                    // History is looked up by the raw TargetFilter text, not by StorageUnitObject.
                    HazMatDLL.cSysHistory.GetSystemHistroy(TargetFilter, out HistoryItems);
                    StorageUnitHistory.ReplaceRange(HistoryItems);

                    // -- START calculate total qty in unit
                    Result = HazMatDLL.cUnit.Unit_WhatIsQuantifiedStatusOfWasteInUnit(TargetFilter, ref _QuantifiedStatusOfWasteInUnit);
                    // If the status lookup fails, the switch is skipped and its error result
                    // reaches the check below, which then empties TrackedObjects.
                    if (!Result.IsError())
                    {
                        switch (_QuantifiedStatusOfWasteInUnit)
                        {
                            // The first quantified non-component item sets the unit. The sum runs
                            // only if every item in the unit can be converted into that unit. For
                            // example, if that item is in kg and all items convert, TotalQty
                            // becomes their sum in kg. If the unit lookup itself errors, no
                            // message is set and its result goes straight to the final check.
                            case Enums.eUnitWasteQuantifiedStatus.Quantified:
                                Result = HazMatDLL.cUnit.GetUOMOfFirstQuantifiedNonComponent(TargetFilter,  ref iUOM);
                                if (!Result.IsError())
                                {
                                    Result = HazMatDLL.cUnit.AllWasteInUnitCanBeConvertedIntoSpecifiedUOM( StorageUnitObject.HZ_Unit, iUOM );
                                    if ( Result.IsValid() )
                                    {
                                        // SUM the Quantities
                                        Result = HazMatDLL.cUnit.SumTheWasteInUnitInSpecifiedUOM(TargetFilter, iUOM, ref iTotalQty);
                                        if (!Result.IsValid() )
                                        {
                                            _ErrorMsgTotalQtyInUnit = "CANNOT SUM CURRENT WEIGHT";
                                        }
                                    }
                                    else
                                    {
                                        _ErrorMsgTotalQtyInUnit = "CANNOT CONVERT CURRENT WEIGHT";
                                    }
                                }
                                break;

                            // The literal "%" is used as the unit, and the total comes from
                            // SumUnquantified on HZ_Unit rather than from TargetFilter.
                            case Enums.eUnitWasteQuantifiedStatus.UnQuantified:
                                // sum UnQuantNum
                                iUOM = "%";
                                Result = HazMatDLL.cUnit.SumUnquantified(StorageUnitObject.HZ_Unit, ref iTotalQty);
                                if (!Result.IsValid())
                                {
                                    _ErrorMsgTotalQtyInUnit = "CANNOT SUM CURRENT UNQUANTIFIED";
                                }
                                break;

                            // No total is worked out for mixed or empty units. Result still holds
                            // the status lookup's result, so if that was valid the initial "" and
                            // 0 are published.
                            case Enums.eUnitWasteQuantifiedStatus.ContainsBothQuantifiedAndUnquantified:
                            case Enums.eUnitWasteQuantifiedStatus.ContainsNoTrackedItem:
                            default:
                                break;
                        }
                    }
                    // If any step of the total calculation fails, the tracked items loaded above
                    // are removed from the display, but StorageUnitHistory keeps what was just
                    // loaded.
                    if ( Result.IsValid() )
                    {
                        UOM = iUOM;
                        TotalQty = iTotalQty;
                    }
                    else
                    {
                        TrackedObjects.ReplaceRange(new List<Storage_Xref_Waste>());
                    }
                    // END calculate total qty in unit
                }
				else
				{
					TrackedObjects.ReplaceRange(new List<Storage_Xref_Waste>());	// nothing here
				}
			}
            else
            {
                TrackedObjects.ReplaceRange(new List<Storage_Xref_Waste>());	// no target
            }

            SortSourceUnits();
            // The message needs all three conditions. A unit that is found but holds no items
            // leaves StorageUnitObject set, so no "nothing found" message appears, and an empty
            // filter never shows one.
            if (TrackedObjectsGrouped.Count == 0 && TargetFilter != "" && StorageUnitObject == null)
            {
                NoSourceFoundMessage = Localize.GetString("Nothing_found_for", "") + ": " + TargetFilter;
                NoSourceFound = true;
            }
            else
            {
                NoSourceFound = false;
            }

			// These are raised by name so the bound caption and value fields refresh for the new
			// unit. Each string must match a property name exactly, and the list is repeated in
			// the container search.
			OnPropertyChanged("Caption_UnitID");
			OnPropertyChanged("Value_UnitID");
			OnPropertyChanged("Caption_UnitType");
			OnPropertyChanged("Value_UnitType");
			OnPropertyChanged("Caption_Site");
			OnPropertyChanged("Value_Site");
			OnPropertyChanged("Caption_Zone");
			OnPropertyChanged("Value_Zone");
			OnPropertyChanged("Caption_Location");
			OnPropertyChanged("Value_Location");
			OnPropertyChanged("Caption_TopHazard");
			OnPropertyChanged("Value_TopHazard");
			OnPropertyChanged("Caption_LastWaste");
			OnPropertyChanged("Value_LastWaste");
			OnPropertyChanged("Caption_CleanYN");
			OnPropertyChanged("Value_CleanYN");
			OnPropertyChanged("Caption_DisposalRoute");
			OnPropertyChanged("Value_DisposalRoute");
			OnPropertyChanged("Caption_TotalQty");
			OnPropertyChanged("Value_TotalQty");

			// GPS and the date fields are refreshed along with the others because they also depend
			// on the resolved unit.
			OnPropertyChanged("GPS");
			OnPropertyChanged("GPSVisible");
			OnPropertyChanged("Caption_DateTimeCreated");
			OnPropertyChanged("Value_DateTimeCreated");
			OnPropertyChanged("Caption_DateTimeOldest");
			OnPropertyChanged("Value_DateTimeOldest");
			OnPropertyChanged("Caption_DateTimeCleaned");
			OnPropertyChanged("Value_DateTimeCleaned");
			OnPropertyChanged("Caption_DateTimeActive");
			OnPropertyChanged("Value_DateTimeActive");
			OnPropertyChanged("Caption_DateTimeLastSeen");
			OnPropertyChanged("Value_DateTimeLastSeen");
			OnPropertyChanged("Caption_DateTimeCompliance");
			OnPropertyChanged("Value_DateTimeCompliance");
            IsBusy = false;

            return (true);
        }

        /// <summary>
        /// Same flow as the unit search, but TargetFilter is resolved as a tracking ID and no
        /// quantity calculation or conversion runs.
        /// </summary>
        private async Task<bool> SearchTabSourceContainersExecuteAsync(bool force = false)
        {
            IsBusy = true;
            NoSourceFound = false;
            UOM = "";       // instantly resetting eliminates the possibility that previously entered data is displayed with a "new" badge
            TotalQty = 0;

            if (!string.IsNullOrEmpty(TargetFilter))
            {
                // After a match, the tracked items, unit and quantity are all read from
                // StorageUnitObject, so this call is expected to set it.
                if (await setTrackingIDByString(TargetFilter))
                {
                    List<System_History_Records> HistoryItems = null;

                    var trackeditems = TrackedObjects;
                    var collection   = await getTrackingidsByStorageUnit(false, StorageUnitObject);
                    trackeditems.ReplaceRange(collection);
                    // As in the unit search, history is keyed on the text the user entered, here
                    // the tracking ID.
                    HazMatDLL.cSysHistory.GetSystemHistroy(TargetFilter, out HistoryItems);
                    StorageUnitHistory.ReplaceRange(HistoryItems);

                    // -- START calculate total qty in unit
                    UOM = StorageUnitObject.HZ_UOM;
                    // HZ_QtyFigure is nullable; a container with no quantity figure, such as one
                    // holding unquantified waste, shows a zero total.
                    TotalQty = StorageUnitObject.HZ_QtyFigure.GetValueOrDefault();
                    // END calculate total qty in unit
                }
                else
                {
                    TrackedObjects.ReplaceRange(new List<Storage_Xref_Waste>());  // nothing here
                }
            }
            else
            {
                TrackedObjects.ReplaceRange(new List<Storage_Xref_Waste>());	// no target
            }

            SortSourceUnits();
            // The same three conditions as the unit search, so a match with no grouped items still
            // shows no message.
            if (TrackedObjectsGrouped.Count == 0 && TargetFilter != "" && StorageUnitObject == null)
            {
                NoSourceFoundMessage = Localize.GetString("Nothing_found_for", "") + ": " + TargetFilter;
                NoSourceFound = true;
            }
            else
            {
                NoSourceFound = false;
            }

			// Keep this list in step with the unit search so both searches refresh the same bound
			// fields.
			OnPropertyChanged("Caption_UnitID");
			OnPropertyChanged("Value_UnitID");
			OnPropertyChanged("Caption_UnitType");
			OnPropertyChanged("Value_UnitType");
			OnPropertyChanged("Caption_Site");
			OnPropertyChanged("Value_Site");
			OnPropertyChanged("Caption_Zone");
			OnPropertyChanged("Value_Zone");
			OnPropertyChanged("Caption_Location");
			OnPropertyChanged("Value_Location");
			OnPropertyChanged("Caption_TopHazard");
			OnPropertyChanged("Value_TopHazard");
			OnPropertyChanged("Caption_LastWaste");
			OnPropertyChanged("Value_LastWaste");
			OnPropertyChanged("Caption_CleanYN");
			OnPropertyChanged("Value_CleanYN");
			OnPropertyChanged("Caption_DisposalRoute");
			OnPropertyChanged("Value_DisposalRoute");
			OnPropertyChanged("Caption_TotalQty");
			OnPropertyChanged("Value_TotalQty");

			OnPropertyChanged("GPS");
			OnPropertyChanged("GPSVisible");
			OnPropertyChanged("Caption_DateTimeCreated");
			OnPropertyChanged("Value_DateTimeCreated");
			OnPropertyChanged("Caption_DateTimeOldest");
			OnPropertyChanged("Value_DateTimeOldest");
			OnPropertyChanged("Caption_DateTimeCleaned");
			OnPropertyChanged("Value_DateTimeCleaned");
			OnPropertyChanged("Caption_DateTimeActive");
			OnPropertyChanged("Value_DateTimeActive");
			OnPropertyChanged("Caption_DateTimeLastSeen");
			OnPropertyChanged("Value_DateTimeLastSeen");
			OnPropertyChanged("Caption_DateTimeCompliance");
			OnPropertyChanged("Value_DateTimeCompliance");
            IsBusy = false;

            // Always true, as in the unit search. Outcomes are reported only through the
            // properties set above.
            return (true);
        }

    }
}
