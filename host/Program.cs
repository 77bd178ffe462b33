using System;

using Xamarin.Forms;

using HazMat.Clients.Portable;
using HazMat.Clients.UI;
using HazMat.Utils.Helpers;
using HazMat.Utils.Interfaces;
using Stubs.Platform;

namespace HazMat.Host
{
	/// <summary>
	/// Does what a phone project does: sets Xamarin.Forms up on the platform stand-in, registers
	/// this machine's platform services and the device stand-ins, then runs App on the text screen.
	/// </summary>
	public static class Program
	{
		public static void Main(string[] args)
		{
			ConsolePlatform.Init();
			Register();
			TextScreen.Run(new App(), Console.In, Console.Out);
		}

		public static void Register()
		{
			DependencyService.Register<HazMatDLL.ISQLite, MachineSQLite>();
			DependencyService.Register<IConnection, MachineConnection>();
			DependencyService.Register<ILocalize, MachineLocalize>();
			DependencyService.Register<ICloseApplication, MachineCloseApplication>();
			DependencyService.Register<IWiFiConfig, MachineWiFiConfig>();
			DependencyService.Register<HazMatDLL.IPrint, FilePrinter>();
			DependencyService.Register<IWeigh, TypedScale>();
			DependencyService.Register<IScanner, TypedScanner>();
		}
	}
}
