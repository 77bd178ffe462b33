// Stand-in for the Plugin.DeviceInfo package (not served by any registry): this machine's id,
// model and platform.
using System;
using System.Runtime.InteropServices;
using Plugin.DeviceInfo.Abstractions;

namespace Plugin.DeviceInfo
{
    /// <summary>
    /// Describes this computer, not a phone: Id is the first machine-id file's trimmed text, else
    /// the host name; Model is the host name plus the OS description.
    /// </summary>
    public static class CrossDeviceInfo
    {
        public static IDeviceInfo Current { get; } = new MachineDeviceInfo();
    }

    class MachineDeviceInfo : IDeviceInfo
    {
        /// <summary>The machine id that the OS keeps, else the host name.</summary>
        public string Id
        {
            get
            {
                foreach (var file in new[] { "/etc/machine-id", "/var/lib/dbus/machine-id" })
                {
                    if (System.IO.File.Exists(file))
                        return System.IO.File.ReadAllText(file).Trim();
                }
                return Environment.MachineName;
            }
        }

        public string Model => Environment.MachineName + " (" + RuntimeInformation.OSDescription + ")";

        public Platform Platform => OperatingSystem.IsWindows() ? Platform.Windows
            : OperatingSystem.IsMacOS() ? Platform.macOS
            : OperatingSystem.IsLinux() ? Platform.Linux
            : Platform.Unknown;
    }
}

namespace Plugin.DeviceInfo.Abstractions
{
    public interface IDeviceInfo
    {
        string Id { get; }
        string Model { get; }
        Platform Platform { get; }
    }

    public enum Platform
    {
        Android,
        iOS,
        WindowsPhone,
        Windows,
        macOS,
        Linux,
        Unknown
    }
}
