using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using MvvmHelpers;
using Xamarin.Forms;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using static HazMat.DataObjects.HelperObjects.Enums;
using HazMat.Utils.Helpers;
using HazMatDLL;

namespace HazMat.Clients.Portable
{
    /// <summary>
    /// The inspection of one unit: the checklist questions, whose answers the page writes into
    /// the unit's result record, and the unit's weight or volume, which is quantified when it
    /// differs from what the unit holds. The result record and the unit are the zone view
    /// model's own objects, so what is saved here shows there too.
    /// </summary>
    public class InspectionDetailsViewModel : ViewModelBase
    {
        public QuantifyObject quantifyWaste;

        public ObservableRangeCollection<HZP_SELRIZA_Inspection_Checks> Questions { get; } = new ObservableRangeCollection<HZP_SELRIZA_Inspection_Checks>();
        public ObservableRangeCollection<HZT_UOM_Types> UOM_Types { get; } = new ObservableRangeCollection<HZT_UOM_Types>();
        public ObservableRangeCollection<HZP_Scales> Scales { get; } = new ObservableRangeCollection<HZP_Scales>();

        HZP_Storage_Units storageUnitObject;
        HZP_Storage_Unit_Types storageUnitType;

        public InspectionDetailsViewModel(INavigation navigation, ref HZP_SELRIZA_Inspection_Results record, ref Storage_Xref_Waste Unit) : base(navigation)
        {
            resultRecord = record;
            this.Unit = Unit;
            quantifyWaste = new QuantifyObject();
            quantifyWaste.Unit = Unit?.HZ_Unit;
            // The entry starts at what the unit holds, so an unchanged figure quantifies nothing.
            quantifyWaste.Qty = (double)(Unit?.HZ_QtyFigure ?? 0);
        }

        /// <summary>
        /// The unit's inspection record of the week; the page sets its results and conforming flag.
        /// </summary>
        public HZP_SELRIZA_Inspection_Results resultRecord { get; set; }

        public Storage_Xref_Waste Unit { get; set; }

        /// <summary>
        /// The unit of measure in use before the page switched to an estimate, restored on return.
        /// </summary>
        public HZT_UOM_Types perviousUOM { get; set; }

