/*
 * Signs a user in against a server and then brings the local data stores up to date before opening
 * the main menu. When the server cannot be reached, it falls back to local data if data has been
 * synced before and the typed password matches the stored one. ProcessLogin sends a credential
 * check to Globals.InitURL, which returns a user record holding a sync address. It then sends a
 * second check to that address, compares device and server clocks, and runs Sync with retries.
 * Sync walks every store in a fixed order and raises syncPercent after each one. The Syncing flag
 * and cts are shared by the login button handler, so a second tap while syncing asks whether to
 * cancel. Globals and Settings carry the signed-in user and parameter values to later pages and
 * later launches.
 */
using System;
using System.Threading.Tasks;
using System.Linq;

using HazMat.DataStore.Abstractions;
using Plugin.Geolocator;
using ImageCircle.Forms.Plugin.Abstractions;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using HazMat.DataObjects;
using Newtonsoft.Json;
using HazMat.Utils.Helpers;
using System.IO;
using Plugin.Media;
using System.Threading;
using HazMat.Clients.Portable;
using HazMat.Clients.Portable.Helpers;
using System.Net.Http;
using ModernHttpClient;
using Plugin.DeviceInfo;
using Plugin.Connectivity;
using HazMat.Clients.UI.Pages.HazMat;

namespace HazMat.Clients.UI.Pages.HazMat
{
    public partial class HazMatLoginPage : ContentPage
    {
        /// <summary>
        /// Created just before the first server request and set to null on a confirmed cancel or on
        /// successful sign-in. While Syncing is true, a non-null value lets a second tap cancel,
        /// and Sync checks its token between tables.
        /// </summary>
        CancellationTokenSource cts;

        bool isBusy;
        /// <summary>
        /// Image bytes behind imgLogo. The image source lambda opens a new MemoryStream over this
        /// array each time it runs. The bytes come either from the local HZP_InstParams table or
        /// from the sync server's user response.
        /// </summary>
        byte[] CustomerLogo;
        /// <summary>
        /// Backing value for syncPercent. Sync sets it from 0 up to 100 while it runs.
        /// </summary>
        int syncPercentvalue;
        string password;
        bool keepSignedIn;
        string user;
                
        /// <summary>
        /// Static, so every page instance shares one store manager. Sync and ConnectionErrorAsync
        /// resolve it again from DependencyService before using it.
        /// </summary>
        public static IStoreManager StoreManager { get; set; } = DependencyService.Get<IStoreManager>();

        /// <summary>
        /// Static counter, so taps on the logo are counted across instances. The constructor sets
        /// it back to zero.
        /// </summary>
        private static int tapCount = 0;

        /// <summary>
        /// Builds the page, binds it to itself and prefills the last user. It also prepares the
        /// global geolocator that other pages read from Globals.location.
        /// </summary>
        public HazMatLoginPage()
        {
            InitializeComponent();
            Xamarin.Forms.NavigationPage.SetHasNavigationBar(this, false);
            
            // Pressing Return in the email field moves focus to the password field, so a user can
            // sign in without touching the screen between the two entries.
            EntryEmail.Completed += (s, e) =>
            {
                EntryPassword.Focus();
            };

            // XAML bindings on this page resolve against the properties declared below, such as
            // IsBusy, SyncPercent, User and Password.
            BindingContext = this;
            // The same literal is sent as the Version header on both server requests in
            // ProcessLogin.
            lblVersion.Text = "2.1.920";
            tapCount = 0;
            BtnLogin.Text = Localize.GetString("Sign_In");
            // On a later launch, the user name is prefilled from the saved user and the cached
            // customer logo is shown before any network call.
            if (!Settings.FirstRun)
            {
                User = Settings.PastUser.HZ_User;
                DisplayCustomerLogo();
            }

            Globals.location = Plugin.Geolocator.CrossGeolocator.Current;
            // The geolocator's DesiredAccuracy is set to 50. The plugin measures this in metres.
            Globals.location.DesiredAccuracy = 50;
        }

        /// <summary>
        /// Shows the logo stored in the local database and, as a side effect, sets Globals.user to
        /// the saved user. Any exception from the database read or the base64 decode is caught and
        /// ignored, so the image stays as it was.
        /// </summary>
        void DisplayCustomerLogo()
        {
            try { 
                var pastUser = Settings.PastUser;

                if (pastUser != null)
                {
                    Globals.user = pastUser;
                    // The logo is stored as base64 text in the first row of the local parameters
                    // table. ExecuteScalar returns a single value.
                    string sImage = DependencyService.Get<HazMatDLL.ISQLite>().GetConnection().ExecuteScalar<string> ("SELECT HZ_Report_Logo FROM HZP_InstParams");

                    // Convert.FromBase64String throws on null or malformed text, and that
                    // exception lands in the empty catch below.
                    CustomerLogo = Convert.FromBase64String(sImage);
                    if (CustomerLogo != null)
                    {
                        imgLogo.Source = ImageSource.FromStream(() => new MemoryStream(CustomerLogo));
                    }
                }
            } catch (Exception ex)
            {

            }
        }

