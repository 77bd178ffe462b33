/*
 * Starts an ADFS sign-in with a SAML AuthnRequest instead of a plain OAuth2 authorize request.
 * GetInitialUrlAsync fills SamlRequestTemplate, deflates and Base64-encodes it, and appends it to
 * the authorize URL as the SAMLRequest parameter. The constructor stores the extra URIs and an
 * optional user name, and sets two base-class flags. The page and account-property overrides only
 * forward to the base class.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Xamarin.Auth;
using HazMat.Utils.Helpers;
using HazMat.Utils;
using Newtonsoft.Json;
using System.Net.Http;
using Newtonsoft.Json.Linq;
using System.IO;
using ModernHttpClient;
using System.IO.Compression;

namespace HazMat.Clients.UI.Helpers
{
    public class OAuth2AuthenticatorExtended4ADFS : OAuth2Authenticator
    {
        public Uri Resource { private set; get; }
        public Uri RedirectUrl { private set; get; }
        public Uri EndpointUri { private set; get; }
        public string User { private set; get; }

        /// <summary>
        /// Placeholders: {0} Destination from AuthorizeUrl, {1} IssueInstant as UTC time, {2}
        /// AssertionConsumerServiceURL from EndpointUri, {3} both Issuer and Audience from
        /// ClientId, and {4} the text after "id" in the request ID, from Settings.PastUserSSO.
        /// </summary>
        public string SamlRequestTemplate = "<?xml version=\"1.0\" encoding=\"utf-8\"?><samlp:AuthnRequest xmlns:saml=\"urn:oasis:names:tc:SAML:2.0:assertion\" Destination=\"{0}\" ID=\"id{4}\" IssueInstant=\"{1}\" Version=\"2.0\" AssertionConsumerServiceURL=\"{2}\" IsPassive=\"false\" ProtocolBinding=\"urn:oasis:names:tc:SAML:2.0:bindings:HTTP-POST\" xmlns:samlp=\"urn:oasis:names:tc:SAML:2.0:protocol\"><saml:Issuer>{3}</saml:Issuer><saml:Conditions><saml:AudienceRestriction><saml:Audience>{3}</saml:Audience></saml:AudienceRestriction></saml:Conditions></samlp:AuthnRequest>";

        /// <summary>
        /// The User argument is copied to the User property, which GetInitialUrlAsync reads; the
        /// empty default means no username parameter is sent.
        /// </summary>
        public OAuth2AuthenticatorExtended4ADFS(string clientId, string clientSecret, string scope, Uri authorizeUrl, Uri redirectUrl, Uri accessTokenUrl, Uri resource, Uri endpointUri, GetUsernameAsyncFunc getUsernameAsync = null, bool isUsingNativeUI = false, string User = "")
            : base(clientId, clientSecret, scope, authorizeUrl, redirectUrl, accessTokenUrl, getUsernameAsync, isUsingNativeUI)
        {
            RedirectUrl = redirectUrl;
            Resource = resource;
            EndpointUri = endpointUri;
            IsLoadableRedirectUri = true;
            ShouldEncounterOnPageLoading = true; //Override OnPageLoading  
            this.User = User;
        }

        public override void OnPageLoaded(Uri url)
        {
            base.OnPageLoaded(url);
        }

        public override void OnPageLoading(Uri url)
        {
            base.OnPageLoading(url);
        }

        public override void OnRetrievedAccountProperties(IDictionary<string, string> accountProperties)
        {
            base.OnRetrievedAccountProperties(accountProperties);
        }

        public override Task<Uri> GetInitialUrlAsync(Dictionary<string, string> custom_query_parameters = null)
        {


            // Invariant culture with FFF drops trailing zero fractions, so 12:00:00.500 becomes
            // 12:00:00.5Z and a zero fraction loses its dot too.
            string requestXml = DeflateEncode(string.Format(SamlRequestTemplate, AuthorizeUrl.AbsoluteUri, DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.FFFZ", System.Globalization.CultureInfo.InvariantCulture), EndpointUri, ClientId,HazMat.Utils.Helpers.Settings.PastUserSSO));
            string redirectUri = AuthorizeUrl.AbsoluteUri;
            if (User != "")
            {
                // With authorize URL U and User "a b", the final URL is
                // U?username=a%20b&SAMLRequest=…; with no user it is U?SAMLRequest=….
                redirectUri += string.Format("?username={0}&", Uri.EscapeDataString(User));
            }
            else
            {
                redirectUri += "?";
            }
            Uri t = new Uri(string.Format("{0}SAMLRequest={1}", redirectUri, Uri.EscapeDataString(requestXml)));
            var Headers = new Dictionary<string, string>();
            Headers.Add("Accept", "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8");
            Headers.Add("Accept-Encoding", "gzip, deflate, br");
            CreateRequestQueryParameters(Headers);
            var r = new TaskCompletionSource<Uri>();
            r.SetResult(t);
            return r.Task;
        }

        /// <summary>
        /// Applies the SAML redirect encoding before URL escaping: raw DEFLATE with no zlib header
        /// over UTF-8 without a byte-order mark, then Base64.
        /// </summary>
        public static string DeflateEncode(String val)
        {
            using (var ms = new MemoryStream())
            {
                using (var stream = new DeflateStream(ms, CompressionMode.Compress))
                using (var writer = new StreamWriter(stream, new UTF8Encoding(false)))
                    writer.Write(val);
                // Runs after the writer and deflate stream are disposed, which flushes the
                // compressed tail into ms; reading any earlier could return incomplete data.
                return Convert.ToBase64String(ms.ToArray());
            }
        }
    }

}
