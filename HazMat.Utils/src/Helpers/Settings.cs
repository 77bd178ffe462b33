/*
 * Stores app-wide and per-user preferences through the cross-platform settings plugin, reading
 * each value with a fallback default and writing it back on set. Per-user values (login attempts,
 * sync flag, last sync time) have their storage key prefixed with the signed-in user's name by
 * getUserKey, so Globals.user must be set before they are read or written. The remembered user and
 * user settings are kept in shared keys as JSON, and the remembered customer as plain text. Every
 * stored setting is static; only the connection flag lives on the lazily created Current instance
 * and raises PropertyChanged.
 */
using Newtonsoft.Json;
using PCLCrypto;
using HazMat.DataObjects;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using Plugin.Settings.Abstractions;
using HazMat.DataObjects.HelperObjects;

namespace HazMat.Utils.Helpers
{
    public class Settings : INotifyPropertyChanged
    {
        /// <summary>
        /// Backing field for Current; stays null until Current is first read.
        /// </summary>
        private static Settings settings;

        #region Setting Constants

        const string DatabaseidKey = "azure_database";
        static readonly int DatabaseidDefault = 0;

        const string encryptKey = "encryptKey";

        const string FirstRunKey = "first_run";
        static readonly bool FirstRunDefault = true;

        const string AutoSignInKey = "auto_signin";
        static readonly bool AutoSignInDefault = false;

        const string LoginAttemptsKey = "login_attempts";
        const int LoginAttemptsDefault = 0;

        const string HasSyncedDataKey = "has_synced";
        const bool HasSyncedDataDefault = false;

        const string LastSyncKey = "last_sync";
        static readonly string LastSyncDefault = "2000-01-01";

        const string PastUserKey = "previous_user";
        const string PastUserSSOKey = "previous_user_ssoid";
        const string PastUserSettingsKey = "previous_usersettings";

        const string PastUCustomerKey = "previous_customer";

        const string InitURLKey = "init_url";
        const string InitURLDefault = "https://init.example";

        #endregion

        /// <summary>
        /// Each access asks the plugin for its current store, so every property reads and writes
        /// the platform settings directly, with no cache in this class.
        /// </summary>
        private static Plugin.Settings.Abstractions.ISettings AppSettings =>
          Plugin.Settings.CrossSettings.Current;

        /// <summary>
        /// Creates the instance on first read and returns that same instance afterwards, so
        /// PropertyChanged subscribers and IsConnected share one object.
        /// </summary>
        public static Settings Current
        {
            get
            {
                return settings ?? (settings = new Settings());
            }
        }

        

        //azure in memory database identification number
        public static int Databaseid {
            get { return AppSettings.GetValueOrDefault(DatabaseidKey, DatabaseidDefault); }
            set { AppSettings.AddOrUpdateValue(DatabaseidKey, value); }
        }

        public static string EncryptKey
        {
            // When nothing is stored, falls back to the device id from the device-info plugin, or
            // an empty string if that id is null; the fallback is computed on every read and is
            // not saved.
            get { return AppSettings.GetValueOrDefault(encryptKey, GetDefaultEncrtyptKey()); }
            set { AppSettings.AddOrUpdateValue(encryptKey, value); }
        }

        private static string GetDefaultEncrtyptKey()
        {
          return Plugin.DeviceInfo.CrossDeviceInfo.Current.Id ?? "";
        }

        /// <summary>
        /// Returns the current id and persists the next one, so successive calls hand out
        /// increasing numbers: with nothing stored, the first call returns 0 and saves 1, and the
        /// next returns 1 and saves 2.
        /// </summary>
        public static int UpdateDatabaseid()
        {
            int database = Databaseid;
            Databaseid++;
            return database;
        }

        //first ever load
        public static bool FirstRun {
            get { return AppSettings.GetValueOrDefault(FirstRunKey, FirstRunDefault); }
            set { AppSettings.AddOrUpdateValue(FirstRunKey, value); }
        }
        //is user is still logged in
        public static bool AutoSignIn {
            get { return AppSettings.GetValueOrDefault(AutoSignInKey, AutoSignInDefault); }
            set { AppSettings.AddOrUpdateValue(AutoSignInKey, value); }
        }

        //tracks login attempts per user
        public static int LoginAttempts {
            get { return AppSettings.GetValueOrDefault(getUserKey(LoginAttemptsKey), LoginAttemptsDefault); }
            set { AppSettings.AddOrUpdateValue(getUserKey(LoginAttemptsKey), value); }
        }

