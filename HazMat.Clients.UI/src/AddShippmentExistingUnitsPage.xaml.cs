/*
 * Shows a shipment's storage units in groups and lets the user collapse or expand each group, or
 * all groups at once. A group is collapsed by moving its items into the group with the same key in
 * StorageUnitsOnShipmentGroupedCopy and then clearing the shown group. It is expanded by copying
 * those stashed items back. The view model comes from the second constructor, which also resolves
 * a shipping id that the shipment already carries.
 */
using System;
using System.Linq;
using Xamarin.Forms;
using MvvmHelpers;
using System.Windows.Input;
using HazMat.Clients.Portable;
using HazMat.DataObjects;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class AddShippmentExistingUnitsPage : ContentPage
    {
        AddShipmentViewModel vm;
        /// <summary>
        /// Falls back to casting BindingContext when vm is unset, and yields null if the context is
        /// another type.
        /// </summary>
        AddShipmentViewModel ViewModel => vm ?? (vm = BindingContext as AddShipmentViewModel);
        public ICommand SelectedChange { get; set; }
        public ICommand GroupChange { get; set; }
        /// <summary>
        /// Static, so the collapse-all state is shared by every instance of this page; false means
        /// expanded, so the first tap collapses.
        /// </summary>
        static bool CollapsedState = false;
        static bool ToAddCollapsedState = false;
        Storage_Xref_Waste lastChanged;
        static int unitsChanging = 0;

        public AddShippmentExistingUnitsPage()
		{
			InitializeComponent ();
            
            Icon = (FileImageSource)Device.OnPlatform("list.png", "", "");
            // OnPlatform takes iOS, Android and Windows Phone values, so 200 is reserved on the
            // first two and 0 on the last.
            mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform(200, 200, 0);
		}

        /// <summary>
        /// The chained this() runs InitializeComponent first, so mainLayout and other named
        /// elements exist before binding.
        /// </summary>
        public AddShippmentExistingUnitsPage(ref AddShipmentViewModel vm):this()
        {
            this.vm = vm;
            BindingContext = vm;
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
            // Being async void, this is not awaited: the constructor returns before the shipping
            // id lookup finishes.
            ValidateTheParameters();
        }

        async void ValidateTheParameters()
        {
            if(vm.shipmentObject.gsSHIPPINGID!=null)
            {
                //The sipping id has been received as a parameter
               await vm.setShippingIDByString(vm.shipmentObject.gsSHIPPINGID);
            }
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
        }


        void UpdatePage()
        {
        }

        public void OnResume()
        {
            UpdatePage();
        }

        void allGroupVisibilityChange(object s, EventArgs e)
        {
            Button clicked = (Button)s;
            vm.IsBusy = true;

            if (CollapsedState)
            {
                clicked.Text = Localize.GetString("Collapse_All", "");
                foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnitsOnShipmentGrouped)
                {
                    group.StateIcon= "expandedicon.png";
                    // Only empty groups are refilled, so a group already expanded on its own does
                    // not get its items twice.
                    if (group.Count() == 0)
                    {
                        foreach (var x in vm.StorageUnitsOnShipmentGroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault())
                        {
                            group.Add(x);
                        }
                    }
                }
            }
            else if (!CollapsedState)
            {
                clicked.Text = Localize.GetString("Expand_All", "");
                foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.StorageUnitsOnShipmentGrouped)
                {
                    group.StateIcon = "collapsedicon.png";
                    if (group.Count() != 0)
                    {
                        GroupedStorageUnitCollection<string, Storage_Xref_Waste> list = vm.StorageUnitsOnShipmentGroupedCopy.Where(g => g.Key == group.Key).FirstOrDefault();
                        // Clearing first makes the stash hold exactly the items just shown, not
                        // leftovers from an earlier collapse.
                        list.Clear();
                        list.AddRange(group);
                        group.Clear();
                    }
                }
            }
            CollapsedState = !CollapsedState;
            vm.IsBusy = false;

        }

        void groupVisibilityChange(object s, EventArgs e)
        {
            vm.IsBusy = true;

            // The sender is the group header; the Label at grid child 1 holds the group key used
            // to match both collections.
            var grid = (Grid)((StackLayout)s).Children[0];
            var groupLabel = (Label)grid.Children[1];
            var groupCollapsedList = vm.StorageUnitsOnShipmentGrouped.Where(g => g.Key == groupLabel.Text).ToList();

            // A non-empty shown group is expanded, so the tap collapses it; an empty one is
            // expanded from the stash.
            if (groupCollapsedList[0].Count != 0)
            {
                groupCollapsedList[0].StateIcon = "collapsedicon.png";
                var expandedList = vm.StorageUnitsOnShipmentGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList();
                expandedList[0].Clear();
                expandedList[0].AddRange(groupCollapsedList[0]);
                groupCollapsedList[0].Clear();

            }
            else if (groupCollapsedList[0].Count() == 0)
            {
                groupCollapsedList[0].StateIcon = "expandedicon.png";
                foreach (var x in vm.StorageUnitsOnShipmentGroupedCopy.Where(g => g.Key == groupLabel.Text).ToList()[0])
                {
                    groupCollapsedList[0].Add(x);
                }
            }
            vm.IsBusy = false;
        }
    }
}
