/*
 * Shows a single unit's inspection, with a checklist tab and a weight tab that share one
 * InspectionDetailsViewModel built from the result record and the unit, both passed by ref. Save
 * copies each checklist answer into the record's numbered result fields and derives the overall
 * conformity. It then saves, re-quantifies the waste when the quantity changed, and pops back.
 * Each time the page appears, its data is reloaded through LoadAllCommand.
 */
using System;
using System.Collections.Generic;

using Xamarin.Forms;
using HazMat.DataObjects;
using HazMat.Clients.Portable;

namespace HazMat.Clients.UI.Pages.HazMat
{
    class InspectionDetailNavigationPage : TabbedPage
    {
        InspectionDetailsViewModel vm;
        public InspectionDetailNavigationPage()
        {
            ToolbarItem barItem = new ToolbarItem() { Text = Localize.GetString("Save", Localize.CurrentCultureInfo), Command = new Command(() => { saveInspection(); }) };
            barItem.Icon = (Device.OnPlatform("","", "createAction.png").ToString());
            this.ToolbarItems.Add(barItem);

        }
        /// <summary>
        /// record is dereferenced for the title, so it must not be null.
        /// </summary>
        public InspectionDetailNavigationPage(ref HZP_SELRIZA_Inspection_Results record, ref Storage_Xref_Waste Unit) : this()
        {
            string str = Localize.GetString("X_Inspection", Localize.CurrentCultureInfo);
            Title = string.Format(str, record.HZ_Unit);

            // The navigation bar shows no back button, and Save pops the page once it succeeds.
            NavigationPage.SetHasBackButton(this, false);
            vm = new InspectionDetailsViewModel(Navigation, ref record, ref Unit);
            this.Children.Add(new InspectionDetailChecklistPage(ref vm));

            this.Children.Add(new InspectionDetailWeightPage(ref vm));
            
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            vm.LoadAllCommand.Execute(false);
            UpdatePage();
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();
        }
        void UpdatePage()
        {
        }

        async void saveInspection()
        {
            try
            {
                HZP_SELRIZA_Inspection_Checks[] questions = new HZP_SELRIZA_Inspection_Checks[vm.Questions.Count];
                vm.Questions.CopyTo(questions, 0);
                // Starts as conforming ("Y"). Any failing answer sets it to "N" through setResult,
                // and nothing sets it back.
                string overAllResult = "Y";
                foreach (var question in vm.Questions)
                {
                    // HZ_QuestionSeq values 1 to 20 map to HZ_Result1 through HZ_Result20. A
                    // question with any other sequence number is skipped and does not affect the
                    // overall result.
                    switch (question.HZ_QuestionSeq) {
                        case 1: vm.resultRecord.HZ_Result1 = setResult(question, ref overAllResult); break;
                        case 2: vm.resultRecord.HZ_Result2 = setResult(question, ref overAllResult); break;
                        case 3: vm.resultRecord.HZ_Result3 = setResult(question, ref overAllResult); break;
                        case 4: vm.resultRecord.HZ_Result4 = setResult(question, ref overAllResult); break;
                        case 5: vm.resultRecord.HZ_Result5 = setResult(question, ref overAllResult); break;
                        case 6: vm.resultRecord.HZ_Result6 = setResult(question, ref overAllResult); break;
                        case 7: vm.resultRecord.HZ_Result7 = setResult(question, ref overAllResult); break;
                        case 8: vm.resultRecord.HZ_Result8 = setResult(question, ref overAllResult); break;
                        case 9: vm.resultRecord.HZ_Result9 = setResult(question, ref overAllResult); break;
                        case 10: vm.resultRecord.HZ_Result10 = setResult(question, ref overAllResult); break;
                        case 11: vm.resultRecord.HZ_Result11 = setResult(question, ref overAllResult); break;
                        case 12: vm.resultRecord.HZ_Result12 = setResult(question, ref overAllResult); break;
                        case 13: vm.resultRecord.HZ_Result13 = setResult(question, ref overAllResult); break;
                        case 14: vm.resultRecord.HZ_Result14 = setResult(question, ref overAllResult); break;
                        case 15: vm.resultRecord.HZ_Result15 = setResult(question, ref overAllResult); break;
                        case 16: vm.resultRecord.HZ_Result16 = setResult(question, ref overAllResult); break;
                        case 17: vm.resultRecord.HZ_Result17 = setResult(question, ref overAllResult); break;
                        case 18: vm.resultRecord.HZ_Result18 = setResult(question, ref overAllResult); break;
                        case 19: vm.resultRecord.HZ_Result19 = setResult(question, ref overAllResult); break;
                        case 20: vm.resultRecord.HZ_Result20 = setResult(question, ref overAllResult); break;
                    }
                }
                vm.resultRecord.HZ_Conforming_YN = overAllResult;

                await vm.SaveInspection();

                // Waste is re-quantified only when the entered quantity differs from the unit's
                // HZ_QtyFigure, compared as a double.
                if(vm.WasteQty!= (double)vm.Unit.HZ_QtyFigure)
                {
                    await vm.QuantifyWaste();
                }

                // The page is popped only after the saves succeed. An exception shows its message
                // and keeps the page open.
                await Navigation.PopAsync();
            }
            catch (Exception ex)
            {
                await DisplayAlert("", ex.Message, Localize.GetString("Ok"));
            }
            }

        /// <summary>
        /// An answer passes when it equals HZ_CheckedIsPass_YN. Y with Y gives "P", Y with N gives
        /// "F", N with N gives "P", and N with Y gives "F". Every failure also sets OverAllResult
        /// to "N".
        /// </summary>
        string setResult(HZP_SELRIZA_Inspection_Checks Question, ref string OverAllResult)
        {
            
            if (Question.HZ_CheckedIsPass_YN == "Y" && Question.Result == "Y")
                return "P";
            else if (Question.HZ_CheckedIsPass_YN == "Y" && Question.Result == "N")
            {
                OverAllResult = "N";
                return "F";
            }
            else if (Question.HZ_CheckedIsPass_YN == "N" && Question.Result == "N")
                return "P";
            else if (Question.HZ_CheckedIsPass_YN == "N" && Question.Result == "Y")
            {
                OverAllResult = "N";
                return "F";
            }
            else
            {
                // Any other pairing, such as a blank answer, counts as a failure.
                OverAllResult = "N";
                return "F";
            }
        }

    }
}
