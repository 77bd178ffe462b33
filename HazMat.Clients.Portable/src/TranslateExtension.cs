/*
 * Supplies translated text to XAML markup by looking up Text in the same embedded resources as
 * Localize, falling back to key-derived text when no translation is found.
 */
using System;
using System.Globalization;
using System.Reflection;
using System.Resources;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace HazMat.Clients.Portable
{
	// You exclude the 'Extension' suffix when using in Xaml markup
	[ContentProperty("Text")]
	public class TranslateExtension : IMarkupExtension
	{
		const string Resourceid = "HazMat.Clients.Portable.AppResources.Resources";

		readonly CultureInfo ci;

		public TranslateExtension()
		{
			// Each markup use creates its own instance, so the culture is read again for every
			// use.
			ci = DependencyService.Get<ILocalize>().GetCurrentCultureInfo();
		}

		public string Text { get; set; }

		public object ProvideValue(IServiceProvider serviceProvider)
		{
			// A missing Text yields an empty string without any lookup.
			if (Text == null)
				return "";

			var resmgr = new ResourceManager(Resourceid, typeof(TranslateExtension).GetTypeInfo().Assembly);
            bool success = true;
			string result = "";
            try
            {
                result = resmgr.GetString(Text, ci);
            }
            catch
            {
                success = false;
            }
			if(result == null || !success)
			{
				result = LocalizeTranslateAsKey.GetTranslationAsKey(Text);
			}
			return result;
		}
	}
}