        /// <summary>
        /// Counts taps on the logo and wraps back to zero on the fifth tap. The handler does
        /// nothing else with the count.
        /// </summary>
        private void OnLogoTapped(object sender, EventArgs e)
        {
            tapCount ++;
            if (tapCount >= 5)
            {
                tapCount = 0;
            }
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();
        }     

        /// <summary>
        /// When auto sign-in is on, the saved user name and decrypted password are loaded and the
        /// login runs at once, without waiting for a tap.
        /// </summary>
        protected override async void OnAppearing()
        {
            base.OnAppearing();            
            if (Settings.AutoSignIn == true)
            {
                KeepSignedIn = true;
                var pastUser = Settings.PastUser;
                User = pastUser.HZ_User;
                var iv = pastUser.iv;
                // The saved password is held encrypted together with its iv. Decrypt takes the iv
                // by reference.
                Password = Crypto.Decrypt(pastUser.HZ_Password, ref iv);
                // The button is set to its cancel colour and text before the login starts, so a
                // tap during the automatic sync is treated as a cancel request.
                BtnLogin.BackgroundColor = Color.FromHex("#261E7E");
                BtnLogin.Text = Localize.GetString("Cancel_Sync");
                // ProcessLogin is async void, so control comes back here at its first await.
                // DisplayCustomerLogo below runs while the login is still in progress.
                loginClicked(null, null);
            }
            DisplayCustomerLogo();
        }

        /// <summary>
        /// The setter raises change events for both IsBusy and IsNotBusy, so controls bound to
        /// either one update together.
        /// </summary>
        public bool IsBusy
        {
            get { return isBusy; }
            set
            {
                isBusy = value;
                OnPropertyChanged("IsBusy");
                OnPropertyChanged("IsNotBusy");
            }
        }

        public bool IsNotBusy
        {
            get { return !isBusy; }
        }

        /// <summary>
        /// Setting this int raises the change event for SyncPercent, the string property, because
        /// that is what the progress text binds to. For example, setting 50 refreshes the label to
        /// the localized "Syncing" text followed by ": 50%".
        /// </summary>
        public int syncPercent
        {
            get { return syncPercentvalue; }
            set
            {
                syncPercentvalue = value;
                OnPropertyChanged("SyncPercent");
            }
        }

        /// <summary>
        /// A read-only display string built on each read from the current syncPercent value.
        /// </summary>
        public string SyncPercent
        {
            get { return Localize.GetString("Syncing") + ": " + syncPercent + "%"; }
        }

        public string Password
        {
            get { return password; }
            set
            {
                password = value;
                OnPropertyChanged("Password");
            }
        }

        public bool KeepSignedIn
        {
            get { return keepSignedIn; }
            set
            {
                keepSignedIn = value;
                OnPropertyChanged("KeepSignedIn");
            }
        }

        public string User
        {
            get { return user; }
            set
            {
                user = value;
                OnPropertyChanged("User");
            }
        }

        /// <summary>
        /// True from the moment a login starts until an exit path resets it. ProcessLogin reads it
        /// to decide whether the button means sign in or cancel.
        /// </summary>
        bool Syncing { get; set; }

        /// <summary>
        /// Handles the sign-in button tap and is also called by OnAppearing with null arguments for
        /// auto sign-in.
        /// </summary>
        void loginClicked(object s, EventArgs e)
        {
            ProcessLogin();
        }

