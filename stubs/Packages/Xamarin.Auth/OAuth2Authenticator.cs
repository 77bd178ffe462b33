// Plain stand-in for Xamarin.Auth's OAuth2Authenticator (not served by any registry; the sign-in
// service it talks to is not rebuilt here): it holds the request's settings and builds the
// authorize address with its query; nothing on this machine shows a browser or signs in with it.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace Xamarin.Auth
{
	public delegate Task<string> GetUsernameAsyncFunc(IDictionary<string, string> accountProperties);

	public class OAuth2Authenticator
	{
		public OAuth2Authenticator(string clientId, string clientSecret, string scope, Uri authorizeUrl, Uri redirectUrl, Uri accessTokenUrl, GetUsernameAsyncFunc getUsernameAsync = null, bool isUsingNativeUI = false)
		{
			ClientId = clientId;
			ClientSecret = clientSecret;
			Scope = scope;
			AuthorizeUrl = authorizeUrl;
			RedirectUrl = redirectUrl;
			AccessTokenUrl = accessTokenUrl;
			IsUsingNativeUI = isUsingNativeUI;
		}

		public string ClientId { get; }
		public string ClientSecret { get; }
		public string Scope { get; }
		public Uri AuthorizeUrl { get; }
		public Uri RedirectUrl { get; }
		public Uri AccessTokenUrl { get; }
		public bool IsUsingNativeUI { get; }
		public bool IsLoadableRedirectUri { get; set; }
		public bool ShouldEncounterOnPageLoading { get; set; }

		public virtual void OnPageLoaded(Uri url) { }

		public virtual void OnPageLoading(Uri url) { }

		public virtual void OnRetrievedAccountProperties(IDictionary<string, string> accountProperties) { }

		/// <summary>The authorize address with the request's query (client, redirect, scope, then the caller's).</summary>
		public virtual Task<Uri> GetInitialUrlAsync(Dictionary<string, string> custom_query_parameters = null)
		{
			string query = string.Join("&", CreateRequestQueryParameters(custom_query_parameters).Select(p => Uri.EscapeDataString(p.Key) + "=" + Uri.EscapeDataString(p.Value)));
			return Task.FromResult(new Uri(AuthorizeUrl.AbsoluteUri + "?" + query));
		}

		protected IDictionary<string, string> CreateRequestQueryParameters(IDictionary<string, string> custom_query_parameters = null)
		{
			var parameters = new Dictionary<string, string>
			{
				{ "client_id", ClientId },
				{ "redirect_uri", RedirectUrl?.AbsoluteUri ?? "" },
				{ "response_type", AccessTokenUrl == null ? "token" : "code" },
				{ "scope", Scope ?? "" },
			};
			if (custom_query_parameters != null)
				foreach (var p in custom_query_parameters)
					parameters[p.Key] = p.Value;
			return parameters;
		}
	}
}
