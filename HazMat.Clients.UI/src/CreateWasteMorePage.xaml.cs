/*
 * Shows the optional project, lot number, manufacturing order and sample reference fields for a
 * new waste record, all bound to a view model shared with the other create-waste tabs. The
 * view-model constructor sets the binding context and then runs ValidateTheParameters. That method
 * applies the same rule to each field: the field is hidden when its prompt flag is off, but a
 * preset value is copied into the view model and the field is shown read-only. EntryLimit caps
 * entry text at the length held in _limit.
 */
using System;
using System.Collections.Generic;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using Syncfusion.SfAutoComplete.XForms;
using HazMat.DataObjects.HelperObjects;
using static HazMat.DataObjects.HelperObjects.Msg_Action;
using HazMat.Utils.Helpers;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class CreateWasteMorePage : ContentPage
    {
        CreateWasteViewModel vm;
        /// <summary>
        /// Maximum number of characters EntryLimit lets an entry keep.
        /// </summary>
        int _limit = 15;
        public CreateWasteMorePage()
        {
            InitializeComponent();
            Icon = Device.OnPlatform("more.png", "", "");
            Padding = new Thickness(Device.OnPlatform<int>(10, 10, 0), 20, Device.OnPlatform<int>(10, 10, 0), 5);

        }
        /// <summary>
        /// The stored view model is also the binding context, so this page and every other page
        /// given the same instance read and write the same waste state.
        /// </summary>
        public CreateWasteMorePage(ref CreateWasteViewModel vm) : this()
        {
            this.vm = vm;
            this.BindingContext = vm;

            // ValidateTheParameters is async void and is not awaited, so the project lookup and
            // any alert it raises can finish after the constructor has returned.
            ValidateTheParameters();
        }

        async void ValidateTheParameters()
        {
            // Not prompted means hidden, unless a preset value below turns the field back on as
            // read-only. For example, with gbPromtProjRef false and a preset project reference,
            // the picker ends up visible but disabled.
            if (!vm.newWaste.gbPromtProjRef)
            {
                pProject.IsVisible = false;
                lblProject.IsVisible = false;
            }


            if (vm.newWaste.gsProjectRef != null)
            {
                // A failed lookup only shows an alert. The visibility handling below still runs,
                // so a read-only picker can appear without a selected project.
                if (!await vm.setProjectByString(vm.newWaste.gsProjectRef))
                {
                    await DisplayAlert("", Localize.GetString("Project_does_not_exist"), Localize.GetString("Ok"));
                }

                if (!vm.newWaste.gbPromtProjRef)
                {
                    lblProject.IsVisible = true;
                    pProject.IsVisible = true;
                    pProject.IsEnabled = false;
                }
            }

            if (!vm.newWaste.gbPromtLot)
            {
                eLotNum.IsVisible = false;
                lblLotNum.IsVisible = false;
            }

           

            // When the lot is prompted and also preset, the preset is copied into LotNumb and the
            // field stays editable. Only the not-prompted case locks it.
            if (vm.newWaste.gsLotNo != null)
            {

                vm.LotNumb = vm.newWaste.gsLotNo;

                if (!vm.newWaste.gbPromtLot)
                {
                    lblLotNum.IsVisible = true;
                    eLotNum.IsVisible = true;
                    eLotNum.IsEnabled = false;
                }
            }


            if (!vm.newWaste.gbPromtManuOrder)
            {
                eOrder.IsVisible = false;
                lblOrder.IsVisible = false;
            }
            if (vm.newWaste.gsManuOrderNo != null)
            {
                vm.Order = vm.newWaste.gsManuOrderNo;

                if (!vm.newWaste.gbPromtManuOrder)
                {
                    lblOrder.IsVisible = true;
                    eOrder.IsVisible = true;
                    eOrder.IsEnabled = false;
                }
            }

            if (!vm.newWaste.gbPromtSampRef)
            {
                eSRef.IsVisible = false;
                lblSRef.IsVisible = false;
            }

            if (vm.newWaste.gsSampleRef != null)
            {
                vm.SampleRef = vm.newWaste.gsSampleRef;

                if (!vm.newWaste.gbPromtSampRef)
                {
                    lblSRef.IsVisible = true;
                    eSRef.IsVisible = true;
                    eSRef.IsEnabled = false;
                }
            }

        }

        void clearSelection(object s, EventArgs e)
        {
            // -1 means the picker has no selected item.
            pProject.SelectedIndex = -1;
        }

        void EntryLimit(object s, EventArgs e)
        {
            var entry = (Entry)s;
            string val = entry.Text;

            // Only the last character is removed per call. For example, typing a 16th character
            // gives length 16 > 15, which is trimmed back to 15 characters.
            if (val.Length > _limit)
            {
                val = val.Remove(val.Length - 1); // Remove Last character 
                entry.Text = val; //Set the Old value
            }
        }

    }
}