        /// <summary>
        /// Runs the whole sign-in. The order is: validate the input, try an offline sign-in on
        /// cellular, send the first server check, send the second server check, check clock skew,
        /// sync with retries, then save settings and navigate. Each failure path resets the button
        /// and busy state, either here or in ConnectionErrorAsync.
        /// </summary>
        async void ProcessLogin()
        {
            // A tap while a sync is running becomes a cancel request, with confirmation, instead
            // of a second login.
            if (Syncing)
            {
                if (cts != null)
                {
                    var answer = await DisplayAlert("", Localize.GetString("Cancel_Sync") + "?",
                        Localize.GetString("Yes"), Localize.GetString("No"));
                    if (answer)
                    {
                        // Cancelling the token makes the next ThrowIfCancellationRequested inside
                        // Sync throw. That exception reaches the OperationCanceledException
                        // handler further down in the first call of ProcessLogin.
                        cts.Cancel();
                        cts = null;
                    }
                }
            }
            else
            {
                // The media plugin must be initialized before its availability flags are read. The
                // result is stored globally for pages that offer photo capture.
                await CrossMedia.Current.Initialize();
                if (!CrossMedia.Current.IsCameraAvailable || !CrossMedia.Current.IsTakePhotoSupported)
                {
                    Globals.HasCamera = false;
                }
                else
                {
                    Globals.HasCamera = true;
                }

                // The busy and cancel state is set before the input is checked, so the empty-input
                // branch below has to undo it.
                IsBusy = true;
                Syncing = true;
                BtnLogin.Text = Localize.GetString("Cancel_Sync");
                BtnLogin.BackgroundColor = Color.FromHex("#261E7E");

                Globals.user = new HZT_Users();

                // An empty user name or password stops here with an alert, before any network or
                // decryption work.
                if (string.IsNullOrEmpty(User) || User == null || string.IsNullOrEmpty(Password) || Password == null)
                {
                    IsBusy = false;
                    Syncing = false;
                    await DisplayAlert(Localize.GetString("Sign_In_Failed"), Localize.GetString("Username_and_Password_required"), Localize.GetString("Ok"));
                    BtnLogin.Text = Localize.GetString("Sign_In");
                    BtnLogin.BackgroundColor = Color.FromHex("#357ed5");
                    return;
                }
                else
                {
                    // This default record, with the installation code "~NA~" and no password, is
                    // only kept when no user has been saved from an earlier sign-in.
                    Globals.user = new HZT_Users() { HZ_User = this.User, HZ_Password = null, HZ_SyncAddress = null, HZ_InstallationCode = "~NA~", iv = null };
                    var pastUser = Settings.PastUser;
                    if (pastUser != null)
                    {
                        // The saved user replaces the default, so its iv and encrypted password
                        // are used below even when a different name was typed.
                        Globals.user = pastUser;
                    }

                    byte[] iv = Globals.user.iv;
                    string Decrypted = null;
                    if (Globals.user.HZ_Password != null)
                    {
                        // Decrypted is the password saved at the last successful sign-in. It stays
                        // null when none exists. Later branches compare it with the typed Password
                        // to allow offline sign-in.
                        Decrypted = Crypto.Decrypt(Globals.user.HZ_Password, ref iv);
                    }
                    var connection = DependencyService.Get<IConnection>();
                    try
                    {
                        if (connection.IsConnected())
                        {
                            // On a cellular link after a previous sync, the local parameters
                            // decide whether the app may go straight to the menu without
                            // contacting the server.
                            if (connection.ActiveConnectionType() == ConnectionTypes.Cellular)
                            {
                                if (Settings.HasSyncedData)
                                {
                                    // The first parameter row is copied into Globals before the
                                    // decision, so the menu opened below has these values set.
                                    var p = await StoreManager.InstParamsStore.GetItemsAsync();

                                    if (p.Count() > 0)
                                    {
                                        var p1 = p.FirstOrDefault();
                                        Globals.AutoSyncAfterTrans_YN = p1.HZ_AutoSyncAfterTrans_YN;
                                        Globals.AllowSyncOnCellular_YN = p1.HZ_AllowSyncOnCellular_YN;
                                        Globals.IntersiteShipmentsEnabled_YN = p1.HZ_IntersiteShipmentsEnabled_YN;
                                        Globals.MaxMinsWithoutSync = p1.HZ_MaxMinsWithoutSync;
                                        Globals.IDPrefix = p1.HZ_IDPrefix;

                                        var s = await StoreManager.SysParamStore.GetItemsAsync();

                                        if (s.Count() > 0)
                                        {
                                            Globals.PercentageUom = s.FirstOrDefault().HZ_PercentageUOM.Trim();
                                        }

                                        // An offline sign-in happens only when the parameters
                                        // forbid syncing on cellular, data has been synced before,
                                        // and the typed password matches the saved one. In every
                                        // other case the code falls through to the server login.
                                        if (p1.HZ_AllowSyncOnCellular_YN == "N" && Settings.HasSyncedData && Decrypted == this.Password)
                                        {
                                            BtnLogin.IsVisible = true;
                                            IsBusy = false;
                                            Syncing = false;
                                            BtnLogin.Text = Localize.GetString("Sign_In");
                                            BtnLogin.BackgroundColor = Color.FromHex("#357ed5");
                                            // This path opens the menu with the saved user,
                                            // without updating Settings and without contacting the
                                            // server.
                                            Application.Current.MainPage = new NavigationPage(new MenuPage(Globals.user.HZ_InitialMenu));
                                            return;
                                        }
                                    }
                                }
                            }
                        }                           
                    }
                    catch (Exception ex)
                    {
                        // An exception in the cellular check only resets the button. Execution
                        // then continues to the server login below instead of returning.
                        IsBusy = false;
                        Syncing = false;                            
                        BtnLogin.Text = Localize.GetString("Sign_In");
                        BtnLogin.BackgroundColor = Color.FromHex("#357ed5");
                    }

                    // The first request checks the credentials at Globals.InitURL. The user record
                    // it returns supplies the sync address for the second request.
                    if (connection.IsConnected())
                    {
                        using (var client1 = new HttpClient(new NativeMessageHandler()))
                        {
                            // The same iv variable is used for encrypting the password, building
                            // the Authent value and sending the iv header, so the server receives
                            // the iv that matches both values.
                            var EncryptedPass = Crypto.Encrypt(Password, ref iv);
                            client1.BaseAddress = new Uri(Globals.InitURL);

                            client1.DefaultRequestHeaders.Add("Authent", Crypto.Encrypt(User  + ":" + EncryptedPass, ref iv)); //prevent sniffing passwords - encypt both with common IV, discard iv for next use - send with headers
                            // The first request sends an empty Customer header. The second request
                            // sends Settings.PastCustomer instead.
                            client1.DefaultRequestHeaders.Add("Customer", "");
                            client1.DefaultRequestHeaders.Add("iv", Convert.ToBase64String(iv));
                            client1.DefaultRequestHeaders.Add("DeviceName", CrossDeviceInfo.Current.Model);
                            client1.DefaultRequestHeaders.Add("DeviceID", CrossDeviceInfo.Current.Id);
                            // The literal is 7 characters long, so the 20-character cut is not
                            // applied and the whole string is sent.
                            if ("2.1.920".Length > 20) client1.DefaultRequestHeaders.Add("Version", "2.1.920".Substring(0, 20));
                            else client1.DefaultRequestHeaders.Add("Version", "2.1.920");
                            client1.DefaultRequestHeaders.Add("Platform", CrossDeviceInfo.Current.Platform.ToString());

                            try
                            {
                                // The token source is created here, so from now on a second tap
                                // can cancel. Its token is used by the Sync loop below.
                                cts = new CancellationTokenSource();
                                HttpResponseMessage response1 = null;
                                try
                                {
                                    // Any exception from this request, such as no route to the
                                    // host, goes to the offline fallback.
                                    response1 = await client1.GetAsync("api/initHaz");
                                }
                                catch(Exception ex)
                                {
                                    // ConnectionErrorAsync is not awaited. This method returns at
                                    // once, and the fallback's alert or navigation completes
                                    // afterwards.
                                    ConnectionErrorAsync(Decrypted);
                                    return;
                                }
                                using (var jsonData1 = await response1.Content.ReadAsStreamAsync())
                                {
                                    if (response1.StatusCode == System.Net.HttpStatusCode.OK)
                                    {
                                        // The server's user record replaces Globals.user. The
                                        // encrypted password, iv and device id are then put back
                                        // onto it, so the record saved at sign-in end can be
                                        // checked offline later.
                                        Globals.user = JsonConvert.DeserializeObject<HZT_Users>(new StreamReader(jsonData1).ReadToEnd());
                                        Globals.user.HZ_Password = EncryptedPass;
                                        Globals.user.iv = iv;
                                        Globals.user.HZ_DeviceID = CrossDeviceInfo.Current.Id;
                                        // The second client is based on HZ_SyncAddress from the
                                        // first response. A null or invalid address makes the Uri
                                        // constructor throw, and the outer catch then runs the
                                        // offline fallback.
                                        using (var client = new HttpClient(new NativeMessageHandler())
                                        {
                                            BaseAddress = new Uri(Globals.user.HZ_SyncAddress),
                                        })
                                        {
                                            client.DefaultRequestHeaders.Add("InstallationCode", Globals.user.HZ_InstallationCode);
                                            // HZ_Password already holds the encrypted password at
                                            // this point, so Authent carries the user name and the
                                            // encrypted password, encrypted again, just as in the
                                            // first request.
                                            client.DefaultRequestHeaders.Add("Authent", Crypto.Encrypt(Globals.user.HZ_User + ":" + Globals.user.HZ_Password, ref iv)); //prevent sniffing passwords - encypt both with common IV, discard iv for next use - send with headers
                                            client.DefaultRequestHeaders.Add("iv", Convert.ToBase64String(iv));
                                            client.DefaultRequestHeaders.Add("Customer", Settings.PastCustomer);
                                            // This version header is sent on the second request
                                            // only.
                                            client.DefaultRequestHeaders.Add("ZUMO-API-VERSION", "2.0.0");
                                            client.DefaultRequestHeaders.Add("DeviceName", CrossDeviceInfo.Current.Model);
                                            client.DefaultRequestHeaders.Add("DeviceID", CrossDeviceInfo.Current.Id);
                                            if ("2.1.920".Length > 20) client.DefaultRequestHeaders.Add("Version", "2.1.920".Substring(0, 20));
                                            else client.DefaultRequestHeaders.Add("Version", "2.1.920");
                                            client.DefaultRequestHeaders.Add("Platform", CrossDeviceInfo.Current.Platform.ToString());

                                            try
                                            {
                                                HttpResponseMessage response = null;
                                                response = await client.GetAsync("api/initHaz");
                                                using (var jsonData = await response.Content.ReadAsStreamAsync())
                                                {
                                                    if (response.StatusCode == System.Net.HttpStatusCode.OK)
                                                    {
                                                        HZT_Users user;
                                                        // Only the installation code, full name, site, zone,
                                                        // initial menu and logo are taken from this
                                                        // response. Every other field keeps the value from
                                                        // the first response.
                                                        user = JsonConvert.DeserializeObject<HZT_Users>(new StreamReader(jsonData).ReadToEnd());
                                                        Globals.user.HZ_InstallationCode = user.HZ_InstallationCode;
                                                        Globals.user.HZ_FullName = user.HZ_FullName;
                                                        Globals.user.HZ_Site = user.HZ_Site;
                                                        Globals.user.HZ_Zone = user.HZ_Zone;
                                                        Globals.user.HZ_InitialMenu = user.HZ_InitialMenu;
                                                        // When the server sends a logo, it replaces the
                                                        // displayed one right away. It is not written to the
                                                        // local table here.
                                                        if (user.HZ_Logo != null)
                                                        {
                                                            CustomerLogo = user.HZ_Logo;
                                                            imgLogo.Source = ImageSource.FromStream(() => new MemoryStream(CustomerLogo));
                                                        }
                                                        DateTime utc = DateTime.UtcNow;
                                                        // The device's UTC time minus the server's UTC time.
                                                        // For example, device 12:15 against server 12:00
                                                        // gives 15 minutes, which is more than 10, so
                                                        // sign-in stops with an alert that shows both times.
                                                        TimeSpan currentTime = utc.Subtract(user.ServerUTCDateTime);
                                                        if (currentTime.TotalMinutes > 10 || currentTime.TotalMinutes < -10)
                                                        {
                                                            var x = string.Format(Localize.GetString("UTC_Different_Between_Device_And_Server"), Environment.NewLine, utc.ToString("dd-MMM-yy  HH:mm"), user.ServerUTCDateTime.ToString("dd-MMM-yy  HH:mm"));
                                                            await DisplayAlert("", x, Localize.GetString("Ok"));

                                                            IsBusy = false;
                                                            Syncing = false;
                                                            BtnLogin.Text = Localize.GetString("Sign_In");
                                                            BtnLogin.BackgroundColor = Color.FromHex("#357ed5");
                                                            return;
                                                        }
                                                    }
                                                    else
                                                    {
                                                        // Any status other than OK from the sync address is
                                                        // treated like an unreachable server.
                                                        ConnectionErrorAsync(Decrypted);
                                                        return;
                                                    }
                                                }
                                            }
                                            catch(Exception ex)
                                            {
                                                ConnectionErrorAsync(Decrypted);
                                                return;
                                            }
                                        }
                                        // Progress starts at zero for this run, so the label does
                                        // not show the value left from an earlier sync.
                                        syncPercent = 0;
                                        var success = false;
                                        var i = 0;
                                        // Failed syncs are retried. The counter starts at 0 and
                                        // grows after each failure, and the error is raised once a
                                        // failure finds it above 3. So the fifth failure ends the
                                        // loop, after five attempts in all. A cancel throws out of
                                        // the loop instead.
                                        while (!success)
                                        {
                                            if (await Sync(cts.Token))
                                            {
                                                success = true;
                                            }
                                            else
                                            {
                                                if (i > 3)
                                                {
                                                    ConnectionErrorAsync(Decrypted);
                                                    return;
                                                }
                                                i++;
                                            }
                                        }
                                        // These settings are only recorded after a complete sync.
                                        // The offline fallbacks rely on HasSyncedData.
                                        Settings.HasSyncedData = true;
                                        Settings.LastSync = DateTime.Now;
                                    }
                                    else if (response1.StatusCode == System.Net.HttpStatusCode.BadRequest)
                                    {
                                        // On BadRequest, the body is taken as a quoted string. Its
                                        // quotes are stripped and the rest is used as a
                                        // localization key. For example, a body of "Bad_User" with
                                        // quotes looks up the key Bad_User.
                                        string error = new StreamReader (jsonData1).ReadToEnd ();
                                        IsBusy = false;
                                        Syncing = false;
                                        await DisplayAlert(Localize.GetString("Sign_In_Failed"), Localize.GetString(error.Replace("\"", "")), Localize.GetString("Ok"));
                                        BtnLogin.IsVisible = true;
                                        BtnLogin.Text = Localize.GetString("Sign_In");
                                        BtnLogin.BackgroundColor = Color.FromHex("#357ed5");
                                        return;
                                    }
                                    else
                                    {
                                        ConnectionErrorAsync(Decrypted);
                                        return;
                                    }
                                }
                            }
                            catch(OperationCanceledException ex)
                            {
                                // On cancel, a device that has never synced returns to the sign-in
                                // state. If the saved password differs from the typed one, sign-in
                                // is refused. If it has synced before and the passwords match,
                                // neither branch returns, so execution falls through to the normal
                                // sign-in completion and opens the menu with the data already on
                                // the device.
                                if (!Settings.HasSyncedData)
                                {
                                    IsBusy = false;
                                    Syncing = false;
                                    BtnLogin.IsVisible = true;
                                    BtnLogin.Text = Localize.GetString("Sign_In");
                                    BtnLogin.BackgroundColor = Color.FromHex("#357ed5");
                                    return;
                                }
                                else if (Decrypted != Password)
                                {
                                    IsBusy = false;
                                    Syncing = false;
                                    await DisplayAlert(Localize.GetString("Sign_In_Failed"), Localize.GetString("Invalid_User_ID_or_Password"), Localize.GetString("Ok"));
                                    BtnLogin.IsVisible = true;
                                    BtnLogin.Text = Localize.GetString("Sign_In");
                                    return;
                                }
                            }
                            catch(HttpRequestException ex)
                            {
                                // HttpRequestException and every other exception in the login both
                                // go to the same offline fallback.
                                ConnectionErrorAsync(Decrypted);
                                return;
                            }
                            catch (Exception ex)
                            {
                                ConnectionErrorAsync(Decrypted);
                                return;
                            }
                        }
                    }
                    else
                    {
                        // With no connection at all, the offline fallback decides between refusing
                        // sign-in and using local data.
                        ConnectionErrorAsync(Decrypted);
                        return;
                    }
                }

                // Reached after a full sync, or after a cancelled sync that matched the saved
                // password. The token source is cleared so a later tap starts a new login instead
                // of offering a cancel.
                cts = null;
                BtnLogin.IsVisible = true;
                BtnLogin.Text = Localize.GetString("Sign_In");
                BtnLogin.BackgroundColor = Color.FromHex("#357ed5");
                IsBusy = false;
                Syncing = false;
                Settings.FirstRun = false;
                // The user record saved here, including the encrypted password and iv, is what the
                // constructor, OnAppearing and the next login read back through Settings.PastUser.
                Settings.PastUser = Globals.user;
                if (KeepSignedIn)
                {
                    // Auto sign-in is only turned on here. Nothing in this method turns it off
                    // when the option is unchecked.
                    Settings.AutoSignIn = true;
                }
                // The menu page starts at the initial menu taken from the sync server's response,
                // or from the saved user on the cancel path.
                Application.Current.MainPage = new NavigationPage(new MenuPage(Globals.user.HZ_InitialMenu));
            }
        }

