/*
 * Lets the user choose a site and zone, with the zone list narrowed by department and zone type
 * filters, and stores the choice on the global user. The parameterized constructor builds the view
 * model and preselects the user's current site and zone. Each picker handler passes its selection
 * to the view model and calls getZones to refresh the zone list. The Done toolbar item runs
 * SetZone, which writes site and zone to Globals.user. When Remember is set it also saves the user
 * in settings and, while online, reports the change to the sync server before closing the page. On
 * Android the keyboard pans the page while it is shown.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using Xamarin.Forms;
using MvvmHelpers;
using HazMat.Clients.Portable;
using System.IO;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using Plugin.Connectivity;
using Plugin.DeviceInfo;
using HazMat.Utils.Helpers;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class SetZonePage : ContentPage
    {
        /// <summary>
        /// Set by the parameterized constructor. The ViewModel property falls back to the
        /// BindingContext and caches it here.
        /// </summary>
        SetZoneViewModel vm;

        SetZoneViewModel ViewModel
        {
            get { return vm ?? (vm = BindingContext as SetZoneViewModel); }
        }

        /// <summary>
        /// Requires a zone. It always changes the global user first; the server call happens only
        /// when Remember is on and the device is connected.
        /// </summary>
        async void SetZone()
        {
            if (ViewModel.Zone == null)
            {
                await DisplayAlert("", Localize.GetString("Zone_is_Required"), Localize.GetString("Ok"));
                return;
            }

            // Written before any request, so the local change stays even when the upload below
            // fails.
            Globals.user.HZ_Site = vm.Zone.HZ_Site;
            Globals.user.HZ_Zone = vm.Zone.HZ_Zone;

            if (ViewModel.Remember)
            {
                // Saved before the network call, so the stored user holds the new site and zone
                // whatever the server replies.
                Settings.PastUser = Globals.user;

                // When offline, control falls through to the plain success alert and pop at the
                // end of the method.
                if (CrossConnectivity.Current.IsConnected)
                {

                    HttpClient client;
                    try
                    {
                        // iv is passed by ref to Encrypt, and the "iv" header then sends whatever
                        // value Encrypt left in it, base64-encoded.
                        var iv = Globals.user.iv;
                        var customer = Settings.PastCustomer;

                        client = new HttpClient(new ModernHttpClient.NativeMessageHandler());
                        client.BaseAddress = new Uri(Globals.user.HZ_SyncAddress);
                        client.DefaultRequestHeaders.Add("InstallationCode", Globals.user.HZ_InstallationCode);
                        // The Authent header carries "user:password" in encrypted form.
                        client.DefaultRequestHeaders.Add("Authent", Crypto.Encrypt(string.Format("{0}:{1}", Globals.user.HZ_User, Globals.user.HZ_Password), ref iv));
                        client.DefaultRequestHeaders.Add("iv", Convert.ToBase64String(iv));
                        client.DefaultRequestHeaders.Add("Customer", Settings.PastCustomer);
                        client.DefaultRequestHeaders.Add("ZUMO-API-VERSION", "2.0.0");
                        client.DefaultRequestHeaders.Add("DeviceName", CrossDeviceInfo.Current.Model);
                        client.DefaultRequestHeaders.Add("DeviceID", CrossDeviceInfo.Current.Id);
                        client.DefaultRequestHeaders.Add("Version", "2.1.920");
                        client.DefaultRequestHeaders.Add("Platform", CrossDeviceInfo.Current.Platform.ToString());
                        // Site and Zone come from the newly chosen zone, so the server receives
                        // the new location.
                        client.DefaultRequestHeaders.Add("Site", vm.Zone.HZ_Site);
                        client.DefaultRequestHeaders.Add("Zone", vm.Zone.HZ_Zone);
                        // Runs at most one pass: it leaves through break after a success, or
                        // through an exception into the outer catch.
                        while (true)
                        {
                            HttpResponseMessage serverResponse;
                            try
                            {
                                serverResponse = await client.GetAsync("api/changeLocation");
                            }
                            catch
                            {
                                // A failed request leaves serverResponse null, so using it
                                // throws and control passes to the outer catch, which
                                // shows the upload error.
                                serverResponse = null;
                            }
                            // Throws on any non-success status, which ends up in the outer catch
                            // and its upload error alert.
                            serverResponse.EnsureSuccessStatusCode();
                            using (Stream stream = await serverResponse.Content.ReadAsStreamAsync())
                            {
                                var reader = new StreamReader(stream);
                                var responseString = reader.ReadToEnd();
                                // The response body is read but not inspected; any response
                                // with a success status is reported as a successful update.
                                await DisplayAlert("", Localize.GetString("User_Zone_has_been_updated"), Localize.GetString("Ok"));
                                break;
                            }
                        }

                        // The page closes only after the success alert; on failure it stays open
                        // for another try.
                        await Navigation.PopAsync();
                    }
                    catch (Exception e)
                    {
                        var s = e;
                        await DisplayAlert("", Localize.GetString("Unable_to_Uplaod_Changes"), Localize.GetString("Ok"));
                    }
                    finally
                    {
                        client = null;
                    }
                    // Returns here so the plain success alert and pop at the end do not run a
                    // second time after the online path.
                    return;
                }
            }

            await DisplayAlert("", Localize.GetString("User_Zone_has_been_updated"), Localize.GetString("Ok"));
            await Navigation.PopAsync();
        }

        public SetZonePage()
        {
            InitializeComponent();
            ToolbarItem tbi = new ToolbarItem()
            {
                Text = Localize.GetString("LABEL_Done"),
                Icon = Device.OnPlatform<FileImageSource>("","", "location.png"),
                Command = new Command(() =>
                {
                    SetZone();
                })
            };
            ToolbarItems.Add(tbi);

            // On iOS the site is handled when the picker loses focus, and on other platforms on
            // each index change.
            if (Device.RuntimePlatform == Device.iOS)
            {
                pSite.Unfocused += selectedSiteChange;
            }
            else
            {
                pSite.SelectedIndexChanged += selectedSiteChange;
            }
        }

        public SetZonePage(string displayName, List<HZP_MobileMenusAppletDetails> appParams) : this()
        {
            this.Title = displayName;
            this.BindingContext = this.vm = new SetZoneViewModel(this.Navigation, appParams);
            // Async void and not awaited, so preselection finishes after the constructor has
            // returned.
            ValidateTheParameters();
        }

        async void ValidateTheParameters()
        {
            // The site found from the user's stored value is put into the picker, and the zone
            // found from the stored value is assigned to vm.Zone.
            pSite.SelectedItem = await vm.setSiteByString(Globals.user.HZ_Site);

            await vm.setZoneByString(Globals.user.HZ_Zone);

            vm.Zone = await vm.setZoneByString(Globals.user.HZ_Zone);
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();
            if (Device.RuntimePlatform == Device.Android)
            {
                Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.UseWindowSoftInputModeAdjust(
                        Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>(),
                        Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Resize);
            }
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            if (Device.RuntimePlatform == Device.Android)
            {
                Xamarin.Forms.PlatformConfiguration.AndroidSpecific.Application.UseWindowSoftInputModeAdjust(
                        Xamarin.Forms.Application.Current.On<Xamarin.Forms.PlatformConfiguration.Android>(),
                        Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Pan);
            }
        }

        /// <summary>
        /// An index of -1 means nothing is selected and is ignored. Otherwise the zone selection is
        /// cleared before the zone list is reloaded for the new site.
        /// </summary>
        public async void selectedSiteChange(object sender, EventArgs e)
        {
            var site = (BindablePicker)sender;
            if (site.SelectedIndex == -1)
            {
                return;
            }
            HZP_Site selectedSite = (HZP_Site)site.SelectedItem;

            vm.Site = selectedSite;

            selectedZoneChange(null, null);

            await vm.getZones();
        }

        /// <summary>
        /// Clearing the department filter forgets the previous department and reloads the zones
        /// unfiltered by department.
        /// </summary>
        public async void clearDepartmentSelection(object sender, EventArgs e)
        {
            vm.PreviousDepart = null;
            await vm.getZones();
        }


        public async void selectedDepartmentChange(object sender, EventArgs e)
        {
            var depart = (BindablePicker)sender;
            HZP_Department selectedDepartment = (HZP_Department)depart.SelectedItem;

            // A null selection, or the same department picked again, does not trigger a reload.
            if (selectedDepartment == null || selectedDepartment == vm.PreviousDepart)
            {
                return;
            }

            vm.PreviousDepart = selectedDepartment;

            await vm.getZones();
        }


        public async void clearZoneTypeSelection(object sender, EventArgs e)
        {
            vm.PreviousZoneType = null;
            await vm.getZones();
        }

        public async void selectedZoneTypeChange(object sender, EventArgs e)
        {
            var ztype = (BindablePicker)sender;
            HZP_Zone_Types selectedType = (HZP_Zone_Types)ztype.SelectedItem;

            // A null selection, or one equal to the stored previous zone type, does not trigger a
            // reload.
            if (selectedType == null || selectedType == vm.PreviousZoneType)
            {
                return;
            }

            await vm.getZones();
        }

        /// <summary>
        /// A null scan or selection clears the zone picker; otherwise the selected item is cast to
        /// a zone and shown.
        /// </summary>
        void selectedZoneChange(object sender, QRCodeData qrCode)
        {
            if (qrCode == null || qrCode.SelectedItem == null)
            {
                pZone.SelectedItem = null;
                return;
            }

            pZone.SelectedItem = (HZP_Zone)qrCode.SelectedItem;
        }
    }
}
