/*
 * Declares checks of Wi-Fi state and setup by SSID and password.
 */
namespace HazMat.Clients.Portable
{
    public interface IWiFiConfig
    {
        bool IsWiFiOn();
        bool IsConfigured(string ssid);
        bool ConfigureWiFi(string ssid, string password);
    }
}