        /// <summary>
        /// Pulls each table through its store's SyncAsync in a fixed order and stops with false at
        /// the first store that reports failure. The cancellation token is checked before the first
        /// store and after each one. The finally block reloads the parameter globals from local
        /// data on every exit, whether the sync succeeded, failed or was cancelled.
        /// </summary>
        public async Task<bool> Sync(CancellationToken token)
        {
            try
            {
                try
                {
                    // The store manager is resolved again and its IsInitialized flag is cleared,
                    // forcing InitializeAsync to run on every attempt. A failure there is caught
                    // and ignored, and the store calls below then run anyway.
                    StoreManager = DependencyService.Get<IStoreManager>();
                    StoreManager.IsInitialized = false;
                    await StoreManager.InitializeAsync();
                }
                catch (Exception ex)
                {

                }

                // Checks for cancellation before the first network call, so a cancel made between
                // retry attempts takes effect here.
                token.ThrowIfCancellationRequested();
                var utc = DateTime.UtcNow;
                // The total used for progress. With 66 as the last step number passed to
                // calcPercent, the final step reports 100 percent.
                decimal allTables = 66;
                var use = await StoreManager.Batch_InfoStore.SyncAsync();
                if (!use)
                    return false;
                // After the first store, the progress is 1 divided by 66, times 100, which is
                // about 1.5 and becomes 1 when truncated to int.
                calcPercent(1, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.Business_CardsStore.SyncAsync())
                    return false;
                calcPercent(2, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.Client_NextIDsStore.SyncAsync())
                    return false;
                calcPercent(3, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.HZP_HAZ_Restricted_Locn_HazClass_XRefStore.SyncAsync())
                    return false;
                calcPercent(4, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.LabelFormatDesignStore.SyncAsync())
                    return false;
                calcPercent(5, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.InstParamsStore.SyncAsync())
                    return false;
                calcPercent(6, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.MobileMenusAppletDetailsStore.SyncAsync())
                    return false;
                calcPercent(7, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.MobileMenusAppletHeaderStore.SyncAsync())
                    return false;
                calcPercent(8, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.MobileMenusHeaderStore.SyncAsync())
                    return false;
                calcPercent(9, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.MobileMenusSubMenuDetailsStore.SyncAsync())
                    return false;
                calcPercent(10, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.PrinterStore.SyncAsync())
                    return false;
                calcPercent(11, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.ProjectStore.SyncAsync())
                    return false;
                calcPercent(12, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.ScaleStore.SyncAsync())
                    return false;
                calcPercent(13, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.SiteStore.SyncAsync())
                    return false;
                calcPercent(14, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.Storage_Unit_StatusStore.SyncAsync())
                    return false;
                calcPercent(15, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.StorageUnitTypeStore.SyncAsync())
                    return false;
                calcPercent(16, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.Storage_Unit_Waste_Category_XRefStore.SyncAsync())
                    return false;
                calcPercent(17, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.StorageUnitStore.SyncAsync())
                    return false;
                calcPercent(18, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.SystemHistoryStore.SyncAsync())
                    return false;
                // The step numbers passed to calcPercent are not consecutive here and at a few
                // later points, so the progress value jumps. For example, it goes from 18/66 = 27
                // to 20/66 = 30.
                calcPercent(20, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.TrackingidStore.SyncAsync())
                    return false;
                calcPercent(21, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.UN_Hazard_ClassesStore.SyncAsync())
                    return false;
                calcPercent(23, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.Waste_CategoryStore.SyncAsync())
                    return false;
                calcPercent(24, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.WasteMasterStore.SyncAsync())
                    return false;
                calcPercent(25, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.HZP_XRef_Waste_UNNumbersStore.SyncAsync())
                    return false;
                // Another jump in the step numbers: 25/66 = 37 becomes 29/66 = 43 after this
                // store.
                calcPercent(29, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.XRef_Zone_WasteStore.SyncAsync())
                    return false;
                calcPercent(30, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.ZoneStore.SyncAsync())
                    return false;
                calcPercent(31, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.ZoneTypesStore.SyncAsync())
                    return false;
                calcPercent(32, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.LabSmallContainersStore.SyncAsync())
                    return false;
                calcPercent(33, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.SysParamStore.SyncAsync())
                    return false;
                calcPercent(34, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.UN_ImagesStore.SyncAsync())
                    return false;
                calcPercent(35, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.UOMStore.SyncAsync())
                    return false;
                calcPercent(36, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.UOMTypeStore.SyncAsync())
                    return false;
                calcPercent(37, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.Compatibility_MembersStore.SyncAsync())
                    return false;
                calcPercent(38, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.DepartmentStore.SyncAsync())
                    return false;
                calcPercent(39, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.DangerousGoodsListStore.SyncAsync())
                    return false;
                calcPercent(40, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.ShippingIDsStore.SyncAsync())
                    return false;
                calcPercent(41, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.System_Activity_CodesStore.SyncAsync())
                    return false;
                calcPercent(42, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.System_Activity_TypesStore.SyncAsync())
                    return false;
                calcPercent(43, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.Disposal_Route_HeaderStore.SyncAsync())
                    return false;
                calcPercent(44, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.Inspection_ChecksStore.SyncAsync())
                    return false;
                calcPercent(45, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.Inspection_ResultsStore.SyncAsync())
                    return false;
                calcPercent(46, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.Inspection_Results_HeaderStore.SyncAsync())
                    return false;
                calcPercent(47, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.OnSite_DispositionStore.SyncAsync())
                    return false;
                calcPercent(48, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.StorageUnitHistoryStore.SyncAsync())
                    return false;
                calcPercent(49, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.TrackingIDHistoryStore.SyncAsync())
                    return false;
                calcPercent(50, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.TrackingID_ExtensionStore.SyncAsync())
                    return false;
                calcPercent(51, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.Nuclide_ListStore.SyncAsync())
                    return false;
                calcPercent(52, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.Received_Unit_MasterStore.SyncAsync())
                    return false;
                calcPercent(53, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.Received_UnitsStore.SyncAsync())
                    return false;
                calcPercent(54, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.Received_Unit_ReasonsStore.SyncAsync())
                    return false;
                calcPercent(55, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.CycleCountHeaderStore.SyncAsync())
                    return false;
                 calcPercent(56, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.CycleCountDetailStore.SyncAsync())
                    return false;
                 calcPercent(57, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.StorageUnitPendingStore.SyncAsync())
                    return false;
                calcPercent(58, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.StorageUnitRejectedStore.SyncAsync())
                    return false;
                calcPercent(59, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.XRef_Unit_Types_WeightStore.SyncAsync())
                    return false;
                calcPercent(60, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.USEPAWasteCodesStore.SyncAsync())
                    return false;
                calcPercent(61, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.USEPAWasteArrayStore.SyncAsync())
                    return false;
                calcPercent(62, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.Disposal_Route_DetailStore.SyncAsync())
                    return false;
                calcPercent(63, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.PrintQueueStore.SyncAsync())
                    return false;
                calcPercent(64, allTables, token);
                utc = DateTime.UtcNow;
                if (!await StoreManager.CampaignsStore.SyncAsync())
                    return false;
                calcPercent(65, allTables, token);
                 utc = DateTime.UtcNow;
                if (!await StoreManager.DeletedRowsStore.SyncAsync())
                    return false;
                // The last step passes 66 against the total of 66, so the progress shows 100 just
                // before Sync returns true.
                calcPercent(66, allTables, token);
                utc = DateTime.UtcNow;

            }
            catch (OperationCanceledException OCex)
            {
                // Cancellation is rethrown, so ProcessLogin handles it as a cancel and does not
                // treat it as one of the retried failures.
                throw OCex;
            }
            catch (Exception ex)
            {
                // Any other exception counts as a failed attempt, which the retry loop in
                // ProcessLogin handles.
                return false;
            }
            finally
            {
                // The finally block runs on success, on a false return and on a cancel. Globals
                // therefore always reflect the parameter rows that are in the local store at that
                // moment.
                var p = await StoreManager.InstParamsStore.GetItemsAsync(false);
                
                if (p.Count() > 0)
                {
                    var p1 = p.FirstOrDefault();
                    Globals.AutoSyncAfterTrans_YN = p1.HZ_AutoSyncAfterTrans_YN;
                    Globals.AllowSyncOnCellular_YN = p1.HZ_AllowSyncOnCellular_YN;
                    Globals.IntersiteShipmentsEnabled_YN = p1.HZ_IntersiteShipmentsEnabled_YN;
                    Globals.MaxMinsWithoutSync = p1.HZ_MaxMinsWithoutSync;
                    Globals.IDPrefix = p1.HZ_IDPrefix;
                }
                var s = await StoreManager.SysParamStore.GetItemsAsync(false);

                if (s.Count() > 0)
                {
                    // The percentage unit is trimmed before it is stored, so padded database text
                    // does not carry trailing spaces into Globals.
                    Globals.PercentageUom = s.FirstOrDefault().HZ_PercentageUOM.Trim();
                }

            }
            
            // Only reached when every store synced. Each early return of false has already run the
            // finally block.
            return true;
        }

