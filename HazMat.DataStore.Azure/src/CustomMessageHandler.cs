using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using HazMat.Utils.Helpers;
using Plugin.DeviceInfo;

namespace HazMat.DataStore.Azure
{
    /// <summary>
    /// Sits in front of every request to the sync address and adds the headers that the sign-in
    /// page sends there: the installation, the signed-in user (encrypted with a fresh IV) and the
    /// device.
    /// </summary>
    public class CustomMessageHandler : DelegatingHandler
    {
        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            byte[] iv = null;
            request.Headers.Add("InstallationCode", Globals.user.HZ_InstallationCode);
            request.Headers.Add("Authent", Crypto.Encrypt(Globals.user.HZ_User + ":" + Globals.user.HZ_Password, ref iv));
            request.Headers.Add("iv", Convert.ToBase64String(iv));
            request.Headers.Add("Customer", Settings.PastCustomer);
            request.Headers.Add("DeviceName", CrossDeviceInfo.Current.Model);
            request.Headers.Add("DeviceID", CrossDeviceInfo.Current.Id);
            request.Headers.Add("Version", Globals.version);
            request.Headers.Add("Platform", CrossDeviceInfo.Current.Platform.ToString());
            return base.SendAsync(request, cancellationToken);
        }
    }
}
