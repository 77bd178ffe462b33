/*
 * Shows the units counted for the current zone in groups, and each group can be collapsed or
 * expanded on its own or all at once. Collapsing a group empties it in UnitsCountedForZoneGrouped
 * and parks its items in the group with the same key in UnitsCountedForZoneGroupedCopy. Expanding
 * a group copies those items back. Both handlers set IsBusy on the shared view model while they
 * work.
 */
using HazMat.Clients.Portable;
using HazMat.DataObjects;
using MvvmHelpers;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Xamarin.Forms;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class CycleCountContentPage : ContentPage
    {
        private CycleCountViewModel vm;
        private CycleCountViewModel ViewModel => vm ?? (vm = BindingContext as CycleCountViewModel);
        /// <summary>
        /// Static, so the expand/collapse-all state is shared by every instance of this page and
        /// survives when a new one is created.
        /// </summary>
        private static bool CollapsedState = false;
        public CycleCountContentPage()
        {
            InitializeComponent();

            Icon = (FileImageSource)Device.OnPlatform(iOS: "list.png", Android: "", WinPhone: "");
            Padding = new Thickness(Device.OnPlatform(10, 10, 0), 20, Device.OnPlatform(10, 10, 0), 5);
            mainLayout.HeightRequest = App.ScreenHeight - Device.OnPlatform(200, 200, 0);
        }

        public CycleCountContentPage(ref CycleCountViewModel vm) : this()
        {
            this.vm = vm;
            BindingContext = vm;
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
        }
        public void OnResume()
        {
            
        }

        void allGroupVisibilityChange(object s,EventArgs e)
        {
            vm.IsBusy = true;
            // True means the groups were last collapsed, so this pass expands them and relabels
            // the button for the next collapse.
            if (CollapsedState)
            {
                exColBtn.Text = Localize.GetString("Collapse_All");
                foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.UnitsCountedForZoneGrouped)
                {
                    group.StateIcon = "expandedicon.png";
                    // Only empty groups are refilled from the copy, so a group that is already
                    // expanded is not duplicated.
                    if ((group.Where(x => true)).Count() == 0)
                    {
                        foreach (Storage_Xref_Waste res in (vm.UnitsCountedForZoneGroupedCopy.Where(g => g.Key == group.Key)).FirstOrDefault())
                            group.Add(res);
                    }
                }
            }
            else if (!CollapsedState)
            {
                exColBtn.Text = Localize.GetString("Expand_All");
                foreach (GroupedStorageUnitCollection<string, Storage_Xref_Waste> group in vm.UnitsCountedForZoneGrouped)
                {
                    group.StateIcon = "collapsedicon.png";
                    if ((group.Where(x => true)).Count() != 0)
                    {
                        var results = (vm.UnitsCountedForZoneGroupedCopy.Where(g => g.Key == group.Key)).FirstOrDefault();
                        // The copy is replaced rather than appended to, so it holds exactly the
                        // items just hidden.
                        results.Clear();
                        results.AddRange(group);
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
            // Expects the tapped header to be a StackLayout whose first child is a Grid, with the
            // group key in that Grid's second child, a Label.
            Grid g = (Grid)((StackLayout)s).Children[0];
            Label groupLabel = (Label)g.Children[1];
            // The first group whose key equals the label text is the one toggled.
            var results = vm.UnitsCountedForZoneGrouped.Where(g1 => g1.Key == groupLabel.Text).ToList();

            //Collapse
            if (results[0].Count > 0)
            {
                // A non-empty group counts as expanded: its items move to the copy and the group
                // is emptied.
                results[0].StateIcon = "collapsedicon.png";
                var results1 = vm.UnitsCountedForZoneGroupedCopy.Where(g2 => g2.Key == groupLabel.Text).ToList();
                results1[0].Clear();
                results1[0].AddRange(results[0]);
                results[0].Clear();
            }
            //Expand
            else if (results[0].Count() == 0)
            {
                results[0].StateIcon = "expandedicon.png";
                foreach (Storage_Xref_Waste res in vm.UnitsCountedForZoneGroupedCopy.Where(g1 => g1.Key == groupLabel.Text).ToList()[0])
                    results[0].Add(res);
            }
            vm.IsBusy = false;
        }
    }
}