        /// <summary>
        /// Updates the bound progress value and is the point where Sync sees a cancel. It throws
        /// OperationCanceledException when the token is cancelled, and otherwise always returns
        /// true.
        /// </summary>
        private bool calcPercent(decimal taskNum, decimal totalTables, CancellationToken token)
        {
            token.ThrowIfCancellationRequested();
            // The division is done in decimal before the truncation to int. For example, 33/66
            // gives 0.5, times 100 is 50, and 1/66 gives about 1.52, which becomes 1.
            syncPercent = (int)((taskNum / totalTables) * 100);
            return true;
        }

        class WebError
        {
            public string Message { get; set; }
        }

        /// <summary>
        /// The fallback used when the server cannot be reached or refuses the login. A device that
        /// has never synced is shown a connection error. A mismatch between the saved password and
        /// the typed one is refused. A match opens the menu with the local parameter data. It is
        /// called without await, so it runs after the caller has already returned.
        /// </summary>
        private async void ConnectionErrorAsync(string PastUserPassword)
        {
            IsBusy = false;
            Syncing = false;           
            BtnLogin.Text = Localize.GetString("Sign_In");

            // Without earlier synced data, there is nothing on the device to sign in with, so only
            // the connection error is shown.
            if (!Settings.HasSyncedData)
            {
                await DisplayAlert(Localize.GetString("Error_"), Localize.GetString("Unable_to_connect_to_server"), Localize.GetString("Ok"));
            }
            else if (PastUserPassword != Password)
            {
                // The comparison is against the decrypted saved password. It is null on a first
                // login, so any typed password fails this check.
                await DisplayAlert(Localize.GetString("Sign_In_Failed"), Localize.GetString("Invalid_User_ID_or_Password"), Localize.GetString("Ok"));
            }
            else
            {
                // The store manager is resolved and initialized again before the parameter tables
                // are read, because the static instance may not be initialized yet.
                HazMatLoginPage.StoreManager = DependencyService.Get<IStoreManager>();                
                await HazMatLoginPage.StoreManager.InitializeAsync();              
                var p = await StoreManager.InstParamsStore.GetItemsAsync();

                // The menu only opens when at least one parameter row exists locally. Otherwise
                // the connection error is shown even though the password matched.
                if (p != null && p.Count() > 0)
                {
                    var p1 = p.FirstOrDefault();
                    Globals.AutoSyncAfterTrans_YN = p1.HZ_AutoSyncAfterTrans_YN;
                    Globals.AllowSyncOnCellular_YN = p1.HZ_AllowSyncOnCellular_YN;
                    Globals.IntersiteShipmentsEnabled_YN = p1.HZ_IntersiteShipmentsEnabled_YN;
                    Globals.MaxMinsWithoutSync = p1.HZ_MaxMinsWithoutSync;
                    Globals.IDPrefix = p1.HZ_IDPrefix;

                    var s = await StoreManager.SysParamStore.GetItemsAsync();

                    if (s.Count() > 0)
                    {
                        Globals.PercentageUom = s.FirstOrDefault().HZ_PercentageUOM.Trim();
                    }
                    BtnLogin.IsVisible = true;
                    IsBusy = false;
                    Syncing = false;
                    BtnLogin.Text = Localize.GetString("Sign_In");
                    BtnLogin.BackgroundColor = Color.FromHex("#357ed5");
                    // Opens the menu with Globals.user as it stands at this point, without saving
                    // Settings.PastUser.
                    Application.Current.MainPage = new NavigationPage(new MenuPage(Globals.user.HZ_InitialMenu));
                }
                else
                {
                    await DisplayAlert(Localize.GetString("Error_"), Localize.GetString("Unable_to_connect_to_server"), Localize.GetString("Ok"));
                }
            }

            // These lines run on every path, so the button is always shown again with its normal
            // colour once the fallback finishes.
            BtnLogin.IsVisible = true;
            BtnLogin.BackgroundColor = Color.FromHex("#357ed5");
        }

        /// <summary>
        /// Sends a fixed printer command text, made of a font selection, one line of text and a
        /// feed, to a fixed device address through the platform IPrint service. Any exception is
        /// caught and ignored.
        /// </summary>
        async private void Print(object s, EventArgs e)
        {
            try {
                await DependencyService.Get<HazMatDLL.IPrint>().Print("00:06:66:00:51:8F", " FONT \"Univers\" \nPRTXT \" Howz it goin Robin\" \n PRINTFEED \n", 1);
            }
            catch (Exception ex)
            {

            }
        }
    }
}
