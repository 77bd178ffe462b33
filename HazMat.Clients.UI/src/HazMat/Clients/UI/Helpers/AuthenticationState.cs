/*
 * Holds one process-wide OAuth2Authenticator in a static field that any code can set or read.
 */
using Xamarin.Auth;
using HazMat.Utils.Helpers;
using HazMat.Utils;
using Newtonsoft.Json;
using System.Net.Http;
using Newtonsoft.Json.Linq;
using ModernHttpClient;
using System.IO.Compression;

namespace HazMat.Clients.UI.Helpers
{
    public class AuthenticationState
    {
        static public OAuth2Authenticator Authenticator;
    }
}
