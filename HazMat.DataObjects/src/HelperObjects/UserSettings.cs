/*
 * Holds the user name, an SSO flag, and four text settings: client id, authorize URL, resource and
 * endpoint URI.
 */
namespace HazMat.DataObjects.HelperObjects
{
    public class UserSettings
    {
        public string User { get; set; }
        public bool IsSSO { get; set; }

        public string clientId { get; set; }
        public string authorizeUrl { get; set; }
        public string resource { get; set; }
        public string endpointUri { get; set; }

    }
}