        //if user has synced their data
        public static bool HasSyncedData {
            get { return AppSettings.GetValueOrDefault(getUserKey(HasSyncedDataKey), HasSyncedDataDefault); }
            set { AppSettings.AddOrUpdateValue(getUserKey(HasSyncedDataKey), value); }
        }

        public static DateTime LastSync {
            // The default "2000-01-01" parses to midnight of that day, so a user who has never
            // synced gets a date earlier than any real sync.
            get { return DateTime.Parse( AppSettings.GetValueOrDefault(getUserKey(LastSyncKey), LastSyncDefault)); }
            set {
                // Saved as text with seconds precision, so fractions of a second are lost and a
                // later read returns the time truncated to the second.
                string dateStr = value.ToString("yyyy-MM-dd HH:mm:ss");
                AppSettings.AddOrUpdateValue(getUserKey(LastSyncKey), dateStr); }
        }


        /// <summary>
        /// used to store PastUser and ID in centralized location outside main database
        /// for old user login, if user exists, skip verification
        /// </summary>
        public static HZT_Users PastUser {
            get {
                string user = AppSettings.GetValueOrDefault(PastUserKey, "");

                // An empty stored string means no remembered user, so the getter returns null
                // rather than deserializing.
                if (user == "")
                {
                    return null;
                }
                else
                {
                    HZT_Users item = JsonConvert.DeserializeObject<HZT_Users>(user);
                    return item;
                }
            }
            set {
                string user = JsonConvert.SerializeObject(value);
                AppSettings.AddOrUpdateValue(PastUserKey, user); }
        }


        /// <summary>
        /// stored in the main settings rather than per user,
        /// created on first read if missing
        /// </summary>
        public static string PastUserSSO
        {
            get
            {
                string SSO = AppSettings.GetValueOrDefault(PastUserSSOKey, "");
                // A missing id is created on first read and saved through the setter, so later
                // reads return the same 32-hex-digit value from the "N" GUID format.
                if (SSO == "")
                {
                    SSO = Guid.NewGuid().ToString("N");
                    PastUserSSO = SSO;
                }

                return SSO;
            }
            set { AppSettings.AddOrUpdateValue(PastUserSSOKey, value); }
        }


        //used to store user settings in main settings
        public static UserSettings PastUserSettings {
            get
            {
                string statsStr = AppSettings.GetValueOrDefault(PastUserSettingsKey, "");
                // Same convention as PastUser: an empty stored string yields null instead of a
                // deserialized object.
                if (statsStr == "")
                {
                    return null;
                }
                else {
                    UserSettings result = JsonConvert.DeserializeObject<UserSettings>(statsStr);
                    return result;
                }
            }
            set {
                string statsStr = JsonConvert.SerializeObject(value);
                AppSettings.AddOrUpdateValue(PastUserSettingsKey, statsStr); }
        }

        public static string PastCustomer {
            get {
                string cust = AppSettings.GetValueOrDefault(PastUCustomerKey, "");
                // An empty stored string is turned into null, so callers see null for both never
                // set and set to empty.
                if (cust == "")
                {
                    return null;
                }
                else
                {
                    return cust;
                }
            }
            set {
                AppSettings.AddOrUpdateValue(PastUCustomerKey, value); }
        }


        //address of the init service that signs users in
        public static string InitURL {
            get { return AppSettings.GetValueOrDefault(InitURLKey, InitURLDefault); }
            set { AppSettings.AddOrUpdateValue(InitURLKey, value); }
        }


        bool isConnected;
        public bool IsConnected
        {
            get { return isConnected; }
            set
            {
                // Skipping equal values means PropertyChanged fires only on a real change of
                // state.
                if (isConnected == value)
                    return;
                isConnected = value;
                OnPropertyChanged();
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;
        void OnPropertyChanged([CallerMemberName] string name = "")
        {
            // The caller's member name is supplied by CallerMemberName, so calls from IsConnected
            // report "IsConnected".
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }

        /// <summary>
        /// links the key to the user to localize it and make it unique to userid's
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        private static string getUserKey(string key) {
            // Trimming and uppercasing make the prefix independent of case and surrounding spaces:
            // a user name " jd01 " and the key "login_attempts" give "JD01_login_attempts", the
            // same key as for "JD01".
            return Globals.user.HZ_User.ToUpper().Trim() + "_" + key;
        }
    }
}