        public double WasteQty
        {
            get { return quantifyWaste.Qty; }
            set
            {
                if (quantifyWaste.Qty != value)
                {
                    quantifyWaste.Qty = value;
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// Setting a unit of measure means a plain weight or volume; the estimate setters mark the
        /// estimate after setting theirs.
        /// </summary>
        public HZT_UOM_Types UOM
        {
            get { return quantifyWaste.UOM; }
            set
            {
                if (quantifyWaste.UOM != value)
                {
                    quantifyWaste.UOM = value;
                    OnPropertyChanged();
                }
                quantifyWaste.WeightType = 0;
            }
        }

        public bool IncTare
        {
            get { return quantifyWaste.IncTare; }
            set
            {
                if (quantifyWaste.IncTare != value)
                {
                    quantifyWaste.IncTare = value;
                    OnPropertyChanged();
                }
            }
        }

        HZP_Scales _SelectedScale;
        public HZP_Scales SelectedScale
        {
            get { return _SelectedScale; }
            set
            {
                if (_SelectedScale != value)
                {
                    _SelectedScale = value;
                    OnPropertyChanged();
                }
            }
        }

        /// <summary>
        /// True when an estimate is a percentage of the unit's capacity in the unit's own unit of
        /// measure (the unit has a capacity and holds quantified waste or none); false when an
        /// estimate is the percentage figure that unquantified waste is kept in.
        /// </summary>
        public bool WeightTypeIndexVisible
        {
            get
            {
                return CheckHasCapacity()
                    && (quantifyWaste.QuantifiedStatusOfWasteInUnit == eUnitWasteQuantifiedStatus.Quantified
                        || quantifyWaste.QuantifiedStatusOfWasteInUnit == eUnitWasteQuantifiedStatus.ContainsNoTrackedItem);
            }
        }

        /// <summary>
        /// The unit's capacity, or its type's when the unit has none; null when neither has one.
        /// </summary>
        decimal? MaxCapacity
        {
            get
            {
                if (storageUnitObject != null && storageUnitObject.HZ_MaxQty != null)
                    return storageUnitObject.HZ_MaxQty > 0 ? storageUnitObject.HZ_MaxQty : null;
                if (storageUnitType != null && storageUnitType.HZ_MaxQty > 0)
                    return storageUnitType.HZ_MaxQty;
                return null;
            }
        }

        /// <summary>
        /// Capacity and tare are held in the tare unit of measure of the unit, or of its type.
        /// </summary>
        string TareUOM
        {
            get
            {
                if (storageUnitObject != null && !string.IsNullOrWhiteSpace(storageUnitObject.HZ_TareUOM))
                    return storageUnitObject.HZ_TareUOM;
                return storageUnitType?.HZ_TareUOM;
            }
        }

        decimal? TareWeight
        {
            get
            {
                if (storageUnitObject != null && storageUnitObject.HZ_Tare != null)
                    return storageUnitObject.HZ_Tare;
                return storageUnitType?.HZ_Tare;
            }
        }

        public bool CheckHasCapacity()
        {
            return MaxCapacity != null && !string.IsNullOrWhiteSpace(TareUOM);
        }

        /// <summary>
        /// An estimate kept as the percentage figure of unquantified waste.
        /// </summary>
        public async void setUOMPercent()
        {
            await setUOMByString(Globals.PercentageUom.ToUpper().Trim());
            quantifyWaste.WeightType = 1;
        }

        /// <summary>
        /// An estimate as a percentage of the unit's capacity, recorded in the unit of measure the
        /// capacity is held in.
        /// </summary>
        public async void setUOMUnitUOM()
        {
            if (!string.IsNullOrWhiteSpace(TareUOM))
            {
                await setUOMByString(TareUOM.ToUpper().Trim());
            }
            quantifyWaste.WeightType = 1;
        }

        /// <summary>
        /// Only enabled UOM types are searched; false when none matches (UOM is then null).
        /// </summary>
        public async Task<bool> setUOMByString(string uom)
        {
            if (UOM_Types.Count <= 0)
            {
                UOM_Types.ReplaceRange(await getUOMTypes());
            }
            UOM = UOM_Types.Where(u => u.HZ_UOM.ToUpper().Trim() == uom.ToUpper().Trim()).FirstOrDefault();
            if (UOM == null)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// When the two codes are equal the value is returned unchanged without calling cUOM.
        /// </summary>
        public decimal ConvertUom(string FromUom, string ToUom, decimal value)
        {
            decimal retVal = value;

            if (FromUom != ToUom)
            {
                cUOM.Convert(value, FromUom, ToUom, ref retVal);
            }

            return retVal;
        }

        /// <summary>
        /// Saves the unit's inspection record of the week (the zone's header is made first when
        /// missing) through ZoneInspection.RecordInspection, stamped with now and the user.
        /// </summary>
        public async Task<List<Msg_Action>> SaveInspection()
        {
            List<Msg_Action> ret = new List<Msg_Action>();
            try
            {
                resultRecord.HZ_DateOfInspection = DateTime.UtcNow;
                resultRecord.HZ_InspectedBy = Globals.user.HZ_User;

                ZoneInspection dll = new ZoneInspection();
                return await dll.RecordInspection(new List<HZP_SELRIZA_Inspection_Results> { resultRecord }, Globals.user);
            }
            catch (Exception ex)
            {
                ret.Add(new Msg_Action() { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = "Exception within [InspectionDetailsViewModel.SaveInspection()]. Ex = " + ex.Message });
                return ret;
            }
        }

        /// <summary>
        /// Sets the unit's contents to the entered figure through Quantify_Waste.QuantifyWaste. A
        /// weight that includes the tare has the tare taken off; an estimate in the capacity's
        /// unit of measure is that percentage of the capacity.
        /// </summary>
        public async Task<List<Msg_Action>> QuantifyWaste()
        {
            List<Msg_Action> ret = new List<Msg_Action>();

            if (UOM == null)
            {
                ret.Add(new Msg_Action() { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = Localize.GetString("Unit_of_Measure_Required") });
                return ret;
            }

            try
            {
                bool isPercentage = UOM.HZ_UOM.ToUpper().Trim() == Globals.PercentageUom.ToUpper().Trim();
                double qtyToTransact = WasteQty;

                if (!isPercentage && quantifyWaste.WeightType == 1 && CheckHasCapacity())
                {
                    qtyToTransact = (double)ConvertUom(TareUOM, UOM.HZ_UOM, MaxCapacity.Value) * WasteQty / 100;
                }
                else if (!isPercentage && IncTare && TareWeight != null && !string.IsNullOrWhiteSpace(TareUOM))
                {
                    qtyToTransact = WasteQty - (double)ConvertUom(TareUOM, UOM.HZ_UOM, TareWeight.Value);
                }

                quantifyWaste.Unit = Unit.HZ_Unit;
                quantifyWaste.StorageUnitObject = storageUnitObject;
                quantifyWaste.QtyToTransact = qtyToTransact;

                Quantify_Waste dll = new Quantify_Waste();
                return await dll.QuantifyWaste(quantifyWaste, Globals.user);
            }
            catch (Exception ex)
            {
                ret.Add(new Msg_Action() { Style = (int)AlertStyle.Error, Type = (int)MessageType.Client, Message = "Exception within [InspectionDetailsViewModel.QuantifyWaste()]. Ex = " + ex.Message });
                return ret;
            }
        }

        #region Commands

        async Task<IEnumerable<HZT_UOM_Types>> getUOMTypes()
        {
            var tmpHold = await StoreManager.UOMTypeStore.GetItemsAsync(false);
            return tmpHold.Where(u => u.HZ_Enabled_YN?.ToUpper().Trim() == "Y").ToList();
        }

        /// <summary>
        /// The enabled questions that apply to the unit's waste (hazardous or not), in their
        /// order, each answered as the record's stored result says: a pass gives the passing
        /// answer, a fail the other one, no result no answer.
        /// </summary>
        async Task<IEnumerable<HZP_SELRIZA_Inspection_Checks>> getQuestions()
        {
            bool isHaz = resultRecord.HZ_IsHazWaste_YN == "Y";
            List<HZP_SELRIZA_Inspection_Checks> questions = (await StoreManager.Inspection_ChecksStore.GetItemsAsync(false))
                .Where(q => q.HZ_Enabled_YN == "Y" && (isHaz ? q.HZ_IsHaz_YN == "Y" : q.HZ_IsNonHaz_YN == "Y"))
                .OrderBy(q => q.HZ_QuestionSeq)
                .ToList();

            foreach (HZP_SELRIZA_Inspection_Checks question in questions)
            {
                string result = getResult(question.HZ_QuestionSeq);
                string other = question.HZ_CheckedIsPass_YN == "Y" ? "N" : "Y";
                if (result == "P")
                    question.Result = question.HZ_CheckedIsPass_YN;
                else if (result == "F")
                    question.Result = other;
                else
                    question.Result = null;
            }
            return questions;
        }

        string getResult(int questionSeq)
        {
            switch (questionSeq)
            {
                case 1: return resultRecord.HZ_Result1;
                case 2: return resultRecord.HZ_Result2;
                case 3: return resultRecord.HZ_Result3;
                case 4: return resultRecord.HZ_Result4;
                case 5: return resultRecord.HZ_Result5;
                case 6: return resultRecord.HZ_Result6;
                case 7: return resultRecord.HZ_Result7;
                case 8: return resultRecord.HZ_Result8;
                case 9: return resultRecord.HZ_Result9;
                case 10: return resultRecord.HZ_Result10;
                case 11: return resultRecord.HZ_Result11;
                case 12: return resultRecord.HZ_Result12;
                case 13: return resultRecord.HZ_Result13;
                case 14: return resultRecord.HZ_Result14;
                case 15: return resultRecord.HZ_Result15;
                case 16: return resultRecord.HZ_Result16;
                case 17: return resultRecord.HZ_Result17;
                case 18: return resultRecord.HZ_Result18;
                case 19: return resultRecord.HZ_Result19;
                case 20: return resultRecord.HZ_Result20;
                default: return null;
            }
        }

        ICommand loadAllCommand;
        public ICommand LoadAllCommand
        {
            get { return loadAllCommand ?? (loadAllCommand = new Command<bool>(async (force) => await ExecuteLoadAllCommandAsync(force))); }
        }

        /// <summary>
        /// Loads the checklist, the units of measure and scales, and the unit's record, type and
        /// quantified status; the first time, the unit of measure is set to the unit's (the
        /// percentage for unquantified waste). Lists already loaded are kept, so answers given
        /// are not lost when the page appears again. Returns false only when a load is running.
        /// </summary>
        public async Task<bool> ExecuteLoadAllCommandAsync(bool force = false)
        {
            if (IsBusy)
                return false;

            try
            {
                IsBusy = true;

                if (Questions.Count <= 0)
                {
                    Questions.ReplaceRange(await getQuestions());
                }
                if (UOM_Types.Count <= 0)
                {
                    UOM_Types.ReplaceRange(await getUOMTypes());
                }
                if (Scales.Count <= 0)
                {
                    Scales.ReplaceRange(await StoreManager.ScaleStore.GetItemsAsync(false));
                }

                if (storageUnitObject == null && Unit != null)
                {
                    storageUnitObject = (await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(false, Unit.HZ_Unit, false)).FirstOrDefault();
                    if (storageUnitObject != null && !string.IsNullOrWhiteSpace(storageUnitObject.HZ_UnitType))
                    {
                        storageUnitType = (await StoreManager.StorageUnitTypeStore.GetItemsAsync(false))
                            .Where(t => t.HZ_UnitType.ToUpper().Trim() == storageUnitObject.HZ_UnitType.ToUpper().Trim()).FirstOrDefault();
                    }

                    eUnitWasteQuantifiedStatus status = eUnitWasteQuantifiedStatus.Error;
                    cUnit.Unit_WhatIsQuantifiedStatusOfWasteInUnit(Unit.HZ_Unit, ref status);
                    quantifyWaste.QuantifiedStatusOfWasteInUnit = status;
                    OnPropertyChanged("WeightTypeIndexVisible");

                    if (UOM == null)
                    {
                        if (status == eUnitWasteQuantifiedStatus.UnQuantified)
                            await setUOMByString(Globals.PercentageUom.ToUpper().Trim());
                        else if (!string.IsNullOrWhiteSpace(Unit.HZ_UOM))
                            await setUOMByString(Unit.HZ_UOM);
                        else if (!string.IsNullOrWhiteSpace(TareUOM))
                            await setUOMByString(TareUOM);
                    }
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                IsBusy = false;
            }
            return true;
        }

        #endregion
    }
}
