// This machine's platform services for the app (the SQLite file, network, culture, closing,
// Wi-Fi) and the plain stand-ins for the phone's devices: the label printer (a file per printer),
// the weighing scale and the hardware scanner (the user types what they read).
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.NetworkInformation;
using System.Threading.Tasks;

using SQLite;
using Xamarin.Forms;
using ZXing;

using HazMat.Clients.Portable;
using HazMat.DataObjects;
using HazMat.DataObjects.HelperObjects;
using HazMat.Utils.Helpers;
using HazMat.Utils.Interfaces;
using Microsoft.WindowsAzure.MobileServices.SQLiteStore;

namespace HazMat.Host
{
	/// <summary>The SQLite file that the sync store writes for the signed-in installation.</summary>
	class MachineSQLite : HazMatDLL.ISQLite
	{
		public SQLiteConnection GetConnection(bool Read = true)
		{
			return new SQLiteConnection(MobileServiceSQLiteStore.ResolvePath("syncstore" + Globals.user.HZ_InstallationCode + ".db"));
		}
	}

	/// <summary>This machine's network: connected when an interface is up, by cable or Wi-Fi.</summary>
	class MachineConnection : IConnection
	{
		public bool IsConnected()
		{
			return NetworkInterface.GetIsNetworkAvailable();
		}

		public ConnectionTypes ActiveConnectionType()
		{
			var up = NetworkInterface.GetAllNetworkInterfaces().Where(n => n.OperationalStatus == OperationalStatus.Up && n.NetworkInterfaceType != NetworkInterfaceType.Loopback).ToList();
			if (up.Any(n => n.NetworkInterfaceType == NetworkInterfaceType.Wireless80211))
				return ConnectionTypes.Wifi;
			if (up.Count > 0)
				return ConnectionTypes.Ethernet;
			return IsConnected() ? ConnectionTypes.Other : ConnectionTypes.None;
		}
	}

	/// <summary>The process's culture.</summary>
	class MachineLocalize : ILocalize
	{
		public CultureInfo GetCurrentCultureInfo()
		{
			return CultureInfo.CurrentUICulture;
		}

		public void SetLocale(CultureInfo ci)
		{
			CultureInfo.CurrentCulture = ci;
			CultureInfo.CurrentUICulture = ci;
		}
	}

	/// <summary>Closing the app ends the process.</summary>
	class MachineCloseApplication : ICloseApplication
	{
		public void closeApplication()
		{
			Environment.Exit(0);
		}
	}

	/// <summary>This machine's Wi-Fi: on when a wireless interface is up; networks are not configured from here.</summary>
	class MachineWiFiConfig : IWiFiConfig
	{
		public bool IsWiFiOn()
		{
			return NetworkInterface.GetAllNetworkInterfaces().Any(n => n.NetworkInterfaceType == NetworkInterfaceType.Wireless80211 && n.OperationalStatus == OperationalStatus.Up);
		}

		public bool IsConfigured(string ssid)
		{
			return false;
		}

		public bool ConfigureWiFi(string ssid, string password)
		{
			return false;
		}
	}

	/// <summary>
	/// Plain stand-in for the label printers: each label's text is added to a file named after
	/// the printer's address, in $HAZMAT_PRINTS, else printers/ beside the local data.
	/// </summary>
	public class FilePrinter : HazMatDLL.IPrint
	{
		public static string Folder => Environment.GetEnvironmentVariable("HAZMAT_PRINTS") ?? MobileServiceSQLiteStore.ResolvePath("printers");

		public static string FileFor(string printerMac)
		{
			string name = string.Concat((printerMac ?? "").Select(c => char.IsLetterOrDigit(c) ? c : '_'));
			return Path.Combine(Folder, (name.Length > 0 ? name : "printer") + ".txt");
		}

		public Task<Msg_Action> Print(string printerMac, string label, int numLabels)
		{
			Directory.CreateDirectory(Folder);
			for (int i = 0; i < numLabels; i++)
				File.AppendAllText(FileFor(printerMac), label + Environment.NewLine);
			return Task.FromResult(new Msg_Action { Type = (int)Msg_Action_Types.OK, Message = "" });
		}
	}

	/// <summary>Plain stand-in for the weighing scale: the user types the weight that it reads.</summary>
	class TypedScale : IWeigh
	{
		public async Task<Msg_Action> Weigh(HZP_Scales scales)
		{
			string weight = await Globals.App.MainPage.DisplayPromptAsync(scales?.HZ_Scales ?? "", "Weight read (" + scales?.HZ_UOM + ")", keyboard: Keyboard.Numeric);
			if (decimal.TryParse(weight, NumberStyles.Number, CultureInfo.InvariantCulture, out decimal value))
				return new Msg_Action { Type = (int)Msg_Action_Types.OK, UnitIDs = value.ToString(CultureInfo.InvariantCulture) };
			return new Msg_Action { Type = (int)Msg_Action_Types.Error, Message = "No weight was read from the scale." };
		}
	}

	/// <summary>Plain stand-in for the hardware scanner: the user types the code that it reads.</summary>
	class TypedScanner : IScanner
	{
		public async Task<Result> BarcodeScan()
		{
			string code = await Globals.App.MainPage.DisplayPromptAsync("Scan", "Code read");
			return string.IsNullOrEmpty(code) ? null : new Result(code, null, null, BarcodeFormat.QR_CODE);
		}
	}
}
